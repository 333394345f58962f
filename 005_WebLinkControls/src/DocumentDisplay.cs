using System;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;
using WebLinkCommon;
using Obnevio.RepositoryAccess;
using WLConfigUtility;
using System.Web;
using ObnevioImaging;

namespace WebLinkControls
{
	/// <summary>
	/// Abstract base class for controls that display a ObneVio Document's
	/// Pages.  This includes the DocumentViewer and the Thumbnailer.
	/// </summary>
	public abstract class DocumentDisplay : ScrollingControl, IDocumentDisplay
	{
	    #region protected member variables

		protected WLConnection m_Connection;
		
    	internal DocumentMgr m_DocMgr;
		protected PageInfo m_Page;
		
        #endregion

        #region public interface methods, getters, setters
        internal DocumentDisplay()
			: base()
		{
			// The manager is created here but is only usable after OnInit gives it the ViewState
			// and Session.
			m_DocMgr = new DocumentMgr();
		}
		
		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
			m_DocMgr.Initialize(ViewState, Page.Session);
		}
		
		/// <summary>
		/// Gets the connection.
		/// </summary>
		/// <value>The connection.</value>
		public WLConnection Connection
		{
			get
			{
				// The connection is looked up lazily from the current session. If the lookup
				// throws, the exception is swallowed and null is returned, so callers must check
				// for null.
				if (m_Connection == null)
				{
					try
					{
						m_Connection = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);
					}
					catch (Exception)
					{
					}
					
				}
				return m_Connection;
			}
			set
			{
				m_Connection = value;
			}
			
		}
		
		/// <summary>
		/// Handles the <see cref="E:Load"/> event.
		/// </summary>
		/// <param name="e">The <see cref="T:EventArgs"/> instance containing the event data.</param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			// The connection is checked only on the first load. Postbacks skip the check.
			if (!Page.IsPostBack)
			{
				if (Connection == null)
				{
					throw new Exception("Connection not found: " + GetType().Name);
				}
				if (!Connection.IsConnected())
				{
					throw new Exception("Not connected");
				}
			}
		}

        
		/// <summary>
		/// Sets the document.
		/// </summary>
		/// <param name="SourceDocument">The source document.</param>
		/// <param name="SourcePages">The source pages.</param>
		public virtual void SetDocument(DocumentInfo SourceDocument, DocumentPageCache SourcePages)
		{
			m_DocMgr.DocumentInfo = SourceDocument;
			m_DocMgr.DocumentPages = SourcePages;
		}
		
		/// <summary>
		/// Sets the page.
		/// </summary>
		/// <param name="SourcePage">The source page.</param>
		/// <param name="PageNum">The page num.</param>
		public virtual void SetPage(PageInfo SourcePage, int PageNum)
		{
			m_Page = SourcePage;
			PageNumber = PageNum;
		}
   
		        /// <summary>
        /// Gets the hijri date time.
        /// </summary>
        /// <param name="dt">The dt.</param>
        /// <param name="isDateTime">if set to <c>true</c> [is date time].</param>
        /// <returns></returns>
        public string GetHijriDateTime(DateTime dt, bool isDateTime)
        {
            // Hijri dates always use a fixed day/month/year pattern, no matter what the culture
            // is.
            return Util.DateTimeExtensions.ToStringAsHijri(dt, isDateTime ? "dd/MM/yyyy h:mm:ss tt" : "dd/MM/yyyy");
        }

        /// <summary>
        /// Gets or sets the page number.
        /// </summary>
        /// <value>The page number.</value>
		protected int PageNumber
		{
			get
			{
				// Returns 0 when no page number has been stored yet.
				return Util.ViewState.GetValue<int>(ViewState, "PageNumber", 0);
			}
			set
			{
				ViewState["PageNumber"] = value;
			}
		}
        #endregion
	}

    public abstract class DocumentDisplayWithSearch : DocumentDisplay
    {

        /// <summary>
        /// The source search is held in a plain field and not in ViewState, so it is lost after
        /// each request and must be set again.
        /// </summary>
        private Search m_SourceSearch;

        internal DocumentDisplayWithSearch() : base()
        {
        }


        /** ViewState-persistent properties **/
        protected string SearchKey
        {
            get
            {
                return (string)ViewState["SearchKey"];
            }
            set
            {
                ViewState["SearchKey"] = value;
            }
        }

        [Browsable(false)]
        public Search SourceSearch
        {
            get
            {
                return m_SourceSearch;
            }
            set
            {
                m_SourceSearch = value;
            }
        }
    }

    /// <summary>
    /// used by multiple DocumentDisplay classes to generalize document manipulation
    /// </summary>
    internal sealed class DocumentMgr
    {
        /// <summary>
        /// Holds document state for the lifetime of one control instance only. Clear resets every
        /// field except the ViewState and Session references.
        /// </summary>
        internal string m_WatermarkText = "";

        /** contained objects **/
        StateBag m_ViewState;
        System.Web.SessionState.HttpSessionState m_Session;

        /// <summary>
        /// Gets or sets the document info.
        /// </summary>
        /// <value>The document info.</value>
        internal DocumentInfo m_DocumentInfo;
        /// <summary>
        /// Gets or sets the document pages.
        /// </summary>
        /// <value>The document pages.</value>
        internal DocumentPageCache m_DocumentPages;

        internal int m_WatermarkIndexOffset;

        internal void Initialize(StateBag ViewState, System.Web.SessionState.HttpSessionState Session)
        {
            m_ViewState = ViewState;
            m_Session = Session;
        }

        internal void Clear()
        {
            m_DocumentInfo = null;
            m_DocumentPages = null;
            m_WatermarkText = "";
            m_WatermarkIndexOffset = 0;
        }

        #region properties

        internal Obnevio.RepositoryAccess.DocumentInfo DocumentInfo
        {
            get
            {
                return m_DocumentInfo;
            }
            set
            {
                m_DocumentInfo = value;
            }
        }

        internal DocumentPageCache DocumentPages
        {
            get
            {
                return m_DocumentPages;
            }
            set
            {
                m_DocumentPages = value;
            }
        }

        internal string WatermarkText
        {
            get
            {
                return m_WatermarkText;
            }
            set
            {
                m_WatermarkText = value;
            }
        }
        internal int WatermarkIndexOffset
        {
            get
            {
                return m_WatermarkIndexOffset;
            }
            set
            {
                m_WatermarkIndexOffset = value;
            }
        }
        #endregion
    }
}
