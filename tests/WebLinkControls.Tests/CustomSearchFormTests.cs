using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.XPath;
using WLConfigUtility;
using WLControls;
using Xunit;

namespace WebLinkControls.Tests
{
    // A form saved by the designer is compiled by WLConfigUtility; the custom-search service reads the
    // compiled file into the inputs the portal shows and turns the values posted back into the query.
    public class CustomSearchFormTests
    {
        private const string Designer =
            "<Weblink.SearchFormDesigner Version='10'><SearchForm ID='Invoices' Name='Invoices' Description=''>" +
            "<SearchFormElements><FormElementTable Columns='2' Rows='3'>" +
            "<TableRow><TableCell><FormElementText For='Field:[Amount]'>Amount</FormElementText></TableCell>" +
            "<TableCell><FormElementInput BindType='Field' BindValue='Field:[Amount]' InputType='Text'><Default Value='5' /></FormElementInput></TableCell></TableRow>" +
            "<TableRow><TableCell><FormElementText For='EntryType'>Type</FormElementText></TableCell>" +
            "<TableCell><FormElementInput BindType='Basic' BindValue='EntryType' InputType='List'>" +
            "<List Definition='Custom' Input='Button'><ListItem Value='D'>Documents</ListItem><ListItem Value='F'>Folders</ListItem></List></FormElementInput></TableCell></TableRow>" +
            "<TableRow><TableCell><FormElementText For='CreateDate'>Created</FormElementText></TableCell>" +
            "<TableCell><FormElementInput BindType='Basic' BindValue='CreateDate' InputType='DateRange' /></TableCell></TableRow>" +
            "</FormElementTable><FormElementButton Action='Submit'>Search</FormElementButton></SearchFormElements>" +
            "<SearchConstraints Join='And'>" +
            "<BoundConstraint ConstraintInput='Field:[Amount]' ComparisonType='GreaterThanEqualTo' />" +
            "<BoundConstraint ConstraintInput='EntryType' ComparisonType='EqualTo' />" +
            "<BoundConstraint ConstraintInput='CreateDate' ComparisonType='EqualTo' />" +
            "</SearchConstraints><Summary /><SortOptions /></SearchForm></Weblink.SearchFormDesigner>";

        // a custom constraint naming a field input by its token, and a text search that must not match
        private const string TokenDesigner =
            "<Weblink.SearchFormDesigner Version='10'><SearchForm ID='Tokens' Name='Tokens' Description=''><SearchFormElements>" +
            "<FormElementInput BindType='Field' BindValue='Field:[Amount]' InputType='Text' />" +
            "<FormElementInput BindType='Basic' BindValue='Text' InputType='Text' /></SearchFormElements>" +
            "<SearchConstraints Join='And'>" +
            "<CustomConstraint ConstraintDefinition='{[]:[Amount]&gt;=\"%(Field:[Amount])\"}' />" +
            "<BoundConstraint ConstraintInput='Text' ComparisonType='NotEqualTo' />" +
            "</SearchConstraints><Summary /><SortOptions /></SearchForm></Weblink.SearchFormDesigner>";

        private static XPathNavigator CompiledForm(string designerXml)
        {
            XmlDocument designer = new XmlDocument();
            designer.LoadXml(designerXml);
            XmlDocument compiled = new SearchFormCompiler(new WLSearchForm("Sample", "Invoices", null)).Compile(designer);
            // read back as the service reads the compiled file: whitespace kept
            using (XmlReader reader = XmlReader.Create(new StringReader(compiled.OuterXml)))
            {
                return new XPathDocument(reader, XmlSpace.Preserve).CreateNavigator().SelectSingleNode("/Weblink.SearchForm/SearchForm");
            }
        }

        private static IEnumerable<SearchFormUIElement> Flatten(IEnumerable<SearchFormUIElement> elements)
        {
            foreach (SearchFormUIElement e in elements)
            {
                yield return e;
                foreach (SearchFormUIElement c in Flatten(e.children ?? new SearchFormUIElement[0]))
                {
                    yield return c;
                }
            }
        }

        [Fact]
        public void CompiledDesignerFormGivesTheInputsAndTheirQuery()
        {
            XPathNavigator form = CompiledForm(Designer);

            XPathNavigator ui = form.Clone();
            Assert.True(ui.MoveToChild("UI", ""));
            List<SearchFormUIElement> elements = Flatten(new CustomSearchService().GetUIChildren("Sample", ui)).ToList();

            InputElement amount = (InputElement)elements.Single(e => e.id == "FieldAmount");
            Assert.Equal(SearchFormElementType.INPUTTEXT, amount.type);
            Assert.Equal("5", amount.value);
            Assert.Equal("FieldAmount", elements.Single(e => e.type == SearchFormElementType.LABEL && e.innerText == "Amount").forAtt);
            List<InputElement> radios = elements.OfType<InputElement>().Where(e => e.name == "EntryType").ToList();
            Assert.Equal(new[] { "D", "F" }, radios.Select(r => r.value));
            Assert.Equal(new[] { "radio", "radio" }, radios.Select(r => r.inputType));
            Assert.Equal("EntryType_0", elements.Single(e => e.type == SearchFormElementType.LABEL && e.innerText == "Type").forAtt);
            Assert.Equal(new[] { "CreateDate_Begin", "CreateDate_End" },
                elements.Where(e => e.type == SearchFormElementType.DATE).Select(e => e.id));
            Assert.Contains(elements, e => e.type == SearchFormElementType.LABEL && e.innerText == " - ");
            Assert.Equal("Search", elements.Single(e => e.type == SearchFormElementType.SUBMIT).innerText);

            // the values come back under the inputs' names, as GetSearchQuery receives them
            var values = new Dictionary<string, string[]>
            {
                { "FieldAmount", new[] { "5" } },
                { "EntryType", new[] { "D", "F" } },
                { "CreateDate_Begin", new[] { "" } },
                { "CreateDate_End", new[] { "" } }
            };
            // the empty date range drops out; two checked types are either one
            Assert.Equal("({[]:[Amount]>=\"5\"} & (({LF:Name=\"*\", Type=\"D\"})|({LF:Name=\"*\", Type=\"F\"})))", QueryOf(form, values));
        }

        /// <summary>The query that the compiled form's Query section builds from the posted values.</summary>
        private static object QueryOf(XPathNavigator form, Dictionary<string, string[]> values)
        {
            var tokenMap = new Dictionary<string, string>();
            CustomSearchParser.LoadTokenMap(form, tokenMap);
            Assert.True(form.MoveToChild("Query", ""));
            RootNode root = new RootNode();
            CustomSearchParser.ParseSearch(form, root);
            // the overload on posted values (the test project compiles without System.Web, which the other names)
            var toQueryString = typeof(RootNode).GetMethod("ToQueryString", new[] { typeof(Dictionary<string, string[]>), typeof(IDictionary<string, string>) });
            return toQueryString.Invoke(root, new object[] { values, tokenMap });
        }

        [Fact]
        public void CustomConstraintTakesTheFieldTokenAndNotEqualTextBuilds()
        {
            XPathNavigator form = CompiledForm(TokenDesigner);
            var values = new Dictionary<string, string[]> { { "FieldAmount", new[] { "7" } }, { "Text", new[] { "draft" } } };
            // %(Field:[Amount]) is replaced by the amount posted; the text is taken out of all documents and folders
            Assert.Equal("({[]:[Amount]>=\"7\"} & ({LF:Name=\"*\",Type=\"DB\"} - (\"*draft*\")))", QueryOf(form, values));
        }

        [Fact]
        public void TextSearchQuotesPunctuationButNotLatinLetters()
        {
            // the text search element filters each phrase this way; ÷ is punctuation, ü a letter of the word
            Assert.Equal("Müller\"÷\"Meier", SearchFilterService.FilterTextSearchWithOperator("Müller÷Meier", true));
        }
    }
}
