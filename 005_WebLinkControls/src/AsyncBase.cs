/*
 * Base for HTTP handlers that are not reusable, so each request gets a fresh instance whose
 * ProcessRequest loads localized strings into m_strings for derived classes.
 */
using System;
using System.Web;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
using WLConfigUtility;
using LFTimespanUtil = Web.Util.TimeSpan;

namespace WebLinkControls
{
    public abstract class AsyncBase : IHttpHandler
    {
        protected Internationalizer m_strings = new Internationalizer();

        public bool IsReusable
        {
            get { return false; }
        }

        public virtual void ProcessRequest(HttpContext context)
        {
            m_strings.LoadStrings(context);
        }
    }
}
