/*
 * Holds either one field or a numbered group of fields. The single-field constructor fills field;
 * the group constructor sets groupId and puts its first member in fieldGroupFields, leaving field
 * unassigned.
 */
using System.Web;
using Obnevio.RepositoryAccess;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Resources;
using System.Collections.Generic;

namespace WebLinkControls
{
    internal class FieldOrGroup
    {
        public FieldInfo field;
        public int groupId;
        public List<FieldInfo> fieldGroupFields = new List<FieldInfo>();

        public FieldOrGroup(FieldInfo singleField)
        {
            this.field = singleField;
        }

        public FieldOrGroup(int groupId, FieldInfo firstField)
        {
            this.groupId = groupId;
            this.fieldGroupFields.Add(firstField);
        }
    }
}
