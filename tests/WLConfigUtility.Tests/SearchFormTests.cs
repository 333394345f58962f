/*
 * Takes a search form from designer XML to the compiled form the custom-search page reads.
 * DesignerForm fills the designer skeleton. The first test then saves, registers and compiles the
 * form through WLSearchForm, CustomizationHelper and SearchFormCompiler, checks the compiled UI,
 * TokenMap, Query, Summary and sort options with XPath, and deletes the form. A second test checks
 * how summary formats split into optional bracketed parts. Both share the install folder
 * collection, so they never run in parallel with the configuration tests.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using WLConfigUtility.SearchFormUtil;
using WLControls;
using Xunit;

namespace WLConfigUtility.Tests
{
    [Collection("install folder")]
    public class SearchFormTests
    {
        public SearchFormTests()
        {
            InstallFolder.EnsureSet();
        }

        // A designer form as the designer's SaveSearchForm writes it: a label and a text box for a
        // field, a basic search shown as radio buttons, a date range, sort options and
        // constraints joined with And, one of them conditional.
        private static XmlDocument DesignerForm(WLSearchForm form)
        {
            // The base document must already hold the SearchFormElements, SearchConstraints,
            // Summary and SortOptions nodes selected below; a missing one would make the next
            // property set throw a NullReferenceException.
            XmlDocument doc = form.GenerateBaseDesignerXml();
            XmlNode elements = doc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/SearchFormElements");
            // The three rows become three compiled pieces: the Amount label with a required text
            // box defaulting to 5, the EntryType list shown as buttons (two items, so two radios),
            // and the CreateDate range. UseHeadColumn with HeadAlignment Right becomes the
            // text-align:right style checked later.
            elements.InnerXml =
                "<FormElementTable Columns='2' Rows='3' UseHeadColumn='True' HeadAlignment='Right'>" +
                "<TableRow><TableCell><FormElementText For='Field:[Amount]'>Amount</FormElementText></TableCell>" +
                "<TableCell><FormElementInput BindType='Field' BindValue='Field:[Amount]' InputType='Text' Required='True' RequiredText='Needed' MaxLength='10' MatchWholeWord='False' UseWildcards='False'>" +
                "<Default Value='5' /><List Definition='Default' Input='DropDownList' /></FormElementInput></TableCell></TableRow>" +
                "<TableRow><TableCell ColSpan='2'><FormElementInput BindType='Basic' BindValue='EntryType' InputType='List' Required='False' MatchWholeWord='False' UseWildcards='False'>" +
                "<List Definition='Custom' Input='Button' ButtonLayout='0'><ListItem Value='D'>Documents</ListItem><ListItem Value='F'>Folders</ListItem></List></FormElementInput></TableCell></TableRow>" +
                "<TableRow><TableCell ColSpan='2'><FormElementInput BindType='Basic' BindValue='CreateDate' InputType='DateRange' Required='False' MatchWholeWord='False' UseWildcards='False'>" +
                "<List Definition='Default' Input='DropDownList' /></FormElementInput></TableCell></TableRow>" +
                "</FormElementTable>" +
                "<FormElementSortSelector Label='SORT_BY' /><FormElementButton Action='Submit'>Search</FormElementButton><FormElementButton Action='Reset'>Reset</FormElementButton>";
            XmlNode constraints = doc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/SearchConstraints");
            // Join=And becomes the Query/And root of the compiled query.
            XmlConfigHelper.AddAttribute(doc, constraints, "Join", "And");
            // Order matters for the positional XPaths later: Constraint[1] is Amount, the Or holds
            // the conditional EntryType constraint and the custom query, and Constraint[2] is
            // CreateDate. The &quot; entities are XML escapes, so the compiled Query attribute
            // holds plain double quotes.
            constraints.InnerXml =
                "<BoundConstraint ConstraintInput='Field:[Amount]' ComparisonType='GreaterThanEqualTo' />" +
                "<OrConstraint><BoundConstraint ConstraintInput='EntryType' ComparisonType='EqualTo' ConditionInput='Field:[Amount]' ConditionType='NotEmpty' ConditionValue='' />" +
                "<CustomConstraint ConstraintDefinition='{LF:Name=&quot;%(Field:[Amount])*&quot;}' /></OrConstraint>" +
                "<BoundConstraint ConstraintInput='CreateDate' ComparisonType='EqualTo' />";
            // The bracketed part uses the EntryType token, so it is dropped from the summary when
            // that token is empty.
            doc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/Summary").InnerText = "Amount %(Field:[Amount])[ of type %(EntryType)]";
            XmlNode sort = doc.SelectSingleNode("/Weblink.SearchFormDesigner/SearchForm/SortOptions");
            // fAmount is both the default sort and the only option offered.
            XmlConfigHelper.AddAttribute(doc, sort, "Default", "fAmount");
            XmlConfigHelper.AddNode(doc, sort, "SortOption").InnerText = "fAmount";
            return doc;
        }

        /// <summary>
        /// A missing node fails with its path instead of a NullReferenceException;
        /// XPathNavigator.GetAttribute returns an empty string when the attribute is absent.
        /// </summary>
        private static string Attr(XPathNavigator nav, string path, string attribute)
        {
            XPathNavigator node = nav.SelectSingleNode(path);
            Assert.True(node != null, "missing " + path);
            return node.GetAttribute(attribute, "");
        }

        // The designer saves and compiles a form; the custom-search page lists it and reads the
        // compiled file the way CustomSearch/CustomSearchParser do.
        [Fact]
        public void DesignerFormCompilesToTheFormTheCustomSearchParserReads()
        {
            CustomizationHelper helper = new CustomizationHelper("", false, "WebLink");
            WLSearchForm form = new WLSearchForm("Sample", "", helper);
            form.SearchName = "Invoices by amount";
            form.Description = "Find invoices";
            form.ID = "Invoicesbyamount";
            form.Version = "10";
            // The designer file is written and registered for Sample under the form ID before the
            // compiler runs.
            DesignerForm(form).Save(form.GetDesignerPath());
            helper.SetSearchFormsDesignerFile(form.GetDesignerPath(), "Sample", form.ID);
            new SearchFormCompiler(form).Compile();

            // A fresh listing reads the repository's forms anew, so it sees only what was written:
            // one form with its name and version.
            RepositorySearchForms listed = new SearchFormListing(helper).GetRepositorySearchForms("Sample");
            Assert.Equal(new[] { "Invoicesbyamount" }, listed.GetSearchIDs());
            Assert.Equal("Invoices by amount", listed["Invoicesbyamount"].SearchName);
            Assert.Equal("10", listed["Invoicesbyamount"].Version);

            XPathNavigator nav;
            using (XmlReader reader = XmlReader.Create(helper.GetSearchFormsCompiledFile("Sample", "Invoicesbyamount")))
            {
                // XPathDocument loads the whole file, so nav stays usable after the reader is
                // disposed; XmlSpace.Preserve keeps whitespace nodes.
                nav = new XPathDocument(reader, XmlSpace.Preserve).CreateNavigator().SelectSingleNode("/Weblink.SearchForm/SearchForm");
            }
            Assert.Equal("Invoices by amount", nav.GetAttribute("Name", ""));

            // UI: server controls with the ids the query names; the search controls in their namespaces
            XmlNamespaceManager ns = new XmlNamespaceManager(nav.NameTable);
            // The lf and asp prefixes must be bound for the XPaths below, because an unprefixed
            // name step matches only elements in no namespace.
            ns.AddNamespace("lf", SearchFormCompiler.LfNamespace);
            ns.AddNamespace("asp", SearchFormCompiler.WebControlsNamespace);
            // Control ids drop the token's punctuation: Field:[Amount] becomes FieldAmount, the id
            // shared by the label, input, validator and query.
            Assert.Equal("FieldAmount", nav.SelectSingleNode("UI/table/tr/td/label", ns).GetAttribute("for", ""));
            Assert.Equal("text-align:right", Attr(nav, "UI/table/tr/td", "style"));
            XPathNavigator amount = nav.SelectSingleNode("UI//input[@id='FieldAmount']", ns);
            Assert.Equal("server", amount.GetAttribute("runat", ""));
            // Default Value=5 becomes the input's initial value; Required=True adds the validator
            // checked next.
            Assert.Equal("5", amount.GetAttribute("value", ""));
            Assert.Equal("FieldAmount", nav.SelectSingleNode("UI//asp:RequiredFieldValidator", ns).GetAttribute("ControlToValidate", ""));
            // Both ListItems become radio inputs sharing the group name EntryType.
            XPathNodeIterator radios = nav.Select("UI//input[@type='radio'][@name='EntryType']", ns);
            Assert.Equal(2, radios.Count);
            // A date range splits into two controls, CreateDate_Begin and CreateDate_End.
            Assert.NotNull(nav.SelectSingleNode("UI//lf:DateInput[@id='CreateDate_Begin'][@runat='server']", ns));
            Assert.NotNull(nav.SelectSingleNode("UI/lf:SortSelector", ns));
            Assert.Equal("Search", nav.SelectSingleNode("UI/lf:Submit", ns).GetAttribute("Text", ""));
            Assert.NotNull(nav.SelectSingleNode("UI/lf:Reset", ns));

            // TokenMap: the names constraints and the summary use
            Assert.Equal("FieldAmount", Attr(nav, "TokenMap/*[@Name='Field:[Amount]']", "ControlID"));
            // A radio group has no single control, so its token maps to GroupName; the range token
            // carries the EndID of its second control.
            Assert.Equal("EntryType", Attr(nav, "TokenMap/*[@Name='EntryType']", "GroupName"));
            Assert.Equal("CreateDate_End", Attr(nav, "TokenMap/*[@Name='CreateDate']", "EndID"));

            // Query: parsed by ParseSearch / ConstraintNode.LoadFromXml with Enum.Parse
            XPathNavigator field = nav.SelectSingleNode("Query/And/Constraint[1]");
            // Enum.Parse throws on an unknown name, so these checks also hold the compiled
            // attribute spellings to the enum members.
            Assert.Equal(ConstraintSearchType.Field, Enum.Parse(typeof(ConstraintSearchType), field.GetAttribute("Type", "")));
            Assert.Equal(ConstraintOperator.GreaterThanEqualTo, Enum.Parse(typeof(ConstraintOperator), field.GetAttribute("Operator", "")));
            Assert.Equal("Amount", field.GetAttribute("FieldName", ""));
            Assert.Equal("FieldAmount", field.GetAttribute("ControlID", ""));
            // The designer's OrConstraint sits inside the And, and its first child is the
            // conditional EntryType constraint, with its condition carried over unchanged.
            XPathNavigator basic = nav.SelectSingleNode("Query/And/Or/Constraint[1]");
            Assert.Equal(BasicSearchType.EntryType, Enum.Parse(typeof(BasicSearchType), basic.GetAttribute("SearchName", "")));
            Assert.Equal("EntryType", basic.GetAttribute("GroupName", ""));
            Assert.Equal("Field:[Amount]", basic.GetAttribute("ConditionInput", ""));
            Assert.Equal(ConditionType.NotEmpty, Enum.Parse(typeof(ConditionType), basic.GetAttribute("ConditionType", "")));
            Assert.Equal("{LF:Name=\"%(Field:[Amount])*\"}", Attr(nav, "Query/And/Or/Constraint[@Type='Custom']", "Query"));
            XPathNavigator range = nav.SelectSingleNode("Query/And/Constraint[2]");
            // The bind value CreateDate compiles to the search name Created, with the end control
            // in ControlID2.
            Assert.Equal(BasicSearchType.Created, Enum.Parse(typeof(BasicSearchType), range.GetAttribute("SearchName", "")));
            Assert.Equal("CreateDate_End", range.GetAttribute("ControlID2", ""));

            Assert.Equal("Amount %(Field:[Amount])[ of type %(EntryType)]", nav.SelectSingleNode("Summary").Value);
            Assert.Equal("fAmount", Attr(nav, "SortOptions", "Default"));

            // Deleting removes the compiled file and a fresh listing finds nothing, which also
            // leaves the shared install folder without this form.
            listed.DeleteForm("Invoicesbyamount");
            Assert.False(File.Exists(helper.GetSearchFormsCompiledFile("Sample", "Invoicesbyamount")));
            Assert.Empty(new SearchFormListing(helper).GetRepositorySearchForms("Sample").GetSearchIDs());
        }

        // CustomSearchParser.GetSearchSummary walks the tree: a bracketed part is dropped when one
        // of its tokens is empty; the brackets of a field token are no part.
        [Fact]
        public void SummaryFormatParsesIntoOptionalParts()
        {
            // Without an optional part the tree is just the plain string; the brackets in
            // Field:[Amount] follow %( and are not an optional part.
            Assert.Equal("Amount %(Field:[Amount])", Parser.CreateParseTree("Amount %(Field:[Amount])"));

            // Trace: the text before the first outer bracket, the bracketed part as a list, then
            // the trailing text, giving three items.
            List<object> tree = Assert.IsType<List<object>>(Parser.CreateParseTree("Amount %(Field:[Amount])[ of type %(EntryType)[ in %(Vol)]] done"));
            Assert.Equal(3, tree.Count);
            Assert.Equal("Amount %(Field:[Amount])", tree[0]);
            // Inside the part, the text before the nested bracket comes first, and the nested part
            // is a list of its own.
            List<object> part = Assert.IsType<List<object>>(tree[1]);
            Assert.Equal(" of type %(EntryType)", part[0]);
            Assert.Equal(new List<object> { " in %(Vol)" }, part[1]);
            Assert.Equal(" done", tree[2]);
        }
    }
}
