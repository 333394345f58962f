using System.Data.SqlClient;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
    /// <summary>
    /// Class which contains context hit listing information, to be returned to highlights json.
    /// </summary>
    public class ContextHitListingDatum
    {
        // starting line
        public int start;

        // number of lines to return
        public int count;

        // number of lines on the page
        public int total;

        // array containing resulting context hit text
        public ContextHitDatum[] result;

        // context hit highlight color
        public string hitColor;
    }

    /// <summary>
    /// Class containing context hit data.
    /// </summary>
    public class ContextHitDatum
    {
        // context text
        public string context;

        // highlight color
        public string highlight;

        // type of context hit (fts or annotation)
        public int type;

        // annotation id
        public int annotid;

        // page number
        public int pagenum;

        // name of the field
        public string fieldName;

        // context hit location data
        public ContextHitLocation hitdata;
    }

    /// <summary>
    /// Class containing context hit location data.
    /// </summary>
    public class ContextHitLocation
    {
        /// <summary>
        /// Offset in the line where the hit was found.
        /// </summary>
        public int offsetlineonpage;

        /// <summary>
        /// Offset of the first letter in the highlight's word.
        /// </summary>
        public int offsetwordonline;

        /// <summary>
        /// Length of the highlight hit.
        /// </summary>
        public int wordlength;
    }
}
