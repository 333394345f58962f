/*
 * Renders search constraints, configured in XML, as query text, with input taken either from
 * web-form controls or from a dictionary of submitted values. ConstraintNode reads its type,
 * operator, value source, flags and an optional condition when it is constructed. Each
 * ToQueryString call checks the condition, loads the value and then builds a range comparison, a
 * basic or common template, a custom template with tokens filled in, or a field comparison.
 * FormValue and FormGroupValue are the value sources, and LoadValues must run on them before
 * GetValue, GetValues or HasMultipleValues give loaded data. The two ToQueryString overloads
 * follow the same steps and differ only in where input is read from.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.XPath;
using WLConfigUtility;
using System.Web.UI;
using System.Text.RegularExpressions;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Reflection;

namespace WebLinkControls
{
    /// <summary>
    /// Holds one constraint read from XML and renders it as query text. m_value is reloaded on
    /// every ToQueryString call that gets past the condition check, so the text reflects the input
    /// at call time.
    /// </summary>
    internal class ConstraintNode : QueryAstNode
    {
        /// <summary>
        /// Chooses the rendering branch in ToQueryString: Basic, CommonSearch, Custom or Field.
        /// </summary>
        ConstraintSearchType m_type;
        /// <summary>
        /// Stays at its default for Custom constraints, because LoadFromXml reads the Operator
        /// attribute only for the other types.
        /// </summary>
        ConstraintOperator m_op;
        string m_fieldName;
        /// <summary>
        /// Where the searched value comes from: a constant, one control or a pair of controls
        /// (FormValue), or a posted group (FormGroupValue). For Custom it holds the query template
        /// itself.
        /// </summary>
        AstValue m_value;
        BasicSearchType m_basicSearch;
        /// <summary>
        /// Raw SearchName text for CommonSearch, copied into the option part of the template.
        /// </summary>
        string m_searchTypes;
        /// <summary>
        /// When the value has several entries, the per-value clauses are joined with &amp; instead
        /// of |.
        /// </summary>
        bool m_matchAll;
        /// <summary>
        /// When false and the operator is = or &lt;&gt;, values are wrapped as *value* for
        /// substring matching.
        /// </summary>
        bool m_matchWholeWord;
        /// <summary>
        /// When false and the operator is = or &lt;&gt;, the characters \ [ ] ? * in the value are
        /// backslash-escaped.
        /// </summary>
        bool m_useWildcards;
        /// <summary>
        /// Token name whose input gates the constraint. Null or empty means the constraint has no
        /// condition.
        /// </summary>
        string m_conditionInput;
        ConditionType m_conditionType;
        /// <summary>
        /// Value that must (Selected) or must not (NotSelected) be among the condition input's
        /// values. It is read only for those two condition types.
        /// </summary>
        string m_conditionValue;

        public ConstraintNode(XPathNavigator node)
        {
            // All configuration is read here. ToQueryString only reads these fields and reloads
            // m_value.
            LoadFromXml(node);
        }

        /// <summary>
        /// Resolves a token to one string. The first character of the tokenMap entry picks the
        /// source: 'c' is a control read through FormValue and 'g' is a posted form group read
        /// through FormGroupValue. The rest of the entry is the id. Example: the map
        /// {"t1":"cNameBox"} loads control NameBox and returns its first value. An unmapped token
        /// or any other prefix yields "", a source with no values yields null, and a control that
        /// can't be found makes FormValue throw.
        /// </summary>
        string GetValueForInput(Control container, string inputId, IDictionary<string, string> inputMap)
        {
            string val = "";
            if (inputMap.ContainsKey(inputId))
            {
                string inputVal = inputMap[inputId];
                AstValue inputValNode = null;
                if (inputVal.StartsWith("c"))
                {
                    // copy from control
                    inputValNode = new FormValue(inputVal.Substring(1));
                }
                else if (inputVal.StartsWith("g"))
                {
                    // copy group from control
                    inputValNode = new FormGroupValue(inputVal.Substring(1));
                }

                if (inputValNode != null)
                {
                    inputValNode.LoadValues(container);
                    val = inputValNode.GetValue();
                }
            }
            return val;
        }

        /// <summary>
        /// Resolves a token the same way as the container overload, but reads from searchVals keyed
        /// by id, so no page controls are needed.
        /// </summary>
        string GetValueForInput(Dictionary<string, string[]> searchVals, string inputId, IDictionary<string, string> inputMap)
        {
            string val = "";
            if (inputMap.ContainsKey(inputId))
            {
                string inputVal = inputMap[inputId];
                AstValue inputValNode = null;
                if (inputVal.StartsWith("c"))
                {
                    // copy from control
                    inputValNode = new FormValue(inputVal.Substring(1));
                }
                else if (inputVal.StartsWith("g"))
                {
                    // copy group from control
                    inputValNode = new FormGroupValue(inputVal.Substring(1));
                }

                if (inputValNode != null)
                {
                    inputValNode.LoadValues(searchVals);
                    val = inputValNode.GetValue();
                }
            }
            return val;
        }

        /// <summary>
        /// List form used by the Selected/NotSelected check. It returns null, not an empty list,
        /// when the token is unmapped or its prefix is neither 'c' nor 'g'.
        /// </summary>
        List<string> GetValuesForInput(Control container, string inputId, IDictionary<string, string> inputMap)
        {
            if (inputMap.ContainsKey(inputId))
            {
                string inputVal = inputMap[inputId];
                AstValue inputValNode = null;
                if (inputVal.StartsWith("c"))
                {
                    // copy from control
                    inputValNode = new FormValue(inputVal.Substring(1));
                }
                else if (inputVal.StartsWith("g"))
                {
                    // copy group from control
                    inputValNode = new FormGroupValue(inputVal.Substring(1));
                }

                if (inputValNode != null)
                {
                    inputValNode.LoadValues(container);
                    return inputValNode.GetValues();
                }
            }
            return null;
        }

        /// <summary>
        /// Dictionary counterpart of the list form above, with the same null result for an unmapped
        /// token or unknown prefix.
        /// </summary>
        List<string> GetValuesForInput(Dictionary<string, string[]> searchVals, string inputId, IDictionary<string, string> inputMap)
        {
            if (inputMap.ContainsKey(inputId))
            {
                string inputVal = inputMap[inputId];
                AstValue inputValNode = null;
                if (inputVal.StartsWith("c"))
                {
                    // copy from control
                    inputValNode = new FormValue(inputVal.Substring(1));
                }
                else if (inputVal.StartsWith("g"))
                {
                    // copy group from control
                    inputValNode = new FormGroupValue(inputVal.Substring(1));
                }

                if (inputValNode != null)
                {
                    inputValNode.LoadValues(searchVals);
                    return inputValNode.GetValues();
                }
            }
            return null;
        }

        /// <summary>
        /// Maps an operator to its query symbol, e.g. NotEqualTo becomes "&lt;&gt;". Any other
        /// value gives null, which concatenates into the templates as empty text.
        /// </summary>
        static string ConvertOp(ConstraintOperator op)
        {
            switch (op)
            {
                case ConstraintOperator.EqualTo:
                    return "=";
                case ConstraintOperator.LessThan:
                    return "<";
                case ConstraintOperator.LessThanEqualTo:
                    return "<=";
                case ConstraintOperator.GreaterThan:
                    return ">";
                case ConstraintOperator.GreaterThanEqualTo:
                    return ">=";
                case ConstraintOperator.NotEqualTo:
                    return "<>";
            }
            return null;
        }

        /// <summary>
        /// Builds query text from live controls under container. It checks the optional condition,
        /// loads the value, then builds a range or dispatches on m_type. A null result means the
        /// constraint adds no text: the condition failed, a range had fewer than two values, the
        /// value was empty, or a Custom token resolved to nothing.
        /// </summary>
        public override string ToQueryString(Control container, IDictionary<string, string> tokenMap)
        {
            // evaluate condition
            if (!string.IsNullOrEmpty(m_conditionInput))
            {
                // condition input exists
                if (m_conditionType == ConditionType.Empty || m_conditionType == ConditionType.NotEmpty)
                {
                    // Example: with ConditionType Empty and input "abc", empty is false but true
                    // is expected, so the constraint is dropped. With input "" it goes on.
                    string inputVal = GetValueForInput(container, m_conditionInput, tokenMap);
                    bool empty = string.IsNullOrEmpty(inputVal);
                    if (empty != (m_conditionType == ConditionType.Empty))
                    {
                        // fails empty/not empty condition
                        return null;
                    }
                }
                else if (m_conditionType == ConditionType.Selected || m_conditionType == ConditionType.NotSelected)
                {
                    // Selected passes if any of the input's values equals m_conditionValue
                    // exactly, with case counting. NotSelected passes only when none does, which
                    // includes the case where the token gives no values.
                    List<string> selVals = GetValuesForInput(container, m_conditionInput, tokenMap);
                    bool isSelected = false;
                    if (selVals != null && selVals.Count > 0)
                    {
                        foreach (string selVal in selVals)
                        {
                            if (selVal == m_conditionValue)
                            {
                                isSelected = true;
                                break;
                            }
                        }
                    }
                    if (isSelected != (m_conditionType == ConditionType.Selected))
                    {
                        // fails selected/notselected condition
                        return null;
                    }
                }
            }

            // Must run before GetValue, GetValues or HasMultipleValues, because the value objects
            // fill their lists here.
            m_value.LoadValues(container);

            // Range values come from two controls in order: vals[0] is the lower bound from
            // ControlID and vals[1] the upper bound from ControlID2. A multi-select can add zero
            // or several entries, so fewer than two collected values drops the constraint.
            if (m_value.IsRange)
            {
                List<string> vals = m_value.GetValues();
                if (vals.Count < 2)
                {
                    return null;
                }
                return GetRangeQueryString(vals[0], vals[1]);
            }

            // Only the first value is checked for emptiness. When there are several values, the
            // later ones are rendered as given.
            string strVal = m_value.GetValue();
            if (string.IsNullOrEmpty(strVal))
            {
                return null;
            }

            switch (m_type)
            {
                case ConstraintSearchType.Basic:
                    // Basic uses the configured search name with no common-search option string.
                    return GetQueryStringFromBasicOrCommon(m_basicSearch, "", m_value, strVal);
                case ConstraintSearchType.CommonSearch:
                    return GetQueryStringFromBasicOrCommon(BasicSearchType.CommonSearch, m_searchTypes, m_value, strVal);
                case ConstraintSearchType.Custom:
                    // Custom: strVal is the Query template, and each %(token) in it is replaced
                    // with its resolved input. Example: {[]:[Title]="%(t1)"} with t1 mapped to
                    // "cTitleBox" holding Report becomes {[]:[Title]="Report"}.
                    string result = strVal;
                    List<string> tokensDone = new List<string>();
                    // Collects plain tokens made only of letters and digits, so a name with a
                    // colon such as Field:[X] is not matched here. tokensDone keeps one entry per
                    // name, and Replace later swaps every occurrence anyway.
                    Regex r = new Regex(@"%\(([0-9a-zA-Z]+)\)");
                    Match m = r.Match(strVal);
                    while (m.Success)
                    {
                        string val = m.Groups[1].Value;
                        if (!tokensDone.Contains(val))
                        {
                            tokensDone.Add(val);
                        }
                        m = m.NextMatch();
                    }
                    // Collects %(Field:[name]) tokens, matching lazily up to the first "])". Each
                    // is stored with its prefix, so the lookup key and the replaced text are both
                    // "Field:[name]".
                    Regex r2 = new Regex(@"%\(Field:\[(.+?)\]\)");
                    m = r2.Match(strVal);
                    while (m.Success)
                    {
                        string val = m.Groups[1].Value;
                        if (!tokensDone.Contains(val))
                        {
                            tokensDone.Add("Field:[" + val + "]");
                        }
                        m = m.NextMatch();
                    }
                    // A token that resolves empty drops the whole constraint, so no partly filled
                    // query is returned.
                    foreach (string tokenName in tokensDone)
                    {
                        string val = GetValueForInput(container, tokenName, tokenMap);
                        if (string.IsNullOrEmpty(val))
                        {
                            return null;
                        }
                        // The replaced text is the resolved value as given; it is not escaped.
                        result = result.Replace("%(" + tokenName + ")", val);
                    }
                    return result;
                case ConstraintSearchType.Field:
                    {
                        // The *value* wrapping applies only to = and <>, and only when whole-word
                        // matching is off.
                        bool escapeWildcards =
                            (m_op == ConstraintOperator.EqualTo || m_op == ConstraintOperator.NotEqualTo)
                            && !m_matchWholeWord;
                        bool allowPhraseSearch =
                            (m_op == ConstraintOperator.EqualTo || m_op == ConstraintOperator.NotEqualTo)
                            && !m_useWildcards;
                        // The doubled braces survive string.Format as literal braces. Example:
                        // field Author, EqualTo and MatchWholeWord off give the template
                        // {{[]:[Author]="*{0}*"}}, and the value Smith renders as
                        // {[]:[Author]="*Smith*"}.
                        string fieldFormatString = "{{[]:[" + m_fieldName + "]" + ConvertOp(m_op) + "\"{0}\"}}";
                        if (escapeWildcards)
                        {
                            fieldFormatString = fieldFormatString.Replace("{0}", "*{0}*");
                        }

                        // Example with values a and b and MatchAll off:
                        // (({[]:[F]="*a*"})|({[]:[F]="*b*"})). Each per-value clause gets its own
                        // parentheses and the whole set gets one more pair.
                        if (m_value.HasMultipleValues)
                        {
                            string connString = "|";
                            if (m_matchAll)
                            {
                                connString = "&";
                            }
                            bool first = true;
                            StringBuilder resultBuilder = new StringBuilder();
                            List<string> vals = m_value.GetValues();
                            foreach (string val in vals)
                            {
                                if (!first)
                                {
                                    resultBuilder.Append(connString);
                                }
                                else
                                {
                                    first = false;
                                }
                                // The second argument turns on backslash escaping of \ [ ] ? * in
                                // EscapeQuerySegment. The third is false, so embedded quotes are
                                // doubled.
                                resultBuilder.Append("(" + string.Format(fieldFormatString, EscapeQuerySegment(val, allowPhraseSearch, false)) + ")");
                            }

                            return "(" + resultBuilder.ToString() + ")";
                        }
                        else
                        {
                            // A single value renders with no extra parentheses.
                            return string.Format(fieldFormatString, EscapeQuerySegment(strVal, allowPhraseSearch, false));
                        }
                    }
                default:
                    throw new Exception("Unhandled case " + m_type.ToString());
            }
        }

        /// <summary>
        /// Follows the same steps as the container overload but reads every input from searchVals.
        /// The other difference is the plain-token pattern, which here also accepts spaces and
        /// underscores.
        /// </summary>
        public override string ToQueryString(Dictionary<string, string[]> searchVals, IDictionary<string, string> tokenMap)
        {
            // evaluate condition
            if (!string.IsNullOrEmpty(m_conditionInput))
            {
                // condition input exists
                if (m_conditionType == ConditionType.Empty || m_conditionType == ConditionType.NotEmpty)
                {
                    string inputVal = GetValueForInput(searchVals, m_conditionInput, tokenMap);
                    bool empty = string.IsNullOrEmpty(inputVal);
                    if (empty != (m_conditionType == ConditionType.Empty))
                    {
                        // fails empty/not empty condition
                        return null;
                    }
                }
                else if (m_conditionType == ConditionType.Selected || m_conditionType == ConditionType.NotSelected)
                {
                    List<string> selVals = GetValuesForInput(searchVals, m_conditionInput, tokenMap);
                    bool isSelected = false;
                    if (selVals != null && selVals.Count > 0)
                    {
                        foreach (string selVal in selVals)
                        {
                            if (selVal == m_conditionValue)
                            {
                                isSelected = true;
                                break;
                            }
                        }
                    }
                    if (isSelected != (m_conditionType == ConditionType.Selected))
                    {
                        // fails selected/notselected condition
                        return null;
                    }
                }
            }

            // Fills the value's list from searchVals by key before any value is read.
            m_value.LoadValues(searchVals);

            if (m_value.IsRange)
            {
                List<string> vals = m_value.GetValues();
                if (vals.Count < 2)
                {
                    return null;
                }
                return GetRangeQueryString(vals[0], vals[1]);
            }

            string strVal = m_value.GetValue();
            if (string.IsNullOrEmpty(strVal))
            {
                return null;
            }

            switch (m_type)
            {
                case ConstraintSearchType.Basic:
                    return GetQueryStringFromBasicOrCommon(m_basicSearch, "", m_value, strVal);
                case ConstraintSearchType.CommonSearch:
                    return GetQueryStringFromBasicOrCommon(BasicSearchType.CommonSearch, m_searchTypes, m_value, strVal);
                case ConstraintSearchType.Custom:
                    string result = strVal;
                    List<string> tokensDone = new List<string>();
                    // Token names may contain spaces and underscores in this overload, e.g.
                    // %(first name).
                    Regex r = new Regex(@"%\(([0-9a-zA-Z _]+)\)");
                    Match m = r.Match(strVal);
                    while (m.Success)
                    {
                        string val = m.Groups[1].Value;
                        if (!tokensDone.Contains(val))
                        {
                            tokensDone.Add(val);
                        }
                        m = m.NextMatch();
                    }
                    Regex r2 = new Regex(@"%\(Field:\[(.+?)\]\)");
                    m = r2.Match(strVal);
                    while (m.Success)
                    {
                        string val = m.Groups[1].Value;
                        if (!tokensDone.Contains(val))
                        {
                            tokensDone.Add("Field:[" + val + "]");
                        }
                        m = m.NextMatch();
                    }
                    foreach (string tokenName in tokensDone)
                    {
                        string val = GetValueForInput(searchVals, tokenName, tokenMap);
                        if (string.IsNullOrEmpty(val))
                        {
                            return null;
                        }
                        result = result.Replace("%(" + tokenName + ")", val);
                    }
                    return result;
                case ConstraintSearchType.Field:
                    {
                        bool escapeWildcards =
                            (m_op == ConstraintOperator.EqualTo || m_op == ConstraintOperator.NotEqualTo)
                            && !m_matchWholeWord;
                        bool allowPhraseSearch =
                            (m_op == ConstraintOperator.EqualTo || m_op == ConstraintOperator.NotEqualTo)
                            && !m_useWildcards;
                        string fieldFormatString = "{{[]:[" + m_fieldName + "]" + ConvertOp(m_op) + "\"{0}\"}}";
                        if (escapeWildcards)
                        {
                            fieldFormatString = fieldFormatString.Replace("{0}", "*{0}*");
                        }

                        if (m_value.HasMultipleValues)
                        {
                            string connString = "|";
                            if (m_matchAll)
                            {
                                connString = "&";
                            }
                            bool first = true;
                            StringBuilder resultBuilder = new StringBuilder();
                            List<string> vals = m_value.GetValues();
                            foreach (string val in vals)
                            {
                                if (!first)
                                {
                                    resultBuilder.Append(connString);
                                }
                                else
                                {
                                    first = false;
                                }
                                resultBuilder.Append("(" + string.Format(fieldFormatString, EscapeQuerySegment(val, allowPhraseSearch, false)) + ")");
                            }

                            return "(" + resultBuilder.ToString() + ")";
                        }
                        else
                        {
                            return string.Format(fieldFormatString, EscapeQuerySegment(strVal, allowPhraseSearch, false));
                        }
                    }
                default:
                    throw new Exception("Unhandled case " + m_type.ToString());
            }
        }

        /// <summary>
        /// Applies up to three steps in order. With allowPhraseSearch, a value containing &amp; is
        /// wrapped in quotes. With escapeWildcards, \ [ ] ? * each get a backslash in front.
        /// Without allowPhraseSearch, each quote is doubled. Example: a"b* with (true, false)
        /// becomes a""b\*.
        /// </summary>
        private string EscapeQuerySegment(string strToEscape, bool escapeWildcards, bool allowPhraseSearch)
        {
            string result = strToEscape;

            // if the string has a & in it and phrases are allowed then wrap it in quotes
            if (allowPhraseSearch && result.Contains("&"))
            {
                result = "\"" + result + "\"";
            }

            // first escape wildcards
            if (escapeWildcards)
            {
                // Backslash comes first in this list; if it came later, the backslashes inserted
                // for the other characters would be doubled again.
                string[] patternToEscape = { @"\", @"[", @"]", @"?", @"*" };
                foreach (string pattern in patternToEscape)
                {
                    result = result.Replace(pattern, @"\" + pattern);
                }
            }

            // next escape quotes if phrases aren't allowed
            if (!allowPhraseSearch)
            {
                // Runs only when the & wrapping above did not, so the quotes added there are never
                // doubled.
                result = result.Replace("\"", "\"\"");
            }

            return result;
        }

        /// <summary>
        /// Builds a bounded or half-open comparison from range values, escaping each bound with
        /// quotes doubled. Basic types use the LF: prefix with modified or created, and any other
        /// basic search leaves the property empty. Field uses []: with the bracketed field name.
        /// Example: field Price with bounds 10 and 20 gives {[]:[Price]&gt;="10",
        /// [Price]&lt;="20"}, and with NotEqualTo it gives {[]:[Price]&lt;"10"} |
        /// {[]:[Price]&gt;"20"}.
        /// </summary>
        string GetRangeQueryString(string beginVal, string endVal)
        {
            if (!string.IsNullOrEmpty(beginVal))
            {
                beginVal = EscapeQuerySegment(beginVal, false, false);
            }
            if (!string.IsNullOrEmpty(endVal))
            {
                endVal = EscapeQuerySegment(endVal, false, false);
            }

            string typeString = "";
            string propString = "";
            if (m_type == ConstraintSearchType.Basic)
            {
                typeString = "LF:";
                switch (m_basicSearch)
                {
                    case BasicSearchType.Modified:
                        propString = "modified";
                        break;
                    case BasicSearchType.Created:
                        propString = "created";
                        break;
                }
            }
            else if (m_type == ConstraintSearchType.Field)
            {
                typeString = "[]:";
                propString = "[" + m_fieldName + "]";
            }

            // An empty bound is open. With neither bound the result is "", which matches anything;
            // with only an end bound it is <= end; with only a begin bound it is >= begin.
            if (string.IsNullOrEmpty(beginVal))
            {
                if (string.IsNullOrEmpty(endVal))
                {
                    // nothing available, match anything
                    return "";
                }
                else
                {
                    // With NotEqualTo and one bound, the result excludes just that value as <x or
                    // >x.
                    if (m_op == ConstraintOperator.NotEqualTo)
                    {
                        return string.Format("{{{0}{1}<\"{2}\"}} | {{{0}{1}>\"{2}\"}}", typeString, propString, endVal);
                    }
                    return string.Format("{{{0}{1}<=\"{2}\"}}", typeString, propString, endVal);
                }
            }
            else if (string.IsNullOrEmpty(endVal))
            {
                if (m_op == ConstraintOperator.NotEqualTo)
                {
                    return string.Format("{{{0}{1}<\"{2}\"}} | {{{0}{1}>\"{2}\"}}", typeString, propString, beginVal);
                }
                return string.Format("{{{0}{1}>=\"{2}\"}}", typeString, propString, beginVal);
            }
            else
            {
                if (m_op == ConstraintOperator.NotEqualTo)
                {
                    return string.Format("{{{0}{1}<\"{2}\"}} | {{{0}{1}>\"{3}\"}}", typeString, propString, beginVal, endVal);
                }
                return string.Format("{{{0}{1}>=\"{2}\", {1}<=\"{3}\"}}", typeString, propString, beginVal, endVal);
            }
        }

        /// <summary>
        /// Picks a format template for the basic search name, then fills it with the escaped value.
        /// With several values it fills the template once per value and joins the clauses with |
        /// or, under MatchAll, with &amp;. Templates with {1} (Basic) get a second copy of the
        /// value escaped in phrase mode. For Created, Modified, EntryType, FileSize and LookIn the
        /// value is never wrapped in asterisks.
        /// </summary>
        string GetQueryStringFromBasicOrCommon(BasicSearchType basicSearch, string commonSearchTypes, AstValue value, string strVal)
        {
            // Here escapeWildcards decides the *value* wrapping, not character escaping.
            bool escapeWildcards =
                (m_op == ConstraintOperator.EqualTo || m_op == ConstraintOperator.NotEqualTo)
                && !m_matchWholeWord;
            // Passed as EscapeQuerySegment's escapeWildcards argument, so with = or <> and
            // UseWildcards off, the value's \ [ ] ? * are backslash-escaped.
            bool useWildcards =
                (m_op == ConstraintOperator.EqualTo || m_op == ConstraintOperator.NotEqualTo)
                && !m_useWildcards;
            string formatString = null;
            string opStr = ConvertOp(m_op);
            switch (basicSearch)
            {
                case BasicSearchType.Annotations:
                    // With <> the value must be absent from every annotation kind, so the three
                    // tests are joined with &. With = a match in any kind counts, so they use |.
                    if (m_op == ConstraintOperator.NotEqualTo)
                    {
                        formatString = "({{LF:sticky<>\"{0}\"}} & {{LF:callout<>\"{0}\"}} & {{LF:textbox<>\"{0}\"}})";
                    }
                    else
                    {
                        formatString = "({{LF:sticky=\"{0}\"}} | {{LF:callout=\"{0}\"}} | {{LF:textbox=\"{0}\"}})";
                    }
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.AnyField:
                    // The quadruple braces become double after this Format and single after the
                    // final one, while "{0}" is put in as the value slot. Example: EqualTo gives
                    // {{[]:[] = "{0}"}}.
                    formatString = string.Format(@"{{{{[]:[] {0} ""{1}""}}}}", ConvertOp(m_op), "{0}");
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.Basic:
                    if (m_op == ConstraintOperator.NotEqualTo)
                    {
                        // {1} is the value escaped in phrase mode: an & value is quoted and quotes
                        // are left as they are. It fills the bare phrase and the []:[] tests. {0}
                        // has its quotes doubled and fills the name and annotation tests. With <>
                        // all parts are joined with & so that none may match, and the wrapped and
                        // exact []:[] forms both appear.
                        if (escapeWildcards)
                        {
                            formatString = "((\"{1}\") & {{Lf:Name<>\"*{0}*\", Type=\"DBF\"}} & {{[]:[]<>\"*{1}*\"}} & {{[]:[]<>\"{1}\"}} & {{LF:sticky<>\"*{0}*\"}} & {{LF:callout<>\"*{0}*\"}} & {{LF:textbox<>\"*{0}*\"}})";
                        }
                        else
                        {
                            formatString = "((\"{1}\") & {{Lf:Name<>\"{0}\", Type=\"DBF\"}} & {{[]:[]<>\"{1}\"}} & {{LF:sticky<>\"{0}\"}} & {{LF:callout<>\"{0}\"}} & {{LF:textbox<>\"{0}\"}})";
                        }
                    }
                    else
                    {
                        // With = the parts are joined with |, so a match in any one of them
                        // counts.
                        if (escapeWildcards)
                        {
                            formatString = "((\"{1}\") | {{Lf:Name=\"*{0}*\", Type=\"DBF\"}} | {{[]:[]=\"*{1}*\"}} | {{[]:[]=\"{1}\"}} | {{LF:sticky=\"*{0}*\"}} | {{LF:callout=\"*{0}*\"}} | {{LF:textbox=\"*{0}*\"}})";
                        }
                        else
                        {
                            formatString = "((\"{1}\") | {{Lf:Name=\"{0}\", Type=\"DBF\"}} | {{[]:[]=\"{1}\"}} | {{LF:sticky=\"{0}\"}} | {{LF:callout=\"{0}\"}} | {{LF:textbox=\"{0}\"}})";
                        }
                    }
                    break;
                case BasicSearchType.CheckedOutUser:
                    formatString = "{{LF:checkoutuser" + opStr + "\"{0}\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.Comments:
                    if (m_op == ConstraintOperator.NotEqualTo)
                    {
                        formatString = "({{LF:tagcomment<>\"{0}\"}} & {{LF:vercomment<>\"{0}\"}} & {{LF:anncomment<>\"{0}\"}})";
                    }
                    else
                    {
                        formatString = "({{LF:tagcomment=\"{0}\"}} | {{LF:vercomment=\"{0}\"}} | {{LF:anncomment=\"{0}\"}})";
                    }
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.Created:
                    formatString = string.Format(@"{{{{LF:created{0}""{1}""}}}}", ConvertOp(m_op), "{0}");
                    break;
                case BasicSearchType.Creator:
                    formatString = "{{LF:creator" + opStr + "\"{0}\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.EntryType:
                    // The value goes into the Type test, while the name test accepts any name.
                    formatString = "{{LF:Name=\"*\", Type" + opStr + "\"{0}\"}}";
                    break;
                case BasicSearchType.Extension:
                    formatString = "{{LF:ext" + opStr + "\"{0}\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.FileSize:
                    // FileSize compares associatedpages using the operator, with no wildcard
                    // wrapping.
                    formatString = "{{LF:associatedpages" + opStr + "\"{0}\"}}";
                    break;
                case BasicSearchType.LookIn:
                    formatString = "{{LF:LOOKIN" + opStr + "\"{0}\"}}";
                    break;
                case BasicSearchType.Modified:
                    formatString = string.Format(@"{{{{LF:modified{0}""{1}""}}}}", ConvertOp(m_op), "{0}");
                    break;
                case BasicSearchType.Name:
                    formatString = "{{LF:Name" + opStr + "\"{0}\", Type=\"DBF\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.Owner:
                    formatString = "{{LF:owner" + opStr + "\"{0}\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.Relationship:
                    formatString = "{{LF:relation" + opStr + "\"{0}\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.Stamps:
                    formatString = "{{LF:annstampname" + opStr + "\"{0}\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.Tags:
                    formatString = "{{LF:tags" + opStr + "\"{0}\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.Template:
                    formatString = "{{LF:templatename" + opStr + "\"{0}\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.UDGroupName:
                    // With NotEqualTo, the phrase matches are subtracted from all entries with
                    // Name * and Type DB. Otherwise the template is the phrase alone. The value is
                    // escaped in phrase mode for this search.
                    if (m_op == ConstraintOperator.NotEqualTo)
                    {
                        formatString = escapeWildcards ?
                            "({{LF:Name=\"*\",Type=\"DB\"}} - (\"*{0}*\"))" : "({{LF:Name=\"*\",Type=\"DB\"}} - (\"{0}\"))";
                    }
                    else
                    {
                        formatString = escapeWildcards ?
                            "(\"*{0}*\")" : "(\"{0}\")";
                    }
                    break;
                case BasicSearchType.Volume:
                    formatString = "{{LF:volname" + opStr + "\"{0}\"}}";
                    if (escapeWildcards)
                    {
                        formatString = formatString.Replace("{0}", "*{0}*");
                    }
                    break;
                case BasicSearchType.CommonSearch:
                    // The SearchName text becomes the option value, with LT appended when the
                    // *value* wrapping condition holds. For example, SearchName X with EqualTo and
                    // MatchWholeWord off gives option="XLT". With NotEqualTo the matches are
                    // subtracted from *.
                    if (m_op == ConstraintOperator.NotEqualTo)
                    {
                        formatString = "* - {{LF:Basic ~= \"{0}\", option=\"" + commonSearchTypes + (escapeWildcards ? "LT" : "") + "\"}}";
                    }
                    else
                    {
                        formatString = "{{LF:Basic ~= \"{0}\", option=\"" + commonSearchTypes + (escapeWildcards ? "LT" : "") + "\"}}";
                    }
                    break;
            }
            // Reached only for a search name that has no case above.
            if (formatString == null)
            {
                throw new Exception("Unhandled case " + basicSearch.ToString());
            }

            // HasMultipleValues needs more than one loaded value, so a single value takes the else
            // branch using strVal, which the caller has already checked is not empty.
            if (value.HasMultipleValues)
            {
                string connString = "|";
                if (m_matchAll)
                {
                    connString = "&";
                }
                bool first = true;
                StringBuilder resultBuilder = new StringBuilder();
                List<string> vals = value.GetValues();
                foreach (string val in vals)
                {
                    if (!first)
                    {
                        resultBuilder.Append(connString);
                    }
                    else
                    {
                        first = false;
                    }
                    string formattedStr = null;
                    if (basicSearch == BasicSearchType.Basic)
                    {
                        formattedStr = string.Format(formatString, EscapeQuerySegment(val, useWildcards, false), EscapeQuerySegment(val, useWildcards, true));
                    }
                    else if (basicSearch == BasicSearchType.UDGroupName)
                    {
                        formattedStr = string.Format(formatString, EscapeQuerySegment(val, useWildcards, true));
                    }
                    else
                    {
                        formattedStr = string.Format(formatString, EscapeQuerySegment(val, useWildcards, false));
                    }
                    resultBuilder.Append("(" + formattedStr + ")");
                }

                // The builder is empty only when GetValues returned no entries, and then "" is
                // returned instead of ().
                if (resultBuilder.Length > 0)
                {
                    return "(" + resultBuilder.ToString() + ")";
                }
                return "";
            }
            else
            {
                if (basicSearch == BasicSearchType.Basic)
                {
                    return string.Format(formatString, EscapeQuerySegment(strVal, useWildcards, false), EscapeQuerySegment(strVal, useWildcards, true));
                }
                else if (basicSearch == BasicSearchType.UDGroupName)
                {
                    return string.Format(formatString, EscapeQuerySegment(strVal, useWildcards, true));
                }
                else
                {
                    return string.Format(formatString, EscapeQuerySegment(strVal, useWildcards, false));
                }
            }
        }

        /// <summary>
        /// Reads the constraint from attributes on node. Enum.Parse throws when Type, Operator,
        /// SearchName (for Basic) or ConditionType is not a name of its enum. The value source is
        /// chosen in order: ControlID (paired with ControlID2 for a range), then GroupName, then a
        /// constant from Value.
        /// </summary>
        void LoadFromXml(XPathNavigator node)
        {
            // read constraint
            m_type = (ConstraintSearchType)Enum.Parse(typeof(ConstraintSearchType), XmlHelper.ReadAttribute(node, "Type"));
            // Custom stores the raw Query attribute as a constant. Operator, flags and field name
            // stay at their defaults.
            if (m_type == ConstraintSearchType.Custom)
            {
                // pass-through custom
                m_value = new ConstantValue(XmlHelper.ReadAttribute(node, "Query"));
            }
            else
            {
                ConstraintOperator op = (ConstraintOperator)Enum.Parse(typeof(ConstraintOperator), XmlHelper.ReadAttribute(node, "Operator"));
                string controlId = XmlHelper.ReadAttribute(node, "ControlID");
                string groupName = XmlHelper.ReadAttribute(node, "GroupName");
                AstValue value = null;
                // ControlID wins over GroupName when both are present.
                if (controlId != null)
                {
                    string controlId2 = XmlHelper.ReadAttribute(node, "ControlID2");
                    if (controlId2 != null)
                    {
                        value = new FormValue(controlId, controlId2);
                    }
                    else
                    {
                        value = new FormValue(controlId);
                    }
                }
                else if (groupName != null)
                {
                    value = new FormGroupValue(groupName);
                }
                else
                {
                    value = new ConstantValue(XmlHelper.ReadAttribute(node, "Value"));
                }
                m_op = op;
                m_value = value;
                if (m_type == ConstraintSearchType.Field)
                {
                    string field = XmlHelper.ReadAttribute(node, "FieldName");
                    m_fieldName = field;
                }
                else if (m_type == ConstraintSearchType.Basic)
                {
                    m_basicSearch = (BasicSearchType)Enum.Parse(typeof(BasicSearchType), XmlHelper.ReadAttribute(node, "SearchName"));
                }
                else if (m_type == ConstraintSearchType.CommonSearch)
                {
                    m_searchTypes = XmlHelper.ReadAttribute(node, "SearchName");
                }
                // A flag is true only for the exact text "True"; "true" or "1" read as false.
                m_matchAll = XmlHelper.ReadAttribute(node, "MatchAll") == "True";
                m_matchWholeWord = XmlHelper.ReadAttribute(node, "MatchWholeWord") == "True";
                m_useWildcards = XmlHelper.ReadAttribute(node, "UseWildcards") == "True";
            }

            // read condition
            m_conditionInput = XmlHelper.ReadAttribute(node, "ConditionInput");
            // The condition is read for every constraint type, Custom included.
            if (!string.IsNullOrEmpty(m_conditionInput))
            {
                m_conditionType = (ConditionType)Enum.Parse(typeof(ConditionType), XmlHelper.ReadAttribute(node, "ConditionType"));
                if (m_conditionType == ConditionType.Selected || m_conditionType == ConditionType.NotSelected)
                {
                    m_conditionValue = XmlHelper.ReadAttribute(node, "ConditionValue");
                }
            }
        }
    }

    /// <summary>
    /// Value source for a form field name that may be posted several times. It is never a range.
    /// </summary>
    internal class FormGroupValue : AstValue
    {
        string m_groupname;
        List<string> m_values;

        public FormGroupValue(string group)
        {
            m_groupname = group;
        }

        public override void LoadValues(Control container)
        {
            // Reads the raw posted values by name, not through a server control.
            // NameValueCollection.GetValues returns null for a missing key, and that case becomes
            // an empty list here.
            string[] values = container.Page.Request.Form.GetValues(m_groupname);
            if (values == null)
            {
                m_values = new List<string>();
            }
            else
            {
                m_values = new List<string>(values);
            }
        }

        /// <summary>
        /// Collects values from the entry whose key equals the group name exactly, with case
        /// counting. No matching key leaves the list empty.
        /// </summary>
        public override void LoadValues(Dictionary<string, string[]> searchVals)
        {
            m_values = new List<string>();

            foreach (KeyValuePair<string,string[]> kvp in searchVals)
            {
                if (kvp.Key.Equals(m_groupname))
                {
                    foreach(string v in kvp.Value) {
                        m_values.Add(v);
                    }
                }
            }
        }

        /// <summary>
        /// Returns the first value, or null when there are none; it is also null before LoadValues
        /// has run.
        /// </summary>
        public override string GetValue()
        {
            if (m_values == null || m_values.Count == 0)
            {
                return null;
            }
            return m_values[0];
        }

        /// <summary>
        /// Returns a copy, so callers can't change the loaded list.
        /// </summary>
        public override List<string> GetValues()
        {
            return new List<string>(m_values);
        }

        /// <summary>
        /// True only for two or more values, which switches the constraint builders to per-value
        /// clauses.
        /// </summary>
        public override bool HasMultipleValues
        {
            get
            {
                return m_values != null && m_values.Count > 1;
            }
        }

        public override bool IsRange
        {
            get
            {
                return false;
            }
        }
    }

    /// <summary>
    /// Returns either a single value or a pair of values
    /// </summary>
    internal class FormValue : AstValue
    {
        string m_controlId;
        string m_controlId2;
        bool m_isRange;
        /// <summary>
        /// Loaded values in order: all values from m_controlId, then, for a range, all values from
        /// m_controlId2.
        /// </summary>
        List<string> m_values;

        public FormValue(string controlId)
        {
            m_controlId = controlId;
            m_isRange = false;
        }

        /// <summary>
        /// Two ids make a range; LoadValues appends the second control's values after the first's.
        /// </summary>
        public FormValue(string controlId, string controlId2)
        {
            m_controlId = controlId;
            m_controlId2 = controlId2;
            m_isRange = true;
        }

        /// <summary>
        /// Builds a new list on each call, so values from earlier loads don't remain. A control id
        /// that can't be found throws from ExtractValues.
        /// </summary>
        public override void LoadValues(Control container)
        {
            m_values = new List<string>();
            List<string> vals = ExtractValues(container, m_controlId);
            m_values.AddRange(vals);

            if (IsRange)
            {
                vals = ExtractValues(container, m_controlId2);
                m_values.AddRange(vals);
            }
        }

        /// <summary>
        /// Keeps the same order as the control overload and matches keys by exact, case-sensitive
        /// equality. A missing key adds nothing, so a range can end up with fewer than two values.
        /// </summary>
        public override void LoadValues(Dictionary<string, string[]> searchVals)
        {
            m_values = new List<string>();

            foreach (KeyValuePair<string, string[]> kvp in searchVals)
            {
                if (kvp.Key.Equals(m_controlId))
                {
                    foreach (string v in kvp.Value)
                    {
                        m_values.Add(v);
                    }
                }
            }

            if (IsRange)
            {
                foreach (KeyValuePair<string, string[]> kvp in searchVals)
                {
                    if (kvp.Key.Equals(m_controlId2))
                    {
                        foreach (string v in kvp.Value)
                        {
                            m_values.Add(v);
                        }
                    }
                }
            }
        }

        public override string GetValue()
        {
            if (m_values == null || m_values.Count == 0)
            {
                return null;
            }
            return m_values[0];
        }

        public override List<string> GetValues()
        {
            return new List<string>(m_values);
        }

        /// <summary>
        /// Finds name with FindControl relative to container and throws if no control is found.
        /// </summary>
        internal static List<string> ExtractValues(Control container, string name)
        {
            Control c = container.FindControl(name);
            if (c != null)
            {
                return ExtractValues(c);
            }
            else
            {
                throw new Exception("Can't find control for id " + name);
            }
        }
        
        /// <summary>
        /// A multi-select HtmlSelect gives its selected item values, possibly none. Any other
        /// control is read by reflection: its Value property if it has one, else Text.
        /// Whitespace-only text becomes "", so a TextBox holding "  " gives a single "" entry. A
        /// control with neither property throws.
        /// </summary>
        internal static List<string> ExtractValues(Control c)
        {
            // special case: multiselect
            if (c is HtmlSelect && ((HtmlSelect)c).Multiple)
            {
                List<string> vals = new List<string>();
                foreach (ListItem item in ((HtmlSelect)c).Items)
                {
                    if (item.Selected)
                    {
                        vals.Add(item.Value);
                    }
                }
                return vals;
            }
            
            string val;
            // Value is tried before Text, so a control that has both contributes its Value.
            val = ReadProp(c, "Value") ?? ReadProp(c, "Text");
            if (val != null)
            {
                List<string> result = new List<string>();
                if (string.IsNullOrEmpty(val.Trim()))
                {
                    val = "";
                }
                result.Add(val);
                return result;
            }

            throw new Exception("Can't extract value from control of type " + c.GetType().Name);
        }

        /// <summary>
        /// Looks up a public or non-public instance property by name and returns its value as text,
        /// or null when the type has no such property.
        /// </summary>
        static string ReadProp(object o, string propName)
        {
            const BindingFlags flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic ;
            PropertyInfo pi = o.GetType().GetProperty(propName, flags);
            if (pi != null)
            {
                return pi.GetValue(o, null).ToString();
            }
            return null;
        }

        /// <summary>
        /// For a range, two bounds already count as multiple, but ToQueryString returns through the
        /// range branch before it tests this.
        /// </summary>
        public override bool HasMultipleValues
        {
            get
            {
                return m_values != null && m_values.Count > 1;
            }
        }

        /// <summary>
        /// Set by the constructor that was used, not by how many values were loaded.
        /// </summary>
        public override bool IsRange
        {
            get
            {
                return m_isRange;
            }
        }
    }
}
