/*
 * Drives the designer site's handlers over HTTP as an administrator does, then checks what the
 * hosted WebLink site shows once it has read the saved configuration again. Call posts JSON
 * arguments to a handler and unwraps the "data" of the answer. PostBack replays a page's hidden
 * ASP.NET fields so a form submit looks like a browser's. SignedInWebLinkVisitor first makes the
 * site reread its configuration and then signs in. Saved settings stay on the hosted sites across
 * tests, which is why the tests sit in the "Hosted sites" collection. The tests that turn on auto
 * login turn it off again in finally blocks. SmtpListener stands in as the mail server for the
 * e-mail page.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;
using Xunit;

namespace WebLinkDesigner.Tests
{
    /// <summary>
    /// The designer's jobs as an administrator does them over HTTP, signed in to the sample repository behind the
    /// licence check where a job needs the repository, and what the WebLink site then does with what was saved. The
    /// WebLink site reads the configuration again when its sign-in page is opened.
    /// </summary>
    [Collection("Hosted sites")]
    public class DesignerJobsTests
    {
        /// <summary>
        /// JavaScriptSerializer turns a JSON object into Dictionary&lt;string, object&gt; and a
        /// nested JSON array into an ArrayList, with whole numbers as int. The casts to ArrayList
        /// and Dictionary and the comparisons with int and bool throughout rely on this.
        /// </summary>
        private static readonly JavaScriptSerializer Json = new JavaScriptSerializer();

        /// <summary>The "data" of a handler's answer to the visitor.</summary>
        private static object Call(Visitor designer, string handlerMethod, object arguments)
        {
            // The anonymous arguments object is serialized to JSON as the request body.
            // handlerMethod is the handler path and method under the designer site, e.g.
            // "ConfigurationService.ashx/SaveWelcomeOptions".
            SiteResponse response = designer.Visit(handlerMethod, Json.Serialize(arguments));
            // Anything but 200 fails the test, and the message carries the status and body so the
            // handler's error text shows in the failure.
            Assert.True(200 == response.Status, handlerMethod + ": " + response.Status + " " + response.Body);
            var answer = Json.Deserialize<Dictionary<string, object>>(response.Body);
            // An answer without a "data" key gives null, so a caller can tell "no data" apart from
            // an empty string such as the "" that SaveWelcomeOptions answers on success.
            return answer.ContainsKey("data") ? answer["data"] : null;
        }

        private static Dictionary<string, object> Map(object o)
        {
            // The cast throws if the handler answered an array or a scalar where an object was
            // expected, so a shape change fails loudly.
            return (Dictionary<string, object>)o;
        }

        /// <summary>Posts a page's form back with its hidden fields and the given values, as a browser does.</summary>
        private static SiteResponse PostBack(Visitor visitor, string appUrl, SiteResponse page, params string[] namesAndValues)
        {
            // Only hidden inputs whose name begins with two underscores are kept, which are
            // ASP.NET's state fields, and only when the attributes come in the order type, name,
            // id, value. Each value is HTML-decoded from the page and then URL-escaped, so the
            // server gets back exactly what it rendered.
            var fields = Regex.Matches(page.Body, "<input type=\"hidden\" name=\"(__\\w+)\" id=\"\\w+\" value=\"([^\"]*)\"")
                .Cast<Match>().Select(m => m.Groups[1].Value + "=" + Uri.EscapeDataString(WebUtility.HtmlDecode(m.Groups[2].Value)));
            // namesAndValues must alternate name and value; an odd count throws at
            // namesAndValues[i + 1].
            for (int i = 0; i < namesAndValues.Length; i += 2)
            {
                // Added fields come after the hidden ones. A name that already appears among them
                // is sent twice rather than replaced.
                fields = fields.Concat(new[] { namesAndValues[i] + "=" + Uri.EscapeDataString(namesAndValues[i + 1]) });
            }
            // The form goes back to the same page URL as a form-encoded body, which ASP.NET treats
            // as a postback of that page.
            return visitor.Visit(appUrl, string.Join("&", fields), "application/x-www-form-urlencoded");
        }

        private static Visitor SignedInDesigner()
        {
            // The designer is signed in as admin, which passes the licence check the repository
            // jobs need.
            return Visitor.SignedIn(HostedSites.Designer, "admin", "admin");
        }

        /// <summary>The WebLink site after it has read the configuration again, with a visitor signed in.</summary>
        private static Visitor SignedInWebLinkVisitor(string user = "admin")
        {
            // This request to Login.aspx is what makes the WebLink site read the configuration
            // again, so settings saved in the designer just before take effect. It has to come
            // before the sign-in.
            Assert.Equal(200, HostedSites.WebLink.Process("Login.aspx", "cr=1", null, "AcceptsCookies=1").Status);
            return Visitor.SignedIn(HostedSites.WebLink, user, user);
        }

        [Fact]
        public void WelcomeTextAndBookmarksSavedInTheDesignerAppearOnTheWelcomePage()
        {
            // No sign-in is needed here because saving welcome options does not need the
            // repository.
            var designer = new Visitor(HostedSites.Designer);
            // The title's "&" and the text's "<" and ">" are saved raw. The welcome page's checks
            // further on show that they are HTML-encoded when rendered.
            Assert.Equal("", Call(designer, "ConfigurationService.ashx/SaveWelcomeOptions", new
            {
                vdirName = "WebLink",
                repoName = "Sample",
                options = new
                {
                    title = "Archive of Acme & Co",
                    text = "Find <invoices> here",
                    showSearchBox = false,
                    bookmarks = new[] { new { bookmarkType = "FOLDER", link = "2", text = "Invoices", display = "All invoices" } },
                },
                preview = false
            }));

            // Reading the options back checks that the save round-trips before the site itself is
            // consulted.
            var options = Map(Call(designer, "ConfigurationService.ashx/GetWelcomeOptions", new { vdirName = "WebLink", repoName = "Sample" }));
            Assert.Equal("Archive of Acme & Co", options["title"]);
            Assert.Equal("Find <invoices> here", options["text"]);
            Assert.Equal(false, options["showSearchBox"]);
            Assert.Equal("All invoices", Map(((ArrayList)options["bookmarks"])[0])["display"]);

            // Sample is the repository with dbid 0, as in the options saved above.
            SiteResponse welcome = SignedInWebLinkVisitor().Visit("Welcome.aspx?repo=Sample&dbid=0");
            Assert.Equal(200, welcome.Status);
            Assert.Contains("Archive of Acme &amp; Co", welcome.Body);
            Assert.Contains("Find &lt;invoices&gt; here", welcome.Body);
            Assert.Contains("All invoices", welcome.Body);
            // With showSearchBox false, the search form's container is not rendered at all rather
            // than hidden.
            Assert.DoesNotContain("id=\"SearchFormDiv\"", welcome.Body);
        }

        /// <summary>
        /// Saves the search form "Customers" as the designer's form editor sends it: a text box bound to the field
        /// Customer, with its label, that the search must match. The ID is "" for a new form.
        /// </summary>
        private static Dictionary<string, object> SaveCustomersForm(Visitor designer, string id = "Customers")
        {
            // The same input object is used both as the second form element and as the Bound
            // constraint's formElementInput, so the constraint refers to that text box and
            // compares it with the field by Equal.
            var input = new { type = 2, BindType = "Field", BindValue = "Customer", InputType = "Text", customList = new object[0] };
            // The id decides between an update ("Customers") and a new form (""). A caller can
            // read searchFormId and previewUrl from the returned map.
            return Map(Call(designer, "SearchFormService.ashx/SaveSearchForm", new
            {
                vdirName = "WebLink",
                repoName = "Sample",
                searchForm = new
                {
                    id,
                    name = "Customers",
                    description = "Invoices of one customer",
                    formElements = new object[] { new { type = 1, label = "Customer name", labelFor = "Customer", customList = new object[0] }, input },
                    constraints = new object[] { new { constraintType = "Bound", formElementInput = input, comparisonType = "Equal", children = new object[0] } },
                    constraintJoinType = "And",
                    summary = "",
                    sortOptions = new object[0]
                },
                preview = false
            }));
        }

        /// <summary>Runs the saved search form "Customers" on the site for the customer's name.</summary>
        private static SiteResponse RunCustomersForm(Visitor visitor, string customer)
        {
            const string url = "CustomSearch9.aspx?SearchName=Customers&repo=Sample&dbid=0";
            // The text box posts under its bound field name "Customer". SubmitButton=Submit stands
            // for the click of the submit button that makes the page run the search.
            return PostBack(visitor, url, visitor.Visit(url), "Customer", customer, "SubmitButton", "Submit");
        }

        [Fact]
        public void ASearchFormBuiltFromTheRepositoryIsSavedAndRunsInCustomSearch()
        {
            Visitor designer = SignedInDesigner();
            // The Sample repository has exactly one template, Invoice; its fields are listed in
            // the template's order on the next line.
            Assert.Equal(new object[] { "Invoice" }, (IEnumerable)Call(designer, "SearchFormService.ashx/GetAllTemplates", new { vdirName = "WebLink", repoName = "Sample" }));
            var fields = Map(Call(designer, "SearchFormService.ashx/GetTemplateFields", new { vdirName = "WebLink", repoName = "Sample", templateName = "Invoice" }));
            Assert.Equal(new object[] { "Customer", "Amount", "Invoice Date", "Status" }, (IEnumerable)fields["fieldData"]);
            // The Status field's list values are what GetDefaultList answers, in list order.
            Assert.Equal(new object[] { "Open", "Paid", "Overdue" }, (IEnumerable)Call(designer, "SearchFormService.ashx/GetDefaultList", new { fieldName = "Status", vdirName = "WebLink", repoName = "Sample" }));
            // The ID is derived from the name with the space and "!" removed: "Tax Form!" gives
            // "TaxForm".
            Assert.Equal("TaxForm", Call(designer, "SearchFormService.ashx/GenerateFormID", new { vdirName = "WebLink", repoName = "Sample", searchName = "Tax Form!" }));

            var saved = SaveCustomersForm(designer);
            // Saving with the explicit id "Customers" keeps that id, so the test does not depend
            // on whether an earlier test already saved this form.
            Assert.Equal("Customers", saved["searchFormId"]);
            var form = Map(Call(designer, "SearchFormService.ashx/GetSearchForm", new { vdirName = "WebLink", repoName = "Sample", searchFormId = "Customers" }));
            Assert.Equal("Invoices of one customer", form["description"]);
            Assert.Equal("Customer", Map(((ArrayList)form["formElements"])[1])["BindValue"]);
            // A new form may not take the name of another.
            Assert.StartsWith("err:", (string)SaveCustomersForm(designer, "")["previewUrl"]);

            Visitor visitor = SignedInWebLinkVisitor();
            SiteResponse page = visitor.Visit("CustomSearch9.aspx?SearchName=Customers&repo=Sample&dbid=0");
            Assert.Equal(200, page.Status);
            Assert.Contains("Invoices of one customer", page.Body);
            // The label is rendered with for="Customer", tying it to the text box that the form
            // element binds to the field.
            Assert.Contains("<label for=\"Customer\">Customer name</label>", page.Body);
            SiteResponse results = RunCustomersForm(visitor, "Acme Corporation");
            Assert.Equal(200, results.Status);
            Assert.Contains("Invoice 1001", results.Body);
            // Only Invoice 1001 belongs to the customer posted, so 1002 must be filtered out by
            // the Equal constraint.
            Assert.DoesNotContain("Invoice 1002", results.Body);
        }

        [Fact]
        public void ASearchFormWhoseInputIsNotAfterItsLabelIsSavedAndLoadsBack()
        {
            Visitor designer = SignedInDesigner();
            // The input comes first and the labelled text last, with nothing after it to pair with.
            var input = new { type = 2, BindType = "Field", BindValue = "Customer", InputType = "Text", customList = new object[0] };
            var saved = Map(Call(designer, "SearchFormService.ashx/SaveSearchForm", new
            {
                vdirName = "WebLink",
                repoName = "Sample",
                searchForm = new { id = "", name = "Customers reversed", description = "", formElements = new object[] { input, new { type = 1, label = "Customer name", labelFor = "Customer", customList = new object[0] } }, constraints = new object[0], constraintJoinType = "And", summary = "", sortOptions = new object[0] },
                preview = false
            }));
            // A successful save that is not a preview answers no previewUrl.
            Assert.Null(saved["previewUrl"]);
            // A new form's ID is generated from its name, so it is read from the answer rather
            // than assumed.
            var form = Map(Call(designer, "SearchFormService.ashx/GetSearchForm", new { vdirName = "WebLink", repoName = "Sample", searchFormId = saved["searchFormId"] }));
            var elements = ((ArrayList)form["formElements"]).Cast<Dictionary<string, object>>().ToList();
            // The elements come back in the order they were sent, input first, with the trailing
            // label left on its own.
            Assert.Equal("Customer", elements[0]["BindValue"]);
            Assert.Equal("Customer name", elements[1]["label"]);
        }

        [Fact]
        public void TheSortOptionsOfferTheRepositorysColumnsAndTheTemplatesFields()
        {
            Visitor designer = SignedInDesigner();
            // The answer is a list of groups, each a list of option objects. This flattens every
            // group to its options' display names.
            var groups = ((IEnumerable)Call(designer, "SearchFormService.ashx/GetSortOptions", new { vdirName = "WebLink", repoName = "Sample", templateNames = new[] { "Invoice" } }))
                .Cast<IEnumerable>().Select(g => g.Cast<Dictionary<string, object>>().Select(o => (string)o["displayName"]).ToArray()).ToArray();
            // The designer's names of columns the column list knows by another name (Creator, Size, Type, Path, ID) are
            // offered with its display name; those it has no name for (Locked, SignatureStatus, most records management
            // columns) are not offered.
            Assert.Equal(new[] { "Name", "Date created", "Creator", "Total document size", "Page count", "Date modified", "Entry type", "Volume", "Template", "Path", "ID" }, groups[0]);
            // The second group holds the records management columns the column list has a name
            // for, and the third holds the template's fields in template order.
            Assert.Equal(new[] { "Retention schedule" }, groups[1]);
            Assert.Equal(new[] { "Customer", "Amount", "Invoice Date", "Status" }, groups[2]);
        }

        [Fact]
        public void ASavedThemeColourAndLogoAreInWhatTheSitesPagesLoad()
        {
            var designer = new Visitor(HostedSites.Designer);
            // The colour at index 1 of the default list is the one that the stylesheet check below
            // finds as a background colour.
            var colors = Map(Call(designer, "ThemeService.ashx/GetDefaultColors", new { }));
            Map(((ArrayList)colors["colors"])[1])["color"] = "#ABCDEF";
            var images = Map(Call(designer, "ThemeService.ashx/GetDefaultImages", new { }));
            // A one-pixel GIF chosen in the designer's file picker arrives as a data URL.
            Map(images["welcomeLogo"])["url"] = "data:image/gif;base64,R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==";
            // Saving needs no sign-in; the same colors and images maps are modified and saved
            // again for the preview further on.
            Call(designer, "ThemeService.ashx/SaveTheme", new { vdirName = "WebLink", colors, images, preview = false });

            SiteResponse welcome = SignedInWebLinkVisitor().Visit("Welcome.aspx?repo=Sample&dbid=0");
            // The stylesheet path is taken from the page's link, relative to /WebLink/, so it can
            // be requested from the hosted site directly.
            string css = Regex.Match(welcome.Body, "<link href=\"/WebLink/([^\"]*CustomWebLinkStyles.css)\"").Groups[1].Value;
            SiteResponse stylesheet = HostedSites.WebLink.Process(css, "", null, "");
            Assert.Equal(200, stylesheet.Status);
            Assert.Contains("background-color: #ABCDEF;", stylesheet.Body);
            string logo = Regex.Match(welcome.Body, "<img src=\"/WebLink/([^\"]*)\" id=\"WelcomeIcon\"").Groups[1].Value;
            // The data URL's image is stored under the name WelcomeLogo.gif, with the extension
            // taken from its MIME type.
            Assert.EndsWith("WelcomeLogo.gif", logo);
            // The image path may carry a query string; it is cut off before the file is requested
            // on its own.
            Assert.Equal(200, HostedSites.WebLink.Process(logo.Split('?')[0], "", null, "").Status);

            // A preview is shown by the site's pages opened with its key; the live stylesheet stays.
            Map(((ArrayList)colors["colors"])[1])["color"] = "#FEDCBA";
            // With preview true the answer is not empty but the query string for opening a page in
            // preview.
            string query = (string)Call(designer, "ThemeService.ashx/SaveTheme", new { vdirName = "WebLink", colors, images, preview = true });
            // The preview key is exactly seven lower-case letters or digits appended to the
            // repository's query.
            Assert.Matches("^repo=Sample&dbid=0&preview=[a-z0-9]{7}$", query);
            welcome = SignedInWebLinkVisitor().Visit("Welcome.aspx?" + query);
            string previewCss = Regex.Match(welcome.Body, "<link href=\"/WebLink/([^\"]*CustomWebLinkStyles.css)\"").Groups[1].Value;
            // A page opened with the preview key links to another stylesheet path, so the preview
            // cannot overwrite what the live pages load.
            Assert.NotEqual(css, previewCss);
            Assert.Contains("background-color: #FEDCBA;", HostedSites.WebLink.Process(previewCss, "", null, "").Body);
            Assert.Contains("background-color: #ABCDEF;", HostedSites.WebLink.Process(css, "", null, "").Body);
        }

        [Fact]
        public void EmailSettingsSavedInTheDesignerAreThoseTheEmailPageSendsWith()
        {
            // The listener stops when the using block ends; its port is chosen by the system and
            // is read here.
            using (var smtp = new SmtpListener())
            {
                var designer = new Visitor(HostedSites.Designer);
                // The SMTP server is given as host:port so mail goes to the local listener.
                // enableCaptcha false is what hides the captcha section checked below.
                Call(designer, "ConfigurationService.ashx/SaveEmailOptions", new
                {
                    vdirName = "WebLink",
                    options = new { enableEmail = true, smtpServer = "127.0.0.1:" + smtp.Port, replyAddress = "archive@example.com", providerString = "", smtpSsl = false, requireCredentials = false, username = "", password = "", passwordChanged = false, enableCaptcha = false, enforceMaxRecipients = true }
                });
                // Reading the options back checks the reply address that the sent message must use
                // as its sender.
                var options = Map(Call(designer, "ConfigurationService.ashx/GetEmailOptions", new { vdirName = "WebLink" }));
                Assert.Equal("archive@example.com", options["replyAddress"]);

                Visitor visitor = SignedInWebLinkVisitor();
                SiteResponse page = visitor.Visit("EmailDocument.aspx?id=10&repo=Sample&dbid=0");
                Assert.Contains("<div id=\"CaptchaSection\" class=\"CaptchaSection\" style=\"Display:none;\">", page.Body);
                // Document 10 is Invoice 1001. The captcha answer is left empty because the
                // captcha is off, and Submit=Send stands for the click on the send button.
                SiteResponse sent = PostBack(visitor, "EmailDocument.aspx?id=10&repo=Sample&dbid=0", page, "EmailTo", "customer@example.com", "EmailName", "Ann", "EmailAddress", "", "EmailMessage", "Your invoice", "UserResponse", "", "Submit", "Send");

                // A sent message ends in a 302 redirect to the success page instead of a page of
                // its own.
                Assert.Equal(302, sent.Status);
                Assert.StartsWith("/WebLink/EmailDocumentSuccess.aspx", sent.Header("Location"));
                string conversation;
                // The listener thread appends to Conversation as lines arrive, so it is read under
                // the same lock.
                lock (smtp.Conversation) { conversation = smtp.Conversation.ToString(); }
                Assert.Contains("MAIL FROM:<archive@example.com>", conversation);
                Assert.Contains("RCPT TO:<customer@example.com>", conversation);
                // The document's name appears in the message text that the listener recorded with
                // the envelope.
                Assert.Contains("Invoice 1001", conversation);
            }
        }

        [Fact]
        public void TheRepositoryServiceBrowsesTheSignedInRepositoryForThePickers()
        {
            Visitor designer = SignedInDesigner();
            // The default repository is the one configured for the WebLink virtual directory.
            var defaultRepo = Map(Call(designer, "RepositoryService.ashx/GetDefaultRepoForVdir", new { vdirName = "WebLink" }));
            Assert.Equal("Sample", defaultRepo["repo"]);
            // The designer is already signed in to Sample, so no further login is asked for.
            Assert.Equal(false, Call(designer, "RepositoryService.ashx/GetNeedsLogin", new { vdirName = "WebLink", repoName = "Sample", dbid = 0 }));

            // Folder 1 is the repository's root; only its folders are compared, sorted by name, so
            // documents and listing order do not matter.
            var root = ((ArrayList)Call(designer, "RepositoryService.ashx/GetFolderListing", new { vdirName = "WebLink", repoName = "Sample", folderId = 1 })).Cast<Dictionary<string, object>>().ToList();
            Assert.Equal(new[] { "Correspondence", "HR", "Invoices" }, root.Where(e => (string)e["entryType"] == "FOLDER").Select(e => (string)e["name"]).OrderBy(n => n));
            var invoices = ((ArrayList)Call(designer, "RepositoryService.ashx/GetFolderListing", new { vdirName = "WebLink", repoName = "Sample", folderId = 2 })).Cast<Dictionary<string, object>>();
            // Folder 2 is Invoices, which holds Invoice 1001 as document 10.
            Assert.Contains(invoices, e => (string)e["name"] == "Invoice 1001" && (int)e["id"] == 10 && (string)e["entryType"] == "DOCUMENT");

            var crumbs = ((ArrayList)Call(designer, "RepositoryService.ashx/GetBreadcrumbToEntry", new { vdirName = "WebLink", repoName = "Sample", entryId = 10 })).Cast<Dictionary<string, object>>();
            // The breadcrumb runs from the repository down to the entry's parent folder and leaves
            // out the entry itself.
            Assert.Equal(new[] { "Sample", "Invoices" }, crumbs.Select(e => (string)e["name"]));

            var trustees = ((ArrayList)Call(designer, "RepositoryService.ashx/GetTrusteeListing", new { vdirName = "WebLink", repoName = "Sample", searchString = "reader" })).Cast<Dictionary<string, object>>();
            // Searching "reader" matches exactly one trustee; Assert.Single fails on none or
            // several.
            Assert.Equal("S-1-5-21-3000000001-3000000002-3000000003-1001", Assert.Single(trustees)["sid"]);

            Call(designer, "RepositoryService.ashx/LogOut", new { });
            // After LogOut the listing is an empty list, not an error status, so the pickers show
            // nothing.
            Assert.Empty((ArrayList)Call(designer, "RepositoryService.ashx/GetFolderListing", new { vdirName = "WebLink", repoName = "Sample", folderId = 1 }));
        }

        [Fact]
        public void TheSearchResultLayoutIsPreviewedSavedWithItsXsltAndTheSiteShowsResultsWithIt()
        {
            var designer = new Visitor(HostedSites.Designer);
            var options = Map(Call(designer, "ConfigurationService.ashx/GetSearchResultsOptions", new { vdirName = "WebLink" }));
            var entries = ((ArrayList)options["displayEntries"]).Cast<Dictionary<string, object>>().ToList();
            // The display entries come back as localization keys, in the order the results page
            // shows their modules.
            Assert.Equal(new[] { "STR_ENTRY_PROPERTIES", "STR_USER_PROPERTIES", "STR_CONTEXT_HITS", "STR_THUMBNAILS", "STR_METADATA_DISPLAY" }, entries.Select(e => (string)e["name"]));
            // The field values are no longer shown; the entry properties are.
            entries.Single(e => (string)e["name"] == "STR_METADATA_DISPLAY")["displayMode"] = 2;

            // The sample URL is an absolute path under /Designer/, so that prefix is cut off
            // before the request goes to the designer host.
            string preview = (string)Call(designer, "ConfigurationService.ashx/GetSampleSearchResultsUrl", new { vdirName = "WebLink", options });
            SiteResponse sample = HostedSites.Designer.Process(preview.Substring("/Designer/".Length), "", null, "");
            // The sample results page shows three made-up results, formatted with the options sent
            // rather than with those saved.
            Assert.Contains("class=\"SearchResultsHeader\">Results 1-3 of 3", sample.Body);
            Assert.Contains("PropertiesModule", sample.Body);
            Assert.DoesNotContain("MetadataModule", sample.Body);
            // The preview is styled with the WebLink site's stylesheet.
            Assert.Contains(".InvisibleText {", sample.Body);

            // Only this save changes the site; until then the new display mode lived only in the
            // preview.
            Assert.Equal(true, Call(designer, "ConfigurationService.ashx/SaveSearchResultsOptions", new { vdirName = "WebLink", options }));
            options = Map(Call(designer, "ConfigurationService.ashx/GetSearchResultsOptions", new { vdirName = "WebLink" }));
            Assert.Equal(2, ((ArrayList)options["displayEntries"]).Cast<Dictionary<string, object>>().Single(e => (string)e["name"] == "STR_METADATA_DISPLAY")["displayMode"]);

            // The Customers form is saved again so this test can run on its own, without relying
            // on an earlier test having saved it.
            SaveCustomersForm(SignedInDesigner());
            SiteResponse results = RunCustomersForm(SignedInWebLinkVisitor(), "Acme Corporation");
            Assert.Contains("Invoice 1001", results.Body);
            // The site's real search results follow the saved layout, showing the properties
            // module and not the metadata one.
            Assert.Contains("PropertiesModule", results.Body);
            Assert.DoesNotContain("MetadataModule", results.Body);
        }

        [Fact]
        public void DocumentViewerAndSearchOptionsSavedInTheDesignerAreTheSitesDefaults()
        {
            var designer = new Visitor(HostedSites.Designer);
            var viewer = Map(Call(designer, "ConfigurationService.ashx/GetDocViewerOptions", new { vdirName = "WebLink" }));
            viewer["showBreadcrumb"] = false;
            viewer["zoomLevel"] = 150;
            // Each save answers true on success, and the other viewer options go back unchanged
            // from the map read before.
            Assert.Equal(true, Call(designer, "ConfigurationService.ashx/SaveDocViewerOptions", new { vdirName = "WebLink", options = viewer }));
            var search = Map(Call(designer, "ConfigurationService.ashx/GetSearchOptions", new { vdirName = "WebLink" }));
            search["enableNameSearch"] = false;
            search["enableFieldsSearch"] = true;
            search["useFuzzySearch"] = true;
            search["fuzzySearchType"] = "LETTERS";
            search["fuzzyLetters"] = 2;
            // The search options are saved with a repository name, but they are read back per
            // virtual directory alone.
            Assert.Equal(true, Call(designer, "ConfigurationService.ashx/SaveSearchOptions", new { vdirName = "WebLink", repoName = "Sample", options = search }));
            search = Map(Call(designer, "ConfigurationService.ashx/GetSearchOptions", new { vdirName = "WebLink" }));
            Assert.Equal(2, search["fuzzyLetters"]);

            // The document opens at the saved zoom without the breadcrumb; the quick search takes the saved kinds.
            Visitor visitor = SignedInWebLinkVisitor();
            SiteResponse document = visitor.Visit("DocView.aspx?id=10&repo=Sample&dbid=0");
            Assert.Contains("<div id=\"TheBreadcrumbNavigation\" class=\"BreadcrumbNavigation\" style=\"display:none;\">", document.Body);
            // The saved zoom of 150 shows as scale=150 in the URL of the first page's image.
            Assert.Contains("PageImageData.aspx?dId=10&pageNum=1&scale=150&", document.Body);
            SiteResponse preferences = visitor.Visit("MyWebLink.aspx?repo=Sample&dbid=0");
            Assert.Contains("<input id=\"QuickSearchSelect_ctl00\" type=\"checkbox\" name=\"QuickSearchSelect$ctl00\" checked=\"checked\"", preferences.Body);
            // The middle quick search kind has no checked attribute, so "onclick" follows the name
            // directly; the other two are checked.
            Assert.Contains("<input id=\"QuickSearchSelect_ctl01\" type=\"checkbox\" name=\"QuickSearchSelect$ctl01\" onclick", preferences.Body);
            Assert.Contains("<input id=\"QuickSearchSelect_ctl02\" type=\"checkbox\" name=\"QuickSearchSelect$ctl02\" checked=\"checked\"", preferences.Body);
        }

        [Fact]
        public void ASearchFormDeletedInTheDesignerGoesFromTheWelcomePageWithItsBookmark()
        {
            Visitor designer = SignedInDesigner();
            // A new form, given the ID "", gets "Orders" from its name.
            Assert.Equal("Orders", Map(Call(designer, "SearchFormService.ashx/SaveSearchForm", new
            {
                vdirName = "WebLink",
                repoName = "Sample",
                searchForm = new { id = "", name = "Orders", description = "", formElements = new object[0], constraints = new object[0], constraintJoinType = "And", summary = "", sortOptions = new object[0] },
                preview = false
            }))["searchFormId"]);
            // A bookmark of type SEARCH_FORM links to the form by its ID.
            Call(designer, "ConfigurationService.ashx/SaveWelcomeOptions", new
            {
                vdirName = "WebLink",
                repoName = "Sample",
                options = new { title = "", text = "", showSearchBox = true, bookmarks = new[] { new { bookmarkType = "SEARCH_FORM", link = "Orders", text = "Orders", display = "Find orders" } } },
                preview = false
            });
            Assert.Contains("Find orders", SignedInWebLinkVisitor().Visit("Welcome.aspx?repo=Sample&dbid=0").Body);

            // Deleting the form also removes every welcome bookmark that links to it, as the
            // checks below show.
            Assert.Equal(true, Call(designer, "ConfigurationService.ashx/DeleteSearchForm", new { vdirName = "WebLink", repoName = "Sample", searchFormId = "Orders" }));

            var options = Map(Call(designer, "ConfigurationService.ashx/GetWelcomeOptions", new { vdirName = "WebLink", repoName = "Sample" }));
            Assert.Empty((ArrayList)options["bookmarks"]);
            // The welcome options also list the repository's search forms, which no longer include
            // the deleted one.
            Assert.DoesNotContain("Orders", ((ArrayList)options["searchForms"]).Cast<Dictionary<string, object>>().Select(f => (string)f["id"]));
            Assert.DoesNotContain("Find orders", SignedInWebLinkVisitor().Visit("Welcome.aspx?repo=Sample&dbid=0").Body);
        }

        [Fact]
        public void AnApplicationOfTheWebServerIsRegisteredAsAVirtualDirectoryAndRemoved()
        {
            // The web server's site list is written as an applicationHost.config in the hosted
            // root, with one site, id 1, and three applications.
            string sites = Path.Combine(HostedSites.Root, "applicationHost.config");
            File.WriteAllText(sites, "<configuration><system.applicationHost><sites><site name=\"Default Web Site\" id=\"1\"><application path=\"/\" /><application path=\"/WebLink\" /><application path=\"/Archive\" /></site></sites></system.applicationHost></configuration>");
            // The environment variable points the designer at this file. It is set for the whole
            // process and is not reset after the test.
            Environment.SetEnvironmentVariable("IIS_SITES_CONFIG", sites);
            var designer = new Visitor(HostedSites.Designer);
            // The root application "/" is not offered; the others are offered by name without
            // their slash, in file order.
            Assert.Equal(new object[] { "WebLink", "Archive" }, (IEnumerable)Call(designer, "ConfigurationService.ashx/GetMachineVirtualDirectories", new { }));

            // An empty answer means success; a refused registration answers a non-empty message.
            Assert.Equal("", Call(designer, "ConfigurationService.ashx/RegisterVirtualDirectory", new { vdirName = "Archive" }));
            Assert.Equal(new object[] { "WebLink", "Archive" }, (IEnumerable)Call(designer, "ConfigurationService.ashx/GetVirtualDirectoryNames", new { }));
            // The registration lands in WebLinkConfig.xml with the SiteID of the site that holds
            // the application.
            Assert.Contains("<VirtualDirectory Name=\"Archive\" SiteID=\"1\"", File.ReadAllText(Path.Combine(HostedSites.InstallPath, "WebLinkConfig.xml")));
            // "archive" differs from the registered "Archive" only in case and is refused, so
            // names are compared without regard to case.
            Assert.NotEqual("", Call(designer, "ConfigurationService.ashx/RegisterVirtualDirectory", new { vdirName = "archive" }));

            // removeIisDir true asks for the web server's application to go as well, and the
            // designer's list goes back to WebLink alone.
            Assert.Equal(true, Call(designer, "ConfigurationService.ashx/RemoveVirtualDirectory", new { vdirName = "Archive", removeIisDir = true }));
            Assert.Equal(new object[] { "WebLink" }, (IEnumerable)Call(designer, "ConfigurationService.ashx/GetVirtualDirectoryNames", new { }));
        }

        /// <summary>The sample's one login entry, as the designer's connection page sends it.</summary>
        private static object SampleEntry(bool autoLogin)
        {
            // With auto login the entry carries the reader's credentials, passwordChanged true so
            // the password is taken, and loginOption 2. Without it, loginOption is 0 and the
            // credentials are blank.
            return new { dbid = 0, database = "Sample", server = "localhost", user = autoLogin ? "reader" : "", password = autoLogin ? "reader" : "", passwordChanged = autoLogin, loginOption = autoLogin ? 2 : 0, defaultDomain = "", displayName = "Sample" };
        }

        private static Dictionary<string, object> SaveConnections(Visitor designer, bool autoLogin)
        {
            // editIndexes marks entry 0 as edited in this save.
            return Map(Call(designer, "ConfigurationService.ashx/SaveConnectionOptions", new
            {
                vdirName = "WebLink",
                options = new { repositories = new[] { SampleEntry(autoLogin) }, defaultDbid = 0, logLevel = 0 },
                editIndexes = new[] { 0 }
            }));
        }

        [Fact]
        public void ConnectionEntriesAreFoundOnTheServerAndSaved()
        {
            var designer = new Visitor(HostedSites.Designer);
            Assert.Equal(new object[] { "Sample" }, (IEnumerable)Map(Call(designer, "ConfigurationService.ashx/GetRepoNamesFromServerName", new { serverName = "localhost" }))["repoNames"]);
            // Auto login is turned off again in finally, because
            // WithoutAutoLoginTheUserOptionsAreTheDefaults expects no public user.
            try
            {
                var result = SaveConnections(designer, true);
                Assert.Equal(true, result["success"]);
                // A successful save answers success true together with an empty list of warnings.
                Assert.Empty((IEnumerable)result["warningMsg"]);

                var options = Map(Call(designer, "ConfigurationService.ashx/GetConnectionOptions", new { vdirName = "WebLink" }));
                var entry = Map(((ArrayList)options["repositories"])[0]);
                Assert.Equal(2, entry["loginOption"]);
                Assert.Equal("reader", entry["user"]);
                var autoLogin = Map(Call(designer, "ConfigurationService.ashx/GetAutoLoginRepoDBIDNames", new { vdirName = "WebLink" }));
                // Only dbid 0 has auto login.
                Assert.Equal(new object[] { 0 }, (IEnumerable)autoLogin["dbids"]);
                Assert.Equal(new object[] { "Sample" }, (IEnumerable)Map(Call(designer, "ConfigurationService.ashx/GetRepoNames", new { vdirName = "WebLink" }))["repoNames"]);
            }
            finally
            {
                SaveConnections(designer, false);
            }
        }

        [Fact]
        public void AConnectionSaveThatFailsForAMissingPasswordLeavesTheRepositoriesForTheNextSave()
        {
            var designer = new Visitor(HostedSites.Designer);
            // Auto login is asked for without the password, which the stored entry (auto login off) does not hold.
            var entry = new { dbid = 0, database = "Sample", server = "localhost", user = "reader", password = "", passwordChanged = false, loginOption = 2, defaultDomain = "", displayName = "Sample" };
            var result = Map(Call(designer, "ConfigurationService.ashx/SaveConnectionOptions", new
            {
                vdirName = "WebLink",
                options = new { repositories = new[] { entry }, defaultDbid = 0, logLevel = 0 },
                editIndexes = new[] { 0 }
            }));
            // The save reports failure in success false while the call still answers 200.
            Assert.Equal(false, result["success"]);

            var viewer = Map(Call(designer, "ConfigurationService.ashx/GetDocViewerOptions", new { vdirName = "WebLink" }));
            // A later save of unrelated options writes the configuration again; the check that
            // follows shows that the failed save left the Sample entry in place for it.
            Assert.Equal(true, Call(designer, "ConfigurationService.ashx/SaveDocViewerOptions", new { vdirName = "WebLink", options = viewer }));
            var options = Map(Call(designer, "ConfigurationService.ashx/GetConnectionOptions", new { vdirName = "WebLink" }));
            Assert.Equal("Sample", Map(Assert.Single((ArrayList)options["repositories"]))["database"]);
        }

        [Fact]
        public void ThePublicUsersDefaultPreferencesAreSavedOnTheTrusteeAndTheSiteFollowsThem()
        {
            Visitor designer = SignedInDesigner();
            try
            {
                // Auto login must be on for the repository to have a public user whose preferences
                // can be set.
                SaveConnections(designer, true);
                var options = Map(Call(designer, "UserSettingsService.ashx/GetUserOptions", new { vdirName = "WebLink", repoName = "Sample", dbid = 0 }));
                // The public user is the auto login account, reader, and its sid is what the
                // column copy below targets.
                var publicUser = Map(options["publicUser"]);
                Assert.Equal("reader", publicUser["name"]);
                Assert.Equal(true, options["openPdfAsDoc"]);
                options["openPdfAsDoc"] = false;
                options["openEdocAsDoc"] = true;
                options["imageSearchHitColor"] = "rgb(255, 0, 0)";
                Assert.Equal(true, Call(designer, "UserSettingsService.ashx/SaveUserOptions", new { vdirName = "WebLink", repoName = "Sample", options }));
                // The columns are copied to the public user's sid from another trustee, given by
                // its sid.
                Assert.Equal(true, Call(designer, "UserSettingsService.ashx/CopyColumnsFromTrustee", new { vdirName = "WebLink", repoName = "Sample", sidToCopy = "S-1-5-21-3000000001-3000000002-3000000003-1000", publicUserSid = publicUser["sid"] }));

                options = Map(Call(designer, "UserSettingsService.ashx/GetUserOptions", new { vdirName = "WebLink", repoName = "Sample", dbid = 0 }));
                Assert.Equal(false, options["openPdfAsDoc"]);
                Assert.Equal("rgb(255, 0, 0)", options["imageSearchHitColor"]);
            }
            finally
            {
                // Auto login is turned off before the site is visited; the preferences stay stored
                // on the trustee.
                SaveConnections(designer, false);
            }
            // The public user opens the site's preferences page and finds the defaults set for him.
            SiteResponse preferences = SignedInWebLinkVisitor("reader").Visit("MyWebLink.aspx?repo=Sample&dbid=0");
            Assert.Matches("<input id=\"EdocLfDocOpen\" type=\"checkbox\" name=\"EdocLfDocOpen\" checked=\"checked\"", preferences.Body);
            Assert.Matches("<input id=\"PdfLfDocOpen\" type=\"checkbox\" name=\"PdfLfDocOpen\" />", preferences.Body);
        }

        [Fact]
        public void WithoutAutoLoginTheUserOptionsAreTheDefaults()
        {
            // Without auto login there is no public user, and the options are the built-in
            // defaults.
            var options = Map(Call(SignedInDesigner(), "UserSettingsService.ashx/GetUserOptions", new { vdirName = "WebLink", repoName = "Sample", dbid = 0 }));
            Assert.Null(options["publicUser"]);
            Assert.Equal(true, options["openPdfAsDoc"]);
            Assert.Equal("rgb(0, 197, 75)", options["imageSearchHitColor"]);
        }
    }

    /// <summary>An SMTP server on this machine that takes one message and keeps its envelope and text.</summary>
    internal sealed class SmtpListener : IDisposable
    {
        /// <summary>
        /// Port 0 lets the system choose a free loopback port, which Port reads once the listener
        /// has started.
        /// </summary>
        private readonly TcpListener m_listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly Thread m_thread;
        /// <summary>
        /// Every line the client sends is appended here, message lines included. Readers must lock
        /// on it.
        /// </summary>
        public readonly StringBuilder Conversation = new StringBuilder();

        public SmtpListener()
        {
            m_listener.Start();
            // A background thread does not keep the test process alive if no client ever connects.
            m_thread = new Thread(Serve) { IsBackground = true };
            m_thread.Start();
        }

        public int Port
        {
            // The endpoint's port is only known after Start, which the constructor calls.
            get { return ((IPEndPoint)m_listener.LocalEndpoint).Port; }
        }

        private void Serve()
        {
            // Dispose stops the listener; if the thread is still waiting for a client, the accept
            // ends with an exception, which ends the thread quietly here.
            try
            {
                // Exactly one client is served; after that connection closes, the thread ends and
                // further connections are not answered.
                using (TcpClient client = m_listener.AcceptTcpClient())
                using (var reader = new StreamReader(client.GetStream()))
                using (var writer = new StreamWriter(client.GetStream()) { AutoFlush = true, NewLine = "\r\n" })
                {
                    // The 220 greeting is sent first, as an SMTP client waits for it before its
                    // first command.
                    writer.WriteLine("220 localhost");
                    string line;
                    // data is true between DATA and the line ".", during which lines are message
                    // text and get no reply.
                    bool data = false;
                    while ((line = reader.ReadLine()) != null)
                    {
                        lock (Conversation) { Conversation.AppendLine(line); }
                        if (data)
                        {
                            // A line holding only "." ends the message and is answered 250, after
                            // which commands are read again.
                            if (line == ".") { data = false; writer.WriteLine("250 queued"); }
                        }
                        else if (line.StartsWith("DATA")) { data = true; writer.WriteLine("354 go on"); }
                        else if (line.StartsWith("QUIT")) { writer.WriteLine("221 bye"); break; }
                        else { writer.WriteLine("250 ok"); }
                    }
                }
            }
            catch (Exception) { }
        }

        public void Dispose()
        {
            // Stopping the listener frees the port and makes a pending accept fail.
            m_listener.Stop();
        }
    }
}
