/*
 * Builds Search and RecentItems layouts of one column each and writes them into one attribute
 * string. It reads them back and checks each layout's column identity.
 */
using System.Collections.Generic;
using System.Linq;
using Obnevio.WebAccess.Common.Util;
using Xunit;

namespace WebLinkControls.Tests
{
    // The column layouts of a user's views are saved together in one user attribute and read back from it.
    public class ColumnDisplayTests
    {
        [Fact]
        public void EveryViewsLayoutComesBackFromTheUserAttribute()
        {
            // The system column is identified by its code, with a null field name; the field
            // column below is the reverse.
            var search = new List<XmlSingleColumnInfo> { new XmlSingleColumnInfo(ColumnDisplayStateTypeEnum.System, null, "N", 200) };
            var recent = new List<XmlSingleColumnInfo> { new XmlSingleColumnInfo(ColumnDisplayStateTypeEnum.Field, "Customer", null, 120) };
            var saved = new XmlAllColumnDisplays { Search = new XmlSearchLayout(search), RecentItems = new XmlRecentItemsLayout(recent) };

            XmlAllColumnDisplays read = XmlAllColumnDisplays.FromUserAttributeString(saved.ToUserAttributeString());

            Assert.Equal("N", read.Search.Columns.Single().SystemColumnCode);
            Assert.Equal(new[] { "Customer" }, read.RecentItems.Columns.Select(c => c.FieldName));
        }
    }
}
