/*
 * Converts a page image's pixel size into a physical size, using inches for the en-US culture and
 * centimeters otherwise. UrlHelper builds document download links and application URLs, forcing
 * https in cloud mode.
 */
using System;
using System.Globalization;
using System.Web;
using Obnevio.RepositoryAccess;
using WebLinkControls;

namespace Util
{
	public abstract class PhysicalUnit
	{
		public abstract string GetUnitString(Internationalizer strings);

		protected abstract int InchConversion { get; }

		public static PhysicalUnit GetCurrentCultureUnit()
		{
			// Only the exact tag "en-US" selects inches; every other culture, including other
			// English ones, gets centimeters.
			if (CultureInfo.CurrentCulture.IetfLanguageTag == "en-US")
			{
				return new Inch();
			}
			return new Centimeter();
		}

		public void GetDimensions(PageInfo pageInfo, out double height, out double width)
		{
			// InchConversion is hundredths of the unit per inch, and rounding keeps two decimals.
			// For 3300 pixels at 300 dpi: inches give 3300*100/300 = 1100, so 11.0; centimeters
			// give 3300*254/300 = 2794, so 27.94. A zero resolution yields infinity, not an
			// exception, because the division is done in double.
			height = Math.Round((double)(pageInfo.ImageHeight * InchConversion) / (double)pageInfo.ImageYResolution) / 100d;
			width = Math.Round((double)(pageInfo.ImageWidth * InchConversion) / (double)pageInfo.ImageXResolution) / 100d;
		}
	}

	public class Inch : PhysicalUnit
	{
		protected override int InchConversion
		{
			get { return 100; }
		}

		public override string GetUnitString(Internationalizer strings)
		{
			// The inch label is a literal, while the centimeter label comes from the localized
			// string table.
			return "in";
		}
	}

	public class Centimeter : PhysicalUnit
	{
		protected override int InchConversion
		{
			get { return 254; }
		}

		public override string GetUnitString(Internationalizer strings)
		{
			return strings.GetString("STR_CENTIMETER");
		}
	}

	public class UrlHelper
	{
		/// <summary>
		/// Without an extension, the link is the app-rooted doc/{id}/Electronic.aspx path with the
		/// parameter as its query. With an extension, it is the relative
		/// ElectronicFile.aspx?docid={id}&amp;{param}.
		/// </summary>
		public static string GetEfileDownloadLink(string dbOrRepoParam, int id, string name, string extension)
		{
			if (string.IsNullOrEmpty(extension)) {
				return string.Format("~/doc/{1}/Electronic.aspx?{0}", dbOrRepoParam, id);
			} else {
				name = System.Text.RegularExpressions.Regex.Replace(name, string.Format("\\.{0}$", extension), "", System.Text.RegularExpressions.RegexOptions.IgnoreCase);

				name = System.Text.RegularExpressions.Regex.Replace(name, @"[#%&{}\\<>*?/$!'"":@+`|=]", "");
				if (string.IsNullOrEmpty(name)) name = "download";
                
				return string.Format("ElectronicFile.aspx?docid={0}&{1}", id, dbOrRepoParam);
			}
		}

		/// <summary>
		/// If we're in WLWU mode, returns the address with current WLWU Protocol, rather
		/// than the protocol tied to the WLWU-WLS Connection.
		/// Otherwise, it returns (application path + relative path)
		/// </summary>
		public static string GetUrlCorrectProtocol(string relativePath)
		{
			var url = HttpContext.Current.Request.ApplicationPath + relativePath;
			if (WLConnectionManager.CloudMode)
			{
				url = "https://" + HttpContext.Current.Request.Url.Host + HttpContext.Current.Request.ApplicationPath + relativePath;
			}
			return url;
		}

	}
}
