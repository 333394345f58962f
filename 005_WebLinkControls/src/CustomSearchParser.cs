using System;
using System.Diagnostics.CodeAnalysis;
using System.Collections.Generic;
using System.Globalization;
using System.Xml.XPath;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Reflection;
using System.Text.RegularExpressions;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
  /// <summary>
  /// Parses the CustomSearch XML.
  /// </summary>
  internal class CustomSearchParser   
  {
    public const string LfNamespace = "http://schemas.obnevio.com/Weblink/8/LfControls";
    public const string WebControlsNamespace = "http://schemas.obnevio.com/Weblink/8/System.Web.UI.WebControls";

    #region Members
    private EventHandler m_searchFormSubmitted;
    private Page m_page;
    private SortSelector m_sortSelector;
    private Session m_sess;
    private bool m_needsCalendarLink = false;
    private Internationalizer m_strings = new Internationalizer();
    #endregion

    #region Constructors

    public CustomSearchParser(Page p, Session sess) {
      m_strings.LoadStrings();
      m_page = p;
      m_sess = sess;
    }

    #endregion

    #region SearchForm

    public SortSelector GetSortSelector() {
       return m_sortSelector;
    }

    /// <summary>
    /// Builds the search form recursively, start at the UI 
    /// </summary>
    public void BuildSearchForm(XPathNavigator node, Control container, EventHandler searchFormSubmitted)
    {
      // Stored before any child is built because CreateControl wires this handler onto each Submit
      // button it creates.
      m_searchFormSubmitted = searchFormSubmitted;
      
      // Added first so the calendar script renders ahead of the form; its text is filled only
      // after the walk, once a DateInput has set m_needsCalendarLink.
      var l = new LiteralControl();
      container.Controls.Add(l);
     
      // Each successful MoveToChild or MoveToFirstChild is paired with a MoveToParent in a
      // finally, so the shared navigator ends back on the node it started from even when a control
      // fails to build.
      if (node.MoveToChild("UI", ""))
      {
        try
        {
          if (node.MoveToFirstChild())
          {
            try
            {
              do
              {
                foreach (Control c in MakeControl(node, container))
                {
                  container.Controls.Add(c);
                }

              } while (node.MoveToNext());
            }
            finally { node.MoveToParent(); }
          }
        }
        finally { node.MoveToParent(); }
      }
    
      if (m_needsCalendarLink) {
        // Emitted only when a DateInput was built. It opens calendar8.aspx with the target input's
        // current value and id, and returns early if the id or element is missing.
        const string script = "function PopupCalendar(dest)"
                            + "{"
                            + "var destInput = document.getElementById(dest);"
                            + "if (!dest || !destInput) { return; }"
                            + "var cal = window.open(\"calendar8.aspx?date=\" + destInput.value + \"&tgtID=\" + dest, \"Calendar\", "
                            + "\"status=no,resizable=no,top=400,left=400,dependent=yes,alwaysRaised=yes,"
                            + "location=no,menubar=no,width=390,height=235\", true);"
                            + "cal.opener=window;"
                            + "cal.focus();"
                          + "};";
        l.Text = string.Format("<script>{0}</script>", script);
      }

    }

    /// <summary>
    /// Creates a control from an XML node.
    /// </summary>
    /// <remarks>
    /// Most elements will be analogous to HTML elements. This function relies on the fact that .NET contains
    /// all of these controls: HTML input types are of the form HtmlInput[attr type]; plain divs and spans
    /// can be instantiated with GenericControl. Other tags have their own class with the same name,
    /// (eg. Table, Anchor). When an element has a text child, the text is charged to a literal control
    /// and placed in between the control's opening and closing tags.
    /// 
    /// A special list of elements are handled separately as controls designed specifically for searchform
    /// templates. The expression Capitalize(element.LocalName) in (LfNamespace, name) is compared to this list.
    /// </remarks>
    [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
    private IEnumerable<Control> MakeControl(XPathNavigator node, Control container)
    {
      // Returns a sequence because a non-control element with children becomes its opening tag,
      // its children and its closing tag as separate controls.
      var elementName = node.LocalName;

      Control c;
      if ((node.NodeType == XPathNodeType.Text) ||
          (node.NodeType == XPathNodeType.Whitespace))
      {
        // Text and whitespace nodes are localized and HTML-encoded through m_strings before being
        // emitted as literals.
        c = new LiteralControl(XmlHelper.LocalizeXml(node.OuterXml, m_strings, m_page.Server.HtmlEncode)); 
      }
      else if (node.NodeType == XPathNodeType.Element)
      {
        var capitalized = Capitalize(node.LocalName);

        bool selectedByDefault = false;

        bool isRadio = false, isCheckbox = false;

        if (capitalized == "Input")
        {
          // Capitalize normalizes case, so type="RADIO" and type="radio" both give "Radio".
          var type = Capitalize(XmlHelper.ReadAttribute(node, "type"));

          isRadio = type == "Radio";
          isCheckbox = type == "Checkbox";

          // Retain Checked and Selected values upon form submit
          if (isRadio || isCheckbox)
          {
            var name = XmlHelper.ReadAttribute(node,"name");
            var value = XmlHelper.ReadAttribute(node,"value");

            // GetValues returns null when the name was not posted, as on the first request; the
            // null check keeps every input unchecked then.
            var formValues = m_page.Request.Form.GetValues(name);

            if (formValues != null)
            {
              for (int i = 0; i < formValues.Length; i++)
              {
                // An input counts as chosen if any posted value for its name equals its own value,
                // so checkbox groups sharing a name keep all of their posted checks.
                if (formValues[i] == value)
                {
                  selectedByDefault = true;
                  break;
                }
              }
            }
          }
        }

        // Intentionally placed after isRadio, isCheckbox to preserve behavior.
        if (XmlHelper.ReadAttribute(node, "runat") == "server")
        {
          // Attributes are applied after the control is created, so a checked attribute in the
          // template can still be overridden by the posted state set below.
          c = CreateControl(node, container);
          SetAttributes(node, c);

          if (selectedByDefault)
          {
            if (isRadio)
            {
              ((HtmlInputRadioButton)c).Checked = true;
            }
            else if (isCheckbox)
            {
              ((HtmlInputCheckBox)c).Checked = true;
            }
          }

          // Children become child controls, except under a select, whose option elements are read
          // into list items.
          if (node.HasChildren)
          {
            if (node.MoveToFirstChild())
            {
              try
              {
                // Children of a select are turned into ListItems instead of child controls. Only
                // element children are used, and text between options is dropped.
                if (capitalized == "Select") // hack because .NET would screw up the HTML otherwise.
                {
                  var select = (HtmlSelect)c;

                  do
                  {
                    if (node.NodeType == XPathNodeType.Element)
                    {
                      var value = XmlHelper.ReadAttribute(node, "value");
                      // Any non-empty selected attribute counts as selected, so selected="false"
                      // still selects the option.
                      bool selected = !string.IsNullOrEmpty(XmlHelper.ReadAttribute(node, "selected"));

                      var text = node.Value;
                      // An option without a value attribute submits its text, matching HTML option
                      // behaviour.
                      if (string.IsNullOrEmpty(value)) { value = text; }

                      var o = new ListItem(text,value);
                      if (selected) { o.Selected = true; }

                      select.Items.Add(o);
                    }
                  } while (node.MoveToNext());

                }
                else
                {
                  do
                  {
                    foreach (Control d in MakeControl(node, container))
                    {
                      c.Controls.Add(d);
                    }

                  } while (node.MoveToNext());
                }
              }
              finally { node.MoveToParent(); }
            }
          }
        }
        else
        {
          if (node.HasChildren)
          {
            var children = new List<Control>();

            // Since this element isn't a control, we just want to re-emit
            // the opening and closing tags. We can reduce the number of 
            // literal controls we need to create if we yank off the opening
            // and closing tags and put them in controls by themselves.
            // Run this regex ONLY if we have to because of its overhead.
            var tags = PullTags(node);

            children.Add(tags[0]); // literal control with Opening Tag


            if (node.MoveToFirstChild())
            {
              try
              {
                do
                {
                  children.AddRange(MakeControl(node, container));
                }
                while (node.MoveToNext());
              }
              finally { node.MoveToParent(); }
            }

            children.Add(tags[1]); // literal control with Closing Tag

            return children;
          }
          else
          {
            if (selectedByDefault)
            {
              if (string.IsNullOrEmpty(XmlHelper.ReadAttribute(node,"checked")))
              {
                // For a plain HTML radio or checkbox, a checked attribute is added only when none
                // is present, so the posted choice is shown again.
                node.CreateAttribute(null, "checked", null, "checked");
              }
            }

            c = new LiteralControl(node.OuterXml);
          }
        }
      }
      else
      {
        // Comments, processing instructions and other node types are rejected, not skipped.
        throw new Exception("Unhandled type: " + node.NodeType.ToString());
      }

      return new Control[] { c };
    }

    /// <summary>
    /// Yanks off the opening tag and closing tag as LiteralControls from
    /// a node and sets it to [opening tag | closing tag].
    /// </summary>
    /// <param name="node">Should be an element that has children</param>
    /// <returns>[Opening tag, Closing tag], as LiteralControls</returns>
    private static LiteralControl[] PullTags(XPathNavigator node)
    {
      // Group 1 lazily takes the first tag and the greedy middle runs to the last closing tag.
      // Singleline lets the middle cross newlines.
      var r = new Regex("(<[^>]+?>).*(</[^>]+>)", RegexOptions.Singleline);            
      var m = r.Match(node.OuterXml);
      
      return new[] {new LiteralControl(m.Groups[1].Value), new LiteralControl(m.Groups[2].Value)};
    }

    /// <summary>
    /// Sets control attributes according to their matching attribute in the node.
    /// </summary>
    /// <param name="node"></param>
    /// <param name="c"></param>
    private void SetAttributes(XPathNavigator node, Control c)
    {
      if (node.MoveToFirstAttribute())
      {
        try
        {
          do
          {
            // type was already used to choose the control class and runat only marks server
            // controls, so neither becomes a property.
            switch (node.Name)
            {
              case "type":
              case "runat":
                break;
              default:
                SetAttribute(c, node.Name, node.Value);
                break;
            }
          } while (node.MoveToNextAttribute());
        }
        finally { node.MoveToParent(); }

      }
    }

    /// <summary>
    /// Creates a control from an XML node.
    /// </summary>
    /// <remarks>
    /// Most elements will be analogous to HTML elements. This function relies on the fact that .NET contains
    /// all of these controls: HTML input types are of the form HtmlInput{attr type}; plain divs and spans
    /// can be instantiated with GenericControl. Other tags have their own class with the same name,
    /// (eg. Table, Anchor). When an element has a text child, the text is charged to a literal control
    /// and placed in between the control's opening and closing tags.
    /// 
    /// A special list of elements are handled separately as controls designed specifically for searchform
    /// templates. The expression Capitalize(element.LocalName) in (LfNamespace, name) is compared to this list.
    /// </remarks>
    private Control CreateControl(XPathNavigator node, Control container)
    {
      var elementName = node.LocalName;

      if (node.NamespaceURI == WebControlsNamespace) // web ui namespace
      {
        // Element names map straight to WebControls types, so the local name must match the class
        // name exactly, for example "TextBox".
        var t = string.Format("System.Web.UI.WebControls.{0}, System.Web, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", elementName);

        Type c = Type.GetType(t);
        if (c == null) { throw new Exception(m_strings.GetString("CANT_GET_TYPE_FOR_TYPE_NAME_PROMPT_EXCEPTION")+" " + t); }
        return (Control)Activator.CreateInstance(c);
      }
      else if (node.NamespaceURI == LfNamespace) // Obnevio namespace
      {
        if (elementName == "DateInput")
        {
          // The flag makes BuildSearchForm emit the PopupCalendar script once the walk is
          // finished.
          m_needsCalendarLink = true;
          return new DateInput();
        }
        else if (elementName == "Submit")
        {
          var submitControl = new SubmitSearchButton(container, m_strings);
          // Appended to any existing class. With no space before "btn", a class that is already
          // set runs into it.
          submitControl.Attributes["class"] = submitControl.Attributes["class"] + "btn CustomSearchSubmitButton";
          //no need to add secondary class.
          //because the secondary attibute parsing logic in SearchForm will handle it automatically.
          //Due to its logic, this is the best way to put a secondary class while keeping a primary class as well.
          submitControl.Click += m_searchFormSubmitted;
          return submitControl;
        }
        else if (elementName == "Reset")
        {
          return new SearchResetButton(container);
        }
        else if (elementName == "SortSelector")
        {
          var s = new SortSelector();
          // Only the last SortSelector in the template is kept for GetSortSelector.
          m_sortSelector = s;
          return s;
        }
        else if (elementName == "DynamicListInput")
        {
          var dli = new DynamicListInput(m_sess);
          return dli;
        }
      }
      else
      {
        string autoTagName = null;
        // Other elements map to HtmlControls types: a to HtmlAnchor, div, span and label to
        // HtmlGenericControl, input type="radio" to HtmlInputRadioButton, and an input without a
        // type to HtmlInputText.
        elementName = Capitalize(elementName);


        if (elementName == "A") { elementName = "Anchor"; }
        else if ((elementName == "Div") || (elementName == "Span") || (elementName == "Label"))
        {
          // autoTagName is passed to the generic control as its tag name.
          autoTagName = elementName;
          elementName = "GenericControl";
        }
        else if (elementName == "Input")
        {
          var type = Capitalize(XmlHelper.ReadAttribute(node, "type"));

          if (string.IsNullOrEmpty(type)) { type = "Text"; }
          else if (type == "Radio") { type = "RadioButton"; }
          else if (type == "Checkbox") { type = "CheckBox"; }

          elementName += type;
        }

        var t = string.Format("System.Web.UI.HtmlControls.Html{0}, System.Web, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", elementName);

        var c = Type.GetType(t);
        if (c != null)
        {
          if (autoTagName != null) { return new HtmlGenericControl(autoTagName.ToLower(CultureInfo.InvariantCulture)); }
          return (Control)Activator.CreateInstance(c);
        }
      }

      // Also reached by an LF-namespace element that is not in the list above.
      throw new Exception(m_strings.GetString("CANT_MAKE_OBJECT_FOR_PROMPT_EXCEPTION")+" "  + elementName);
    }

    /// <summary>
    /// Capitalizes the first letter of an element or attribute name. Forces the first letter
    /// to be capitalized for string comparison, then forces the rest of the string to lowercase
    /// for attribute parsing.
    /// </summary>
    private static string Capitalize(string s)
    {
      if (string.IsNullOrEmpty(s)) { return s; }
      if (s.Length == 1) { return s.ToUpper(CultureInfo.InvariantCulture); }
      // For example "iNPUT" becomes "Input" and "checkbox" becomes "Checkbox". The invariant
      // culture keeps results the same under every UI culture.
      return char.ToUpper(s[0], CultureInfo.InvariantCulture) + s.Substring(1).ToLower(CultureInfo.InvariantCulture);
    }

    /// <summary>
    /// Returns a Delegate, given the name of a function and an EventInfo object, representing the specified event.
    /// </summary>
    private Delegate GetEventHandler(string functionName, EventInfo ev)
    {
      var m = m_page.GetType().GetMethod(functionName, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
      if (m == null)
      {
        throw new Exception(m_strings.GetString("CANT_FIND_HANDLER") + " " + functionName);
      }
      // The handler must be an instance method on the page's runtime type, public or not, with a
      // signature matching the event's delegate type.
      return Delegate.CreateDelegate(ev.EventHandlerType, m_page, m);
    }

    /// <summary>
    /// Sets an attribute on a certain control. Includes support for class, events, unit types, and enums. May or may
    /// not work for anything else. 
    /// </summary>
    private void SetAttribute(Control c, string attribute, string value)
    {
      #region Special cases for HTML objects
      // class and CssClass both write the raw class attribute, which replaces any class already
      // set.
      if (string.Equals(attribute, "class", StringComparison.InvariantCultureIgnoreCase) ||
          string.Equals(attribute, "CssClass", StringComparison.InvariantCultureIgnoreCase))
      {
        if (c is HtmlControl) { ((HtmlControl)c).Attributes["class"] = value; }
        else if (c is WebControl) { ((WebControl)c).Attributes["class"] = value; }

        return;
      }
      #endregion

      // get a PropertyInfo of the control and check type like below, it is a string? stick it in there.
      var prop = c.GetType().GetProperty(attribute,
        BindingFlags.IgnoreCase | BindingFlags.Instance | BindingFlags.Public);    // Binds to case-insensitive instance properties

      // if no prop was found, see if there is a method with a matching name. Add it as event if so.
      if (prop == null)
      {
        // The event lookup is case-sensitive, unlike the property lookup above, so OnClick finds
        // Click but onclick does not.
        EventInfo ev = c.GetType().GetEvent(attribute);

        // special case for events with a name that starts with 'On'.
        if ((ev == null) && (attribute.StartsWith("On")))
        {
          ev = c.GetType().GetEvent(attribute.Substring(2));
        }

        // add the event handler
        if (ev != null)
        {
          ev.AddEventHandler(c, GetEventHandler(value, ev));
          return;
        }
        else
        {
          // Anything that matches neither a property nor an event is passed through as an HTML
          // attribute.
          if (c is HtmlControl)     { ((HtmlControl)c).Attributes[attribute] = value; }
          else if (c is WebControl) { ((WebControl)c).Attributes[attribute] = value; }
        }
      }
      else
      {
        #region Special case for style attributes
        // parse special case for style
        if (string.Equals(attribute, "style", StringComparison.InvariantCultureIgnoreCase))
        {
          if (c is HtmlControl)         { SetStyle(((HtmlControl)c).Style, value); }
          else if (c is WebControl)     { SetStyle(((WebControl)c).Style, value);; }
        }
        #endregion
        else
        {
          // attribute name classes to be members without an attribute value
          if (attribute == value)
          {
            c.GetType().InvokeMember(prop.Name, BindingFlags.SetProperty, null, c, new object[] { true });
          }

          // try to convert type
          else
          {
            object o = ChangeType(value, prop.PropertyType);
            c.GetType().InvokeMember(prop.Name, BindingFlags.SetProperty, null, c, new object[] { o });
          }
        }
      }
    }

    private static object ChangeType(string value, Type targetType)
    {
      // Enum parsing is case-sensitive here. Unit accepts strings such as "10px" or "50%".
      if (targetType.BaseType.Name == "Enum")
      {
        return Enum.Parse(targetType, value);
      }
      else if (targetType == typeof(Unit))
      {
        return new Unit(value);
      }
      else
      {
        try
        {
          return Convert.ChangeType(value, targetType);
        }
        catch (InvalidCastException)
        {
          // For types that Convert cannot handle, a constructor that takes a single string is used
          // instead.
          return Activator.CreateInstance(targetType, new object[] { value });
        }
      }
    }

    /// <summary>
    /// Gets or sets styles with the same semantics as the CSS style attribute. Sets styles in a similar 
    /// manner as CssClass.
    /// </summary>
    /// <param name="styleString">semicolon-separated list of colon-separated key-value pairs</param>
    private static void SetStyle(CssStyleCollection style, string styleString)
    {
      // Each "key: value;" pair is applied in turn. A trailing semicolon is optional, and a later
      // key overwrites an earlier one.
      Regex styleRegex = new Regex(@"(?:\s*(\S*)\s*:\s*([^;]+)\s*;?)");


      for (Match m = styleRegex.Match(styleString); m.Success; m = m.NextMatch())
      {
        string key = m.Groups[1].Value;
        string val = m.Groups[2].Value;

        style[key] = val;
      }
    }

    #endregion

    #region Search Query

    /// <summary>
    /// Parses the Query node to build a query.
    /// </summary>
    /// <param name="node"></param>
    /// <param name="container"></param>
    public string GetSearchQuery(XPathNavigator node, Control container)
    {
      var tokenMap = new Dictionary<string, string>();
      LoadTokenMap(node, tokenMap);


      if (node.MoveToChild("Query", ""))
      {
        try
        {
          var n = new RootNode();
          ParseSearch(node, n);

          string query = n.ToQueryString(container, tokenMap);
          // A date header is added only in front of a non-empty query. An empty query stays empty.
          if (!string.IsNullOrEmpty(query)) { query = SearchForm.GetSearchHeaderDate() + query; }

          return query;
        }
        finally { node.MoveToParent(); }
      }

      // The template must contain a Query element.
      throw new Exception();
    }

    public static void LoadTokenMap(XPathNavigator node, Dictionary<string, string> tokenMap)
    {
      if (node.MoveToChild("TokenMap", ""))
      {
        if (node.MoveToFirstChild())
        {
          try
          {
            do
            {
              // Name.Length is 0 for text and whitespace nodes, so only elements are read as token
              // entries.
              if (node.Name.Length > 0)
              {
                var symbol = node.GetAttribute("Name", "");

                var controlID = node.GetAttribute("ControlID", "");
                var groupName = node.GetAttribute("GroupName", "");

                // add 'c' or 'g' so we know how to parse it back later
                if (!string.IsNullOrEmpty(controlID)) { tokenMap[symbol] = "c" + controlID; }
                else if (!string.IsNullOrEmpty(groupName)) { tokenMap[symbol] = "g" + groupName; }
                else
                {
                  var startID = node.GetAttribute("StartID", "");
                  var endID = node.GetAttribute("EndID", "");

                  if (!string.IsNullOrEmpty(startID)) { tokenMap[symbol] = "r" + startID + " " + endID; }
                }
              }

            } while (node.MoveToNext());
          }
          finally { node.MoveToParent(); }
        }

        // Runs only when the TokenMap child was found, which returns the navigator to the node it
        // started from.
        node.MoveToParent();
      }
    }

    public static void ParseSearch(XPathNavigator node, BranchNode parent)
    {
      if (node.MoveToFirstChild())
      {
        try
        {
          do
          {
            // Children other than And, Or and Constraint are ignored.
            switch (node.Name)
            {
              case "And":
                var andNode = new AndNode();
                parent.AppendChild(andNode);
                ParseSearch(node, andNode);
                break;

              case "Or":
                var orNode = new OrNode();
                parent.AppendChild(orNode);
                ParseSearch(node, orNode);
                break;

              case "Constraint":

                var conNode = new ConstraintNode(node);
                parent.AppendChild(conNode);

                break;
            }

          } while (node.MoveToNext());
        }
        finally { node.MoveToParent(); }
      }
    }

    #endregion

    #region Search Summary

    internal string GetSearchSummary(XPathNavigator node, CustomSearch customSearch)
    {
      var tokenMap = new Dictionary<string, string>();
      LoadTokenMap(node, tokenMap);

      var summaryFormat = GetSummaryFormat(node);
      if (summaryFormat == null) { return null; }

      var parseTree = WLConfigUtility.SearchFormUtil.Parser.CreateParseTree(summaryFormat);

      var r = EvaluateParseNode(parseTree, tokenMap, customSearch, true);
      return r;
    }

    /// <summary>
    /// Parse a node returned from WLConfigUtility.SearchFormUtil.Parser.CreateParseTree.
    /// </summary>
    private string EvaluateParseNode(object parseNode, Dictionary<string, string> tokenMap, Control container, 
                                     bool isRoot)
    {
      // if it's a string
      if (parseNode.GetType() == typeof(string))
      {
        string summaryFormat = (string)parseNode;
        return EvaluateTokens(summaryFormat, tokenMap, container, isRoot);
      }

      var s = new System.Text.StringBuilder();
      var l = (List<object>)parseNode;

      foreach (object n in l)
      {
        // Empty values become a placeholder only in string nodes directly under the root. In
        // nested nodes an empty value blanks that whole part.
        string t = EvaluateParseNode(n, tokenMap, container, isRoot && n is string);
        if (!string.IsNullOrEmpty(t)) { s.Append(t); }
      }

      return s.ToString();
    }

    /// <summary>
    /// Look for tokens like %(SomeField) in the base string, evaluate them by
    /// their corresponding control IDs in tokenMap, then substitute the tokens
    /// with their resulting values. null if one or more tokens evaluates to null.
    /// </summary>
    /// <param name="baseString"></param>
    private string EvaluateTokens(string baseString, Dictionary<string, string> tokenMap, Control container, bool allowEmptyValues)
    {
      string result = baseString;

      var tokens = new List<string>();

      // regular tokens
      var re = new Regex(@"%\(([0-9a-zA-Z]+)\)");
      for (Match m = re.Match(baseString); m.Success; m = m.NextMatch())
      {
        string t = m.Groups[1].Value;
        if (!tokens.Contains(t)) { tokens.Add(t); }
      }

      // field tokens
      re = new Regex(@"%\(Field:\[(.+?)\]\)");
      for (Match m = re.Match(baseString); m.Success; m = m.NextMatch())
      {
        string t = m.Groups[1].Value;
        // The Contains check tests the bare name, but the list holds "Field:[name]", so this check
        // never matches.
        if (!tokens.Contains(t)) { tokens.Add("Field:[" + t + "]"); }
      }

      // iterate through tokens, replacing them with their control values(s)
      foreach (string t in tokens)
      {
        string v = "";
        string m = t;

        // if the token is in the tokenMap
        if (tokenMap.ContainsKey(m))
        {
          AstValue a = null;
          string r = tokenMap[m]; //reference to controlID or field name

          // The first character is the prefix set in LoadTokenMap: c for a control, g for a group,
          // r for a range. Tokens that are not in the map resolve to empty.
          switch (r[0])
          {
            case 'c':
              a = new FormValue(r.Substring(1));
              break;
            case 'g':
              a = new FormGroupValue(r.Substring(1));
              break;
            case 'r':
              int i = r.IndexOf(" ");
              // A range with no space after its start ID leaves v empty.
              if (i > 0)
              {
                var r1 = r.Substring(1, i - 1);
                var r2 = r.Substring(i + 1);

                var n1 = new FormValue(r1);
                var n2 = new FormValue(r2);

                n1.LoadValues(container);
                n2.LoadValues(container);

                string v1 = n1.GetValue();
                string v2 = n2.GetValue();

                // For a range, both ends empty gives null, one end gives a before or after phrase,
                // and both ends give a between phrase.
                if (string.IsNullOrEmpty(v1))
                {
                  // this could happen if someone submitted a form with just .
                  // in a date range field and no numbers. in this case, we
                  // return null because we don't know what to show them.
                  if (string.IsNullOrEmpty(v2)) { v = null; }
                  else { v = string.Format(m_strings.GetString("DATE_RANGE_BEFORE_FORMAT"), v2); }
                }
                else
                {
                  if (string.IsNullOrEmpty(v2)) { v = string.Format(m_strings.GetString("DATE_RANGE_AFTER_FORMAT"), v1); }
                  else { v = string.Format(m_strings.GetString("DATE_RANGE_BETWEEN_FORMAT"), v1, v2); }
                }
              }
              break;
          }

          if (a != null)
          {
            a.LoadValues(container);

            if (a.HasMultipleValues)
            {
              v = string.Join(m_strings.GetString("COMMA_SPACE_SEPARATOR"), a.GetValues().ToArray());
            }
            else { v = a.GetValue(); }
          }
        }

        if (string.IsNullOrEmpty(v))
        {
          // the summary behaves a little different than the query.
          // a null value or empty string would make the entire summary null or empty,
          // but we want to show <Nothing> when summary values are empty.
          if (allowEmptyValues) { v = m_strings.GetString("STR_NOTHING"); }
          else { return ""; }
        }

        // Replace changes every occurrence, so a repeated token is evaluated once.
        result = result.Replace("%(" + m + ")", v);
      }

      return result;

    }

    private static string GetSummaryFormat(XPathNavigator node)
    {
      if (node.MoveToChild("Summary", ""))
      {
        try
        {
          // The summary text is trimmed and handed to the parser. An empty Summary element still
          // returns "", not null.
          string t = node.Value.Trim();
          return t;
        }
        finally { node.MoveToParent(); }
      }

      return null;
    }

    #endregion

  }
}
