using System.Web;
using System.Web.SessionState;

namespace WebLinkControls
{
	/// <summary>
	/// This DocumentDataHandler extends DataHandler to convert specific images
	/// extracted from a document (usually TIFFs) into JPEG or GIF format whenever they are 
	/// read by a query.  The DocumentDataHandler uses the Document object to extract an image, 
	/// then sends it back to the client, after
	/// bundling it up in a an HTTP response.
	/// </summary>
	public abstract class DocumentDataHandler :IHttpHandler, IReadOnlySessionState
	{
        /// <summary>
        /// Each instance has its own string table. Because IsReusable is true, the table is loaded
        /// once and then reused across requests.
        /// </summary>
        private Internationalizer m_strings = new Internationalizer();
        /// <summary>
        /// Initializes a new instance of the <see cref="DocumentDataHandler"/> class.
        /// </summary>
		protected DocumentDataHandler()
        {
        }

        #region IHttpHandler Members

        /// <summary>
        /// Gets a value indicating whether this instance is reusable.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is reusable; otherwise, <c>false</c>.
        /// </value>
        public bool IsReusable
        {
            get
            {
                // ASP.NET may reuse one instance for many requests, so subclasses must not keep
                // state in instance fields for a single request.
                return true;
            }
        }

        public void ProcessRequest(System.Web.HttpContext context)
        {
            this.ProcessRequest(context.Request, context.Response, context.Session, context.Server);
        }
        #endregion

        /// <summary>
        /// Processes the request.
        /// </summary>
        /// <param name="Request">The request.</param>
        /// <param name="Response">The response.</param>
        /// <param name="Session">The session.</param>
        protected abstract void ProcessRequest(System.Web.HttpRequest Request, System.Web.HttpResponse Response, System.Web.SessionState.HttpSessionState Session, System.Web.HttpServerUtility Server);

        /// <summary>
        /// utility function to look up a localized string
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        protected string Localize(string s)
        {
            // Strings are loaded lazily on first use, so a handler that never calls Localize does
            // not load them.
            if( !m_strings.LoadedStrings() )
            {
                m_strings.LoadStrings();
            }
            return m_strings.GetString( s );
        }

	}
}
