/*
 * Serves one document page as a PNG image over HTTP. ExtractImage reads the query string, opens
 * the session's repository connection, checks volume view rights, works out a scale capped by a
 * pixel budget, asks the bitmap cache for a rendered file and returns its bytes.
 * ProcessRequestAsync awaits that call. Any exception is logged with its whole inner-exception
 * chain and replaced by an empty body, so the client still gets a response typed as PNG.
 */
using System;
using System.Web;
using System.Threading.Tasks;

using WebLinkCommon;
using Obnevio.RepositoryAccess;

using System.IO;
using System.Text;

using WLConfigUtility;

using WebLinkControls.Tiling;
using Obnevio.DocumentServices;

namespace WebLinkControls
{
	/// <summary>
	/// Read-only session state lets ASP.NET run several of these requests for one session at once
	/// while still exposing the session and its connection.
	/// </summary>
	internal class PageImageRequestHandler : HttpTaskAsyncHandler, System.Web.SessionState.IReadOnlySessionState , System.Web.SessionState.IRequiresSessionState
	{	
		protected Internationalizer m_strings = new Internationalizer();
		protected int TILEDIM = 256;


		/// <summary>
		/// Pixel budget for the scaled page when the format flag is 0; 640000 equals, for example,
		/// 800 by 800 pixels. Mobile requests swap in the larger limit below.
		/// </summary>
		private static readonly int TILING_THRESHOLD = 640000;
		private static readonly int MAXIMUM_MOBILE_RESOLUTION = 1999999;

		protected int m_MaxResolutionAllowed = TILING_THRESHOLD;

		protected int CROPPADDING;


		private void WriteData(HttpContext context, byte[] data)
		{
			HttpResponse response = context.Response;
			// A disconnected client gets nothing written, not even headers.
			if (!response.IsClientConnected)
				return;

			response.ContentType = "image/png";
			// Expires is counted in minutes, so browsers may cache each image for 14400 minutes,
			// which is ten days.
			response.Expires = 14400;

			// wait until all response headers are set
			// before writing data
			response.Buffer = true;

			// An empty array, as produced on failure, leaves the body empty while the PNG content
			// type is still set.
			if (data.Length > 0)
				response.BinaryWrite(data);

		}

		public override async System.Threading.Tasks.Task ProcessRequestAsync(HttpContext context)
		{
			byte[] outData;
			try
			{
				// get the image data
				outData = await ExtractImage(context);
			}
			catch (Exception e)
			{
				m_strings.LoadStrings();
				StringBuilder sb = new StringBuilder();
				sb.AppendLine(
					string.Format(
						m_strings.GetString("TILE_DATA_SESSION_ERROR_FORMATTER"),
						DateTime.Now, 
						context.Session.SessionID, 
						context.Request.RawUrl));
				// Walks from the outer exception through each InnerException, so every level's
				// message and stack trace lands in one log entry.
				for (Exception currException = e; currException != null; currException = currException.InnerException)
				{
					sb.AppendLine(string.Format(m_strings.GetString("TILE_DATA_SESSION_ERROR_FORMATTER_TWO"), currException.Message));
					sb.AppendLine(string.Format(m_strings.GetString("TILE_DATA_SESSION_ERROR_FORMATTER_THREE"), currException.StackTrace));
				}

				Logger.WriteLogEntry(sb.ToString(), WLLogLevel.ERROR);
				outData = new byte[0];
			}
			
			WriteData(context, outData);

		}

		private async Task<byte[]> ExtractImage(HttpContext context)
		{
			// The scale value is required: a missing or non-numeric value throws here and ends as
			// an empty response. The other numeric fields use Convert or TryParse and fall back to
			// 0.
			HttpRequest request = context.Request;

			// get required image information data
			int scale = Int32.Parse(request["scale"]);
			string rotationOverride = request["ro"];
			int docId = Convert.ToInt32(request["dId"]);
			int pageNum = Convert.ToInt32(request["pageNum"]);
			int ann = Convert.ToInt32(request["ann"]);
			int formatInt = 0;
			Int32.TryParse(request["f"], out formatInt);
			// Any non-empty forceGen value counts as true.
			bool fForceGen = !string.IsNullOrEmpty(request["forceGen"]);
			int mobile = 0;
			Int32.TryParse(request["m"], out mobile);
			string searchHits = request["search"];

			if (mobile != 0)
			{
				this.m_MaxResolutionAllowed = MAXIMUM_MOBILE_RESOLUTION;
			}

			// Only format 0 is held to the pixel budget; other formats use the computed scale as
			// it is.
			bool fResolutionIsInRatio = formatInt == 0;

			WLConnection conn = WLConnectionManager.GetConnectionHelper(context.Session, context.Request, true);

			if (conn != null)
			{
				EntryInfo entryInfo = conn.OpenEntries.GetEntry(docId, OpenOption.UseCached, ShortcutOption.FollowShortcut);
				CheckPermissions(entryInfo as DocumentInfo, conn);

				DocumentPageCache docPageCache = conn.PageCache.GetPages(conn, docId, OpenOption.UseCached);

				WLPageInfo page = docPageCache.GetPage(pageNum);

				int docPageWidth = page.ImageWidth;
				int docPageHeight = page.ImageHeight;
				int depth = page.LFPageInfo.ImageDepth;

				int xRes = page.LFPageInfo.ImageXResolution;
				int yRes = page.LFPageInfo.ImageYResolution;
				int rotation = (int)page.LFPageInfo.ImageRotation;

				// allow url to override the rotation.
				if (!string.IsNullOrEmpty(rotationOverride))
				{
					int overriddenRotation = 0;
					// A non-numeric override is ignored and the page's stored rotation stays. A
					// negative one is shifted by 360, so -90 becomes 270. Anything left outside 0,
					// 90, 180 and 270 throws.
					if (Int32.TryParse(rotationOverride, out overriddenRotation))
					{
						// handle negative rotations
						if (overriddenRotation < 0) overriddenRotation += 360;
						switch (overriddenRotation)
						{
							case 0:
							case 90:
							case 180:
							case 270:
								rotation = overriddenRotation % 360;
								break;
							default:
								throw new Exception("Rotation not supported");
						}
					}
				}

				float dpiRatio = TileRequestHandler.GetDpiRatioXY(xRes, yRes, rotation);
				// The DPI ratio is folded to at least 1, so 0.5 becomes 2. The requested scale is
				// therefore only ever enlarged to match the finer axis.
				float actualScale = (dpiRatio >= 1) ? dpiRatio : (float)1.0 / dpiRatio;
				int finalScale = (int)Math.Ceiling(scale * actualScale);
				double overallScaleFactor = finalScale * 1.0;
				double thisImageResolution = page.ImageHeight * page.ImageWidth;
				// Scale is in ten-thousandths, so this is the pixel count after scaling. Example:
				// a 2000 by 3000 page at scale 5000 with equal DPI gives 6,000,000 x 0.25 =
				// 1,500,000, which is over 640000.
				double resolutionCheck = thisImageResolution * (overallScaleFactor / 10000.0) * (overallScaleFactor / 10000.0);

				//Ensure that resolution does not exceed maximum allowed resolution
				if ((fResolutionIsInRatio) && (resolutionCheck > this.m_MaxResolutionAllowed))
				{
					// Solves for the scale that makes the pixel count equal the budget. In the
					// example, sqrt(640000 / 6000000) = 0.3266, which floors to scale 3265. The
					// division runs in double because the divisor is a double.
					overallScaleFactor = Math.Sqrt(this.m_MaxResolutionAllowed / (thisImageResolution));
					scale = (int)Math.Floor(overallScaleFactor * 10000.0);
				}
				else
					scale = finalScale;
				
				// The cache returns a file path for the PNG at this rotation and scale. It
				// receives the raw search value, an annotation flag that is true when ann is
				// positive, and forceGen.
				var gifPath = await conn.BitmapCache.GetBitmapCacheEntryPathUseAnyScale(conn, conn.DisplayName, page.LFPageInfo.PageId.ToString(), rotation, scale, docId, page.LFPageInfo.PageNumber, searchHits, ann > 0, DocumentPageFormat.Png, fForceGen);

				string bitmapEntrypath = gifPath;
				return File.ReadAllBytes(bitmapEntrypath);
			}

			// When the session has no connection, the result is an empty image rather than an
			// error.
			return new byte[0];
		}

		private void CheckPermissions(DocumentInfo doc, WLConnection conn)
		{
			// make sure the user has at least view rights to the volume
			VolumeRights volRights = Volume.GetEffectiveRights(((EntryInfo)doc).VolumeName, conn.Session);
			// Only the view-volume flag is tested. Without it, the exception propagates to
			// ProcessRequestAsync, which logs it and sends an empty body.
			bool rights = volRights.HasFlag(VolumeRights.VolumeRightViewVolume);
			if (!rights)
			{
				throw new Exception("Volume access denied. [9013]");
			}
		}
	}
}
