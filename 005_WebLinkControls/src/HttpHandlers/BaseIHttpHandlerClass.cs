using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Reflection;
using System.Web.Script.Serialization;
using WLConfigUtility;
using System.IO;
using System.IdentityModel;
using System.Security.Claims;
using System.Web.SessionState;
using System.Text;
using System.Diagnostics;
using System.Runtime.ExceptionServices;
using Web.Util.Cloud;

namespace WebLinkControls.HttpHandlers
{
    /// <summary>
    /// Base for handlers whose public methods marked with WLWebMethod are called by the last URL
    /// path segment. IReadOnlySessionState gives these requests read access to the session without
    /// holding the exclusive session lock.
    /// </summary>
    public abstract class BaseIHttpHandlerClass : IHttpHandler, IReadOnlySessionState

    {
        /// <summary>
        /// Finds the method, reads the body as a JSON object, matches its keys to parameters by
        /// name, invokes the method, and returns any non-null result under "data". Exceptions
        /// thrown inside the invoked method arrive wrapped in TargetInvocationException, except
        /// BadRequestException, which is rethrown unwrapped.
        /// </summary>
        public virtual void ProcessRequest(HttpContext context)
        {
            Stopwatch timer = new Stopwatch();
            string activityName = "";
            try
            {
                //will contain all json objects to be return to the client
                Dictionary<string, object> retObjDictionary = new Dictionary<string, object>();
                
                JavaScriptSerializer js = new JavaScriptSerializer();
                // 1024 * 1024 * 50 = 52,428,800 characters, far above the serializer's default
                // limit, so large argument payloads still deserialize.
                js.MaxJsonLength = 1024 * 1024 * 50; // 50 MB
                //get the js function to invoke
                MethodInfo deserializeMethodInfo = GetMethod(context);
                activityName = "Method-" + deserializeMethodInfo.Name;
                timer.Start();
                //read contents of the post
                string requestPost = GetRequestPostString(context);
                //break down the json object sent by the client 
                Dictionary<string, object> objDict = js.Deserialize<Dictionary<string, object>>(requestPost);
                //build the list of non-primitive function arguments
                List<object> funcArgList = BuildFuncArgList(deserializeMethodInfo, objDict);
                //invoke the js method with the deserialized function arguments
                object funcReturnObject;
                try
                {
                    funcReturnObject = deserializeMethodInfo.Invoke(this, funcArgList == null ? null : funcArgList.ToArray());
                }
                catch (TargetInvocationException tie)
                {
                    // A BadRequestException from the method is rethrown unwrapped so it maps to 400.
                    if (tie.InnerException is System.IdentityModel.BadRequestException)
                    {
                        ExceptionDispatchInfo.Capture(tie.InnerException).Throw();
                    }
                    throw;
                }
                // A null result, including a void method's, still gets a response: the empty
                // dictionary serializes as "{}".
                if (funcReturnObject != null)
                {
                    retObjDictionary.Add("data", funcReturnObject);
                }
    
                // Mark session (if any) as active. This is done here because
                // at this point, the method call succeeded in finding the 
                // session.
                try
                {
                    //check to see if there is a session so that we only mark a
                    //session as active if there is one. This is imporant because 
                    //any anonymous request will have its own session
                    if (context.Session != null
                        && !string.IsNullOrEmpty(context.Session.SessionID))
                    {
                        Logger.WriteLogEntry("Marking session "
                            + Obnevio.WebAccess.WebStorage.PersistentBase
                                .SafeSessionId(context.Session.SessionID)
                            + " active",
                            WLLogLevel.TRACE);
                        // This runs only after a successful invoke. A failure here is logged and
                        // does not turn the response into an error.
                        WLSession.MarkSessionActivity(context.Session.SessionID);
                    }
                }
                catch (Exception ex)
                {
                    //log any exception thrown while trying to mark the 
                    //session as active for metadata logging purposes
                    Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                }

                //serialize the return object and return view
                WriteToResponseStream(context, retObjDictionary);
                return;
            }
            catch (TargetInvocationException ex)
            {
                // The inner exception is the one the handler method threw, and its message becomes
                // the response body.
                Logger.WriteLogEntry(ex.InnerException, WLLogLevel.ERROR);

                var _l10n = new Internationalizer();
                _l10n.LoadStrings();

                context.Response.StatusCode = 500;
                String errString = ex.InnerException.Message;

                if (ex.InnerException != null && !string.IsNullOrEmpty(ex.InnerException.Message))
                {
                    // Detection compares against the loaded localized strings exactly, so changing
                    // either string set changes which failures count as bad logins. Any message
                    // containing "9010" also counts.
                    if (ex.InnerException.Message.Equals(_l10n.GetString("STR_BAD_LOGIN"))
                        || ex.InnerException.Message.Equals(_l10n.GetString("STR_BAD_LOGIN_DOMAIN"))
                        || ex.InnerException.Message.IndexOf("9010") > -1
                        )
                    {
                        // Clients get "BADLOGIN" as both status description and body instead of
                        // the message, which separates login failures from other 500 responses.
                        context.Response.StatusDescription = "BADLOGIN";
                        errString = "BADLOGIN";
                    }
                }
                
                try
                {
                    // Without this, IIS may replace the plain-text body with its own error page. A
                    // failure while setting it is ignored so the error text is still written.
                    context.Response.TrySkipIisCustomErrors = true;
                }
                catch (Exception) { }
                context.Response.ContentType = "text/plain";
                context.Response.Write(errString);
                return;
            }
            // Matched by name: Mono's System.IdentityModel lacks the type, and under Mono a catch
            // clause naming it keeps this whole method from compiling.
            catch (Exception ex) when (ex.GetType().FullName == "System.IdentityModel.BadRequestException")
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                // BadRequestException maps to 400 with its own message as the body.
                context.Response.StatusCode = 400;
                try
                {
                    context.Response.TrySkipIisCustomErrors = true;
                }
                catch (Exception) { }
                context.Response.ContentType = "text/plain";
                context.Response.Write(ex.Message);
                return;
            }
            catch (Exception ex)
            {
                // Every other failure maps to 500 with the message. This includes a method without
                // WLWebMethod and the localized deserialization error.
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                context.Response.StatusCode = 500;
                try
                {
                    context.Response.TrySkipIisCustomErrors = true;
                }
                catch (Exception) { }
                context.Response.ContentType = "text/plain";
                context.Response.Write(ex.Message);
                return;
            }
            finally {
                timer.Stop();
            }
        }

        /// <summary>
        /// Serialize/compress the service return object and write it to the response stream
        /// </summary>
        /// <param name="context">The current HttpContext</param>
        /// <param name="serviceReturnObject">The object to write to the response stream</param>
        private void WriteToResponseStream(HttpContext context, object serviceReturnObject)
        {
            //serialize the return json object into a string
            JavaScriptSerializer serializer = new JavaScriptSerializer();
            serializer.MaxJsonLength = 1024 * 1024 * 50; // 50 MB
            string serializedJsonObject = serializer.Serialize(serviceReturnObject);
            // This runs before the size check, so the 2000 threshold applies to the protected
            // text. The threshold counts characters, not bytes.
            serializedJsonObject = WebLinkCommon.BreachDefense.ProtectJson(serializedJsonObject);

            // If the response is below 2 KB, don't bother compressing it.
            if (serializedJsonObject.Length > 2000)
            {
                // Compress the response using gzip or deflate or none (if supported by client)
                string encodings = context.Request.Headers["Accept-Encoding"];
                // The encoder wraps the current filter, so compression stacks on any filter
                // already installed.
                Stream responseStream = context.Response.Filter;

                if (encodings != null)
                {
                    // gzip is preferred when both encodings are listed, and a bare "*" also
                    // selects gzip.
                    if ((encodings.Contains("gzip") || encodings == "*"))
                    {
                        context.Response.Filter = new System.IO.Compression.GZipStream(responseStream, System.IO.Compression.CompressionMode.Compress);
                        // The header must name the same encoding as the stream installed just
                        // above it.
                        context.Response.AppendHeader("Content-Encoding", "gzip");
                    }
                    else if (encodings.Contains("deflate"))
                    {
                        context.Response.Filter = new System.IO.Compression.DeflateStream(responseStream, System.IO.Compression.CompressionMode.Compress);
                        context.Response.AppendHeader("Content-Encoding", "deflate");
                    }
                }
            }

            //insert the serialized result string into the response stream
            context.Response.ContentType = "application/json";
            context.Response.Write(serializedJsonObject);
        }
        
        /// <summary>
        /// Reads ContentLength bytes and decodes them as UTF-8.
        /// </summary>
        private static string GetRequestPostString(HttpContext context)
        {
            var Request = context.Request;
            byte[] bytes = new byte[Request.ContentLength];
            Request.InputStream.Read(bytes, 0, Request.ContentLength);
            var jsonString = Encoding.UTF8.GetString(bytes);
            return jsonString;
        }

        /// <summary>
        /// Gets the JavaScript function to invoke
        /// </summary>
        /// <param name="context"></param>
        /// <returns></returns>
        private MethodInfo GetMethod(HttpContext context)
        {
            string methodName = GetMethodNameFromURL(context.Request.RawUrl);
            // Reflection's GetMethod(name) finds only public methods, matches the name
            // case-sensitively, and throws AmbiguousMatchException if the name is overloaded.
            MethodInfo methodInfo = this.GetType().GetMethod(methodName);

            // verify the method is tagged with the WLWebMethod attribute
            if (methodInfo.GetCustomAttribute(typeof(WLWebMethod)) == null)
            {
                // Only marked methods can be called, so other public members such as
                // GetCurrentRepoInfo cannot be reached from a URL.
                throw new System.ArgumentException();
            }

            return methodInfo;
        }

        /// <summary>
        /// Sometimes the URL given to use looks something like the following: 
        /// /WebLinkControls_v820/ExporterHandler.ashx/ExportDocument, so we first
        // want to get the last slash to see if the name comes after. If not, we 
        // use the entire URL unmodified like htmlui/webServices/Audit.asmx 
        // and extract the function name (that is the one after the .asmx).
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        private static string GetMethodNameFromURL(string url)
        {
            // Example: "/app/ExporterHandler.ashx/ExportDocument?x=1" gives "ExportDocument?x=1",
            // then "ExportDocument". A trailing "/" is skipped because empty segments are dropped.
            // An empty URL yields an empty name.
            string methodName = string.Empty;

            // Take the last segment of the path.
            var queryParams = url.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            if (queryParams.Length >= 1)
            {
                methodName = queryParams[queryParams.Length - 1];
            }

            // Ignore the supplied querystring! This is not the full url
            var qsParts = methodName.Split(new char[] { '?' }, StringSplitOptions.RemoveEmptyEntries);
            if (qsParts.Length >= 1)
            {
                methodName = qsParts[0];
            }

            return methodName;
        }

        /// <summary>
        /// Build the list of non-primitive ("complex") objects to be passed as arguments to the JS method.
        /// Deserialize these objects from the data dictionary
        /// </summary>
        /// <param name="methodInfo">The MethodInfo object to be invoked</param>
        /// <param name="objDict">The data collection entails function arguments in the form of json objects</param>
        /// <returns>The list of non-primitive ("complex") objects to be passed as arguments to the JS method</returns>
        private List<Object> BuildFuncArgList(MethodInfo methodInfo, Dictionary<string, Object> objDict)
        {
            try
            {
                // A body of JSON null gives no dictionary. Invoke then receives no arguments,
                // which fits only a parameterless method.
                if (objDict == null)
                {
                    return null;
                }

                JavaScriptSerializer js = null;
                MethodInfo deserializeMethodInfo = methodInfo;
                List<Object> funcArgList = new List<Object>();

                ParameterInfo[] paramInfoArray = deserializeMethodInfo.GetParameters();
                funcArgList.Capacity = paramInfoArray.Length;

                for (int i = 0; i < paramInfoArray.Length; i++)
                {
                    object value = null;
                    // Values are matched by parameter name. A missing key and a JSON null both
                    // pass null, and Invoke turns null into the default value for a value-type
                    // parameter.
                    objDict.TryGetValue(paramInfoArray[i].Name, out value);

                    if (value == null)
                    {
                        funcArgList.Add(null);
                        continue;
                    }

                    // Only exact type matches skip the round trip. A number passed for a long or
                    // double parameter, for example, goes through re-serialization below.
                    if ((value is System.Boolean) && paramInfoArray[i].ParameterType == typeof(System.Boolean))
                    {
                        funcArgList.Add(value);
                        continue;
                    }

                    if ((value is System.Int32) && paramInfoArray[i].ParameterType == typeof(System.Int32))
                    {
                        funcArgList.Add(value);
                        continue;
                    }

                    if ((value is System.String) && paramInfoArray[i].ParameterType == typeof(System.String))
                    {
                        funcArgList.Add(value);
                        continue;
                    }

                    if (js == null)
                    {
                        js = new JavaScriptSerializer();
                    }

                    // The loosely typed value is re-serialized and then deserialized as the
                    // parameter's declared type. Deserialize<T> is chosen by reflection because
                    // that type is known only at run time.
                    string json = js.Serialize(value);
                    object funcArg = typeof(JavaScriptSerializer).
                        GetMethod("Deserialize", new Type[] { typeof(string) }).
                        MakeGenericMethod(paramInfoArray[i].ParameterType).
                        Invoke(js, new object[] { json });
                    funcArgList.Add(funcArg);
                }
                return funcArgList;
            }
            catch (Exception ex)
            {
                // Any failure, including a type mismatch, is logged, and the client receives only
                // the localized text.
                Logger.WriteLogEntry(ex, WLLogLevel.REL);
                Internationalizer _l10n = new Internationalizer();
                _l10n.LoadStrings();
                throw new Exception(_l10n.GetString("DESERIALIZATION_ERROR"));
            }
        }

        /// <summary>
        /// Get the current LoginEntry that's being used (same logic as WebLinkBase).
        /// Used here to allow context.Session.SessionID to be persisted.
        ///
        /// This is a refactoring of code from WebLinkBase.
        /// </summary>
        /// <returns></returns>
        public WLConfigUtility.LoginEntry GetCurrentRepoInfo()
        {
            // Returns null when nothing matches or on any logged error, including a non-numeric
            // dbid.
            LoginEntry currentLoginEntry = null;
            try
            {
                String repoName = null;
                String dbid = null;
                WLVirtualDirectory virtualDir;
                IConfigurationData configuration;

                // Cloud Mode tries to match the repo shortcode parameter with the login entries for this VD
                if (WLConfigHelper.CloudMode)
                {
                    string repoParam = HttpContext.Current.Request.QueryString["repo"];
                    if (!string.IsNullOrEmpty(repoParam))
                        repoName = repoParam;
                }
                // In desktop mode, get the dbid
                else
                {
                    String dbidParam = HttpContext.Current.Request.QueryString["dbid"];
                    if (!string.IsNullOrEmpty(dbidParam))
                        dbid = dbidParam;
                }

                // Find the configuration by the repo shortcode
                var accountId = WLConnectionManager.GetAccountId(repoName);
                configuration = WLConfigUtility.WLConfigHelper.GetConfiguration(accountId);

                // Refreshing first means settings changed since the last load are seen.
                configuration.Refresh();
                configuration.TryGetWLVirtualDirectory(WLConfigUtility.WLConfigHelper.GetVirtualDirectoryName(), out virtualDir);

                if (virtualDir.LoginEntries == null || virtualDir.LoginEntries.Count == 0)
                {
                    return null;
                }
                // An entry qualifies only if its Database is among the user's claimed
                // repositories. With a repo parameter it must also equal that name; without one,
                // the first qualifying entry in configuration order wins.
                if (WLConfigHelper.CloudMode) //match repo shortcode
                {
                    ClaimsIdentity id = HttpContext.Current.User.Identity as ClaimsIdentity;

                    ClaimsReader reader = new ClaimsReader(id);

                    IEnumerable<String> repositories = reader.GetRepositories();

                    foreach (LoginEntry entry in virtualDir.LoginEntries)
                    {
                        if (string.IsNullOrEmpty(repoName) && repositories.Contains(entry.Database)) //return the first one in cloud mode
                        {
                            return entry;
                        }
                        else if (!string.IsNullOrEmpty(repoName) && repoName.Equals(entry.Database) && repositories.Contains(entry.Database))
                        {
                            return entry;
                        }

                    }
                }
                else //desktop/enterprise mode. match dbid
                {
                    if (string.IsNullOrEmpty(dbid))
                    {
                        // With no dbid in the query string, the virtual directory's DefaultDBID is
                        // used.
                        dbid = virtualDir.DefaultDBID.ToString();
                    }
                    foreach (LoginEntry entry in virtualDir.LoginEntries)
                    {
                        if (entry.DBID == int.Parse(dbid))
                        {
                            return entry;
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }

            return currentLoginEntry;
        }

        protected WLConnection GetConnection(string repoName)
        {
            // ApplicationPath starts with "/", so "/WebLink" becomes "WebLink" and a root
            // application gives "".
            var vdirName = HttpContext.Current.Request.ApplicationPath.Substring(1);
            return GetConnection(
                   vdirName,
                   repoName,
                   "",
                   "");
        }

        protected WLConnection GetConnection(string vdirName, string repoName)
        {
            return GetConnection(
                     vdirName,
                     repoName,
                    "",
                    "");
        }

        /// <summary>
        /// The session's cached connection is reused only if it is connected and its repository
        /// session still responds. Otherwise it is dropped and a new connection is made with the
        /// given credentials or those stored in the login entry.
        /// </summary>
        protected WLConnection GetConnection(string vdirName, string repoName, string username, string password)
        {
            var accountId = WLConnectionManager.GetAccountId(repoName);

            WLConfigUtility.WLConfigHelper.GetConfiguration(accountId).Refresh();

            WLConnection con = null;
            try
            {
                con = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, vdirName, repoName);
            }
            catch (Exception ex)
            {
                // A lookup failure is treated as having no cached connection.
                Logger.WriteLogEntry(ex, WLLogLevel.REL); ;
            }
            var hasCachedConnection = (con != null && con.IsConnected() && IsLoggedIn(con.Session));

            if (!hasCachedConnection)
            {
                if (con != null && con.IsConnected())
                {
                    // The stale connection is ended before reconnecting. Errors are ignored
                    // because it is being replaced.
                    try { con.TerminateConnection(); }
                    catch (Exception) { }
                }
                WLVirtualDirectory virtualDir;
                WLConfigUtility.WLConfigHelper.GetConfiguration(accountId).TryGetWLVirtualDirectory(vdirName, out virtualDir);
                LoginEntry entry = virtualDir.GetLoginEntryByRepoName(repoName);

                if (string.IsNullOrEmpty(username))
                {
                    username = entry.Username;
                }
                
                if (string.IsNullOrEmpty(password))
                {
                    password = IConfigurationData.Decrypt(entry.Password);

                    if (password == null)
                    {
                        // Ensures the password passed to Connect is never null.
                        password = "";
                    }
                }

                var conManager = WLConnectionManager.GetConnectionManager(HttpContext.Current.Session);
                var installDir = InstallDir.Path;
                conManager.Connect(
                    vdirName,
                    entry.Database,
                    entry.Server,
                    username,
                    password,
                    installDir,
                    HttpContext.Current.Request,
                    HttpContext.Current.Response,
                    entry.UseWindowsAuthentication,
                    entry.UseSSL,
                    "");
                // The connection is looked up by entry.Database, the same name passed to Connect.
                con = conManager.GetConnectionByVdirAndRepoName(vdirName, entry.Database, false);
            }
            return con;
        }

        private bool IsLoggedIn(Obnevio.RepositoryAccess.Session sess)
        {
            try
            {
                // Reading an option needs a logged-in session, so any exception here is taken as
                // not logged in.
                Obnevio.RepositoryAccess.RepositoryOptions.GetOption("Autolockout", sess);
                return true;
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.REL); ;
                return false;
            }
        }

        public virtual bool IsReusable
        {
            // One instance may serve many requests, so subclasses must not keep per-request state
            // in fields.
            get { return true; }
        }
    }
}
