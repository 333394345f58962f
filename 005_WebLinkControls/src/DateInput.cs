/*
 * Builds a date entry control with a caption, a text box and a calendar button, and serves the
 * entered date as Value. CreateChildControls builds the children. The button calls the client
 * PopupCalendar function with the text box's client ID. When the control is built with an earlier
 * date input, OnLoad writes a script: leaving that earlier box copies its value into this box if
 * this box is empty. On Hijri pages, Value turns a parsed Hijri date into a Gregorian short date.
 */
using System;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace WebLinkControls
{
  /// <summary>
  /// Validators attached to this control read Value, so on Hijri pages they see the converted
  /// Gregorian text, not the raw box contents.
  /// </summary>
  [ValidationProperty("Value")]
  class DateInput : WebControl, INamingContainer
  {
    LiteralControl LabelText;
    internal HtmlInputText m_DateBox;
    internal HtmlButton m_calendarButton;

    LiteralControl m_CalendarDeclaration;
    /// <summary>
    /// The partner input, such as a start date, whose value is copied into this box on blur; null
    /// when the parameterless constructor is used.
    /// </summary>
    DateInput m_FromDate;
    Internationalizer m_strings;

    internal DateInput()
    {
      // Strings are loaded here because CreateChildControls reads the calendar button's tooltip
      // from them.
      m_strings = new Internationalizer();
      m_strings.LoadStrings();
    }

    internal DateInput(DateInput FromDate) : this() 
    {
      m_FromDate = FromDate;
    }

    protected override void CreateChildControls()
    {
      base.CreateChildControls();

      HtmlGenericControl dateLabel = new HtmlGenericControl("div");
      dateLabel.Attributes["class"] = "DateLabel";
      LabelText = new LiteralControl();
      dateLabel.Controls.Add(LabelText);
      Controls.Add(dateLabel);

      HtmlGenericControl dateInputAndPickerDiv = new HtmlGenericControl("div");
      dateInputAndPickerDiv.Attributes["class"] = "DateInputAndPicker";

      m_DateBox = new HtmlInputText();
      m_DateBox.Attributes.Add("onkeypress", SearchForm.KeyPressHandler);
      m_DateBox.ID = "DateBox";
      m_DateBox.Attributes["class"] = "DateInputBox";
      
      // Carries the host's resetval attribute down to the rendered input element.
      m_DateBox.Attributes["resetval"] = Attributes["resetval"];

      m_calendarButton = new HtmlButton();
      m_calendarButton.ID = "CalendarLink";

      HtmlGenericControl dateLabelImg = new HtmlGenericControl("div");
      dateLabelImg.Attributes["class"] = "WLIcon16 CalendarIcon";
      m_calendarButton.Controls.Add(dateLabelImg);
      CalendarLink.Attributes["title"] = m_strings.GetString("DATE_PICKER");
      dateInputAndPickerDiv.Controls.Add(DateBox);
      dateInputAndPickerDiv.Controls.Add(CalendarLink);
      Controls.Add(dateInputAndPickerDiv);

      m_CalendarDeclaration = new LiteralControl();
      Controls.Add(m_CalendarDeclaration);

      // Returning false stops the button's default action, so clicking opens the popup without
      // posting the form.
      CalendarLink.Attributes["onclick"] = "javascript:PopupCalendar('" + DateBox.ClientID + "'); return false;";
      CalendarLink.Attributes["class"] = "CalendarLink";
    }

    protected override void OnLoad(EventArgs e)
    {
      base.OnLoad(e);
      string CalendarDeclaration = "<script language=javascript>\n";
      // m_DateBox is read directly, not through DateBox, so if the children don't exist yet the
      // script block stays empty.
      if (m_FromDate != null && m_DateBox != null)
      {
        // Builds the partner's children so that its m_DateBox exists before its ClientID is read.
        m_FromDate.EnsureChildControls();  
        CalendarDeclaration += "document.getElementById(\"" + m_FromDate.m_DateBox.ClientID + "\").onblur = function() {\n" +
          	"\tif(document.getElementById(\"" + m_DateBox.ClientID + "\").value.length == 0)\n" +
		      	"\t\tdocument.getElementById(\"" + m_DateBox.ClientID + "\").value = document.getElementById(\"" + m_FromDate.m_DateBox.ClientID + "\").value;\n" +
        	"\t};\n";
      }
      CalendarDeclaration += "</script>";
      // Null when CreateChildControls has not run, in which case the script is dropped.
      if (m_CalendarDeclaration != null)
      {
        m_CalendarDeclaration.Text = CalendarDeclaration;  
      }
    }

    internal string Label
    {
      set
      {
        this.EnsureChildControls();
        LabelText.Text = value;
      }
    }

    public string Value
    {
      get 
      {
        // On a Hijri page the text goes through ConvertHijriToGregorian; otherwise it is returned
        // exactly as typed.
        if (Util.Hijri.UsingHijri(Page))
          return ConvertHijriToGregorian(DateBox.Value);
        else
          return DateBox.Value;
      }
      set 
      {
        DateBox.Value = value;
      }
    }

    /// <summary>
    /// Returns the input unchanged when TryParseHijriDate fails. On success it formats with "d"
    /// against the fr-fr format, so the result has the form dd/MM/yyyy (5 March 2021 gives
    /// "05/03/2021").
    /// </summary>
    private static string ConvertHijriToGregorian(string val)
    {
      DateTime convertedDate;
      string result = val;

      const string DEFAULT_CULTURE_SHORT_DATE_PATTERN = "d"; // The current culture's "Short date" format, e.g. "dd/MM/yyyy" for the fr-FR culture
      const string GREGORIAN_SHORT_DATE_PATTERN_FR = "dd/MM/yyyy";
      string[] PERMITTED_DATE_PATTERNs = { DEFAULT_CULTURE_SHORT_DATE_PATTERN, GREGORIAN_SHORT_DATE_PATTERN_FR };

      // Do not modify the value since we are just using this in a search query and not to display last modified dates to the user
      if (Util.StringExtensions.TryParseHijriDate(val, out convertedDate))
        result = convertedDate.ToString(DEFAULT_CULTURE_SHORT_DATE_PATTERN, new CultureInfo("fr-fr").DateTimeFormat);

      return result;
    }

    /// <summary>
    /// Builds the child controls on first access, so callers may use it before CreateChildControls
    /// has run.
    /// </summary>
    internal HtmlInputText DateBox
    {
      get
      {
        this.EnsureChildControls();
        return m_DateBox;
      }
    }
    
    internal HtmlButton CalendarLink
    {
      get
      {
        this.EnsureChildControls();
        return m_calendarButton;
      }
    }
    internal void Reset()
    {
      this.EnsureChildControls();
      // Clears only the typed text; the label and the script are left as they are.
      m_DateBox.Value = "";
    }
  }
}
