/*
 * Streams a finished export back to the browser: the token from the query string locates the
 * export job that ExportEntriesThread saved in session storage, and that job supplies the local
 * file path plus the content type and disposition headers. The file is written to the response in
 * chunks of at most ChunkSize bytes, flushing after each later chunk and stopping early if the
 * client disconnects.
 */
using Obnevio.WebAccess.WebStorage;
using System;
using System.Web;
using System.Web.SessionState;
using WLConfigUtility;

namespace WebLinkControls
{
	public class ExportJobHandler : IHttpHandler, IReadOnlySessionState, IRequiresSessionState
	{
		public void ProcessRequest(HttpContext context)
		{
			GetExportJob(context);
		}

		public void GetExportJob(HttpContext context)
		{
			string token = context.Request.QueryString["token"];

			IStateServer webStorage = WebStorageUtil.GetWebStorage(System.Web.HttpContext.Current.Session.SessionID);
			// The key must match the "ExportJob/" + Token form used by
			// ExportEntriesThread.InitializeWebStorage, or the job written by SaveState is not
			// found.
			IStorageCell<ExportEntriesThread> taskInfoCell = webStorage.GetStorage<ExportEntriesThread>("ExportJob/" + token, WebStorageTech.ASPSession, WebStorageType.Session);
			if (taskInfoCell == null)
			{
				Logger.WriteLogEntry("Export job cell not found.", WLLogLevel.Error);
				throw new Exception("Export job cell not found.");
			}

			ExportEntriesThread exportJob = taskInfoCell.Read();
			if (exportJob == null)
			{
				Logger.WriteLogEntry("Export job thread not found.", WLLogLevel.Error);
				throw new Exception("Export job thread not found.");
			}

			string filePath = exportJob.DataStore.GetLocalFile(exportJob);

			using (var fileStream = System.IO.File.Open(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
			{
				var length = fileStream.Length;
				System.Web.HttpContext.Current.Response.AppendHeader("Content-Length", length.ToString());
				System.Web.HttpContext.Current.Response.ContentType = exportJob.ContentType;
				System.Web.HttpContext.Current.Response.AppendHeader("Content-Disposition", exportJob.Disposition);

				// For a 2.5 MB file this sends 1 MB, then 1 MB, then 0.5 MB; a file under 1 MB
				// goes out entirely in this first write.
				var bufferSize = (int)Math.Min(length, ChunkSize);
				var buffer = new byte[bufferSize];

				var bytesRead = fileStream.Read(buffer, 0, bufferSize);
				length -= bytesRead;
				System.Web.HttpContext.Current.Response.BinaryWrite(buffer);

				while (length > 0)
				{
					if (!System.Web.HttpContext.Current.Response.IsClientConnected)
					{
						break;
					}

					bufferSize = (int)Math.Min(length, ChunkSize);
					// A smaller array is allocated only for the final short chunk, because
					// BinaryWrite sends the whole buffer.
					if (bufferSize < ChunkSize)
					{
						buffer = new byte[bufferSize];
					}

					bytesRead = fileStream.Read(buffer, 0, bufferSize);
					length -= bytesRead;

					System.Web.HttpContext.Current.Response.BinaryWrite(buffer);
					System.Web.HttpContext.Current.Response.Flush();
				}
			}

			System.Web.HttpContext.Current.Response.End();
		}

		private static string GetRequestPostString(HttpContext context)
		{
			HttpRequest request = context.Request;
			byte[] buffer = new byte[request.ContentLength];
			request.InputStream.Read(buffer, 0, request.ContentLength);
			string postString = System.Text.Encoding.UTF8.GetString(buffer);
			return postString;
		}

		public bool IsReusable => true;
		private int ChunkSize = 1048576; // 1MB
	}
}
