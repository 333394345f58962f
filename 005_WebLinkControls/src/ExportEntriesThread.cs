using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Web;
using Obnevio.DocumentServices;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using WebLinkCommon;
using WLConfigUtility;

namespace WebLinkControls
{
	/// <summary>
	/// Serializable because the whole job object is written to session storage on every SaveState;
	/// the storage, strings and context fields are NonSerialized and must be re-created after a
	/// read.
	/// </summary>
	[Serializable]
	public class ExportEntriesThread : IStoredContent
	{
		public WLDataStore DataStore;
		public bool Finished;
		public string ErrorMessage;
		public int Completion;
		public string ContentType;
		public string Disposition;
		internal WLConnection m_conn;
		public Guid Token { get; protected set; }
		public string MimeType { get; protected set; }
		[NonSerialized]
		protected IStateServer m_webStorage;
		[NonSerialized]
		protected IStorageCell<ExportEntriesThread> m_taskInfoCell;

		public string AlternateKey { get; protected set; }
		[NonSerialized]
		private Internationalizer m_strings;
		[NonSerialized]
		private HttpContext m_context;

		private List<string> m_filesToZip;
		private int m_totalFiles;
		private int m_currentFileIndex;
		/// <summary>
		/// Value compared against IOException.HResult; CheckDiskSpace throws with this same value
		/// so both catch blocks treat low space as disk full.
		/// </summary>
		private const int diskFullHresult = 112;
		private string m_exportDrive = @"C:\";
		private const int FILENAME_MAXLENGTH = 75;
		private int nonASCIINameCount;

		/// <summary>
		/// 
		/// </summary>
		/// <param name="context"></param>
		/// <param name="conn"></param>
		/// <param name="tok"></param>
		/// <returns></returns>
		public ExportEntriesThread(HttpContext context, WLConnection conn, Guid tok)
		{
			DataStore = WLDataStore.GetDataStore("pdf", "ExportJob");
			Finished = false;
			Token = tok;
			AlternateKey = string.Empty;
			m_context = context;
			m_conn = conn;

			m_strings = new Internationalizer();
			m_strings.LoadStrings();
			m_filesToZip = new List<string>();
			InitializeWebStorage(context.Session.SessionID);
			// Writes the new job to storage at once, so a status poll can find it before any
			// export work starts.
			SaveState();
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="sessionId"></param>
		public void InitializeWebStorage(string sessionId)
		{
			if (m_webStorage == null)
			{
				m_webStorage = WebStorageUtil.GetWebStorage(sessionId);
			}
			if (m_taskInfoCell == null)
			{
				m_taskInfoCell = m_webStorage.GetStorage<ExportEntriesThread>("ExportJob/" + Token.ToString(), WebStorageTech.ASPSession, WebStorageType.Session);
			}
		}

		/// <summary>
		/// 
		/// </summary>
		public void SaveState()
		{
			// InitializeWebStorage must have run first; after deserialization m_taskInfoCell is
			// null and this would throw.
			m_taskInfoCell.Write(this);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="ids"></param>
		/// <param name="selectedWmIndex"></param>
		/// <param name="exportRoot"></param>
		internal void ZipEntries(string[] ids, int selectedWmIndex, string exportRoot)
		{
			// Exports every selected entry, then either sets up a single document for direct
			// download or zips everything. Errors are logged and swallowed, so callers see failure
			// only through ErrorMessage or Finished staying false.
			try
			{
				WLTaskManager.StartTaskProtection(string.Format("ExportEntries-{0}", this.Token));
				// The drive root of the export folder is the one CheckDiskSpace watches.
				this.m_exportDrive = Path.GetPathRoot(exportRoot); //use this for disk full checking

				int numberOfFiles = 0;
				m_totalFiles = 0;
				List<int> iIds = new List<int>();
				foreach (string strId in ids)
				{
					// Null ids are skipped, but one unparsable id aborts the whole job before
					// anything is exported.
					if (strId == null) { continue; }
					if (!int.TryParse(strId, out int iID))
					{
						ErrorMessage = "IDs not parsed properly";
						return;
					}
					iIds.Add(iID);

					//get recursive folder stats on entry ids
					if (m_conn == null || !m_conn.IsConnected())
					{
						ErrorMessage = "Session disconnected. Please refresh your page.";
						return;
					}
					// This first pass only counts documents for the progress figures;
					// DiscardCached gets fresh statistics, and the export pass below reuses the
					// cache.
					EntryInfo selectedEntry = m_conn.OpenEntries.GetEntry(iID, OpenOption.DiscardCached, ShortcutOption.FollowShortcut);
					if (selectedEntry.EntryType == EntryType.Document)
					{
						m_totalFiles += 1;
					}
					else
					{
						FolderInfo folder = (FolderInfo)selectedEntry;
						FolderStatistics stats = folder.GetStatistics(EntryDepth.AllEntries);
						m_totalFiles += stats.DocumentCount; //count all docs
						// Shortcuts are counted as documents, so progress can stay below 100 when
						// some point to folders.
						m_totalFiles += stats.ShortcutCount; //count all shortcuts (assume all to be docs)
					}
				}

				//export documents and folders
				foreach (int entryId in iIds)
				{
					EntryInfo entry = m_conn.OpenEntries.GetEntry(entryId, OpenOption.UseCached, ShortcutOption.FollowShortcut);

					//folder
					FolderInfo fi = null;
					if (entry.EntryType == EntryType.Folder
						|| entry.EntryType == EntryType.RecordSeries)
					{
						fi = (FolderInfo)entry;
						string name = StringUtil.RemoveIllegalFileNameChar(fi.Name);
						name = StringUtil.GetSanitizedZipName(name, ref nonASCIINameCount);

						if (name.Length > FILENAME_MAXLENGTH)
						{
							name = name.Substring(0, FILENAME_MAXLENGTH);
						}
						string folderPath = exportRoot + name;
						int i = 1;
						// Appends (1), (2)... so two selected folders with the same name go to
						// separate directories.
						while (Directory.Exists(folderPath))
						{
							folderPath = exportRoot + name + "(" + i.ToString() + ")";
							i++;
						}

						Directory.CreateDirectory(folderPath);
						m_filesToZip.Add(folderPath);
						//export
						int folderResult = ExportFolder(fi, m_conn, folderPath, 0, selectedWmIndex);
						numberOfFiles += folderResult;
					}
					//document
					else if (entry.EntryType == EntryType.Document)
					{
						DocumentInfo doc = (DocumentInfo)entry;
						ExportDocument(doc, exportRoot, selectedWmIndex, true);

						//export to pdf for single
						if (ids.Length == 1)
						{
							if (string.IsNullOrEmpty(ContentType))
							{
								ContentType = doc.MimeType;
							}

							string disName = entry.Name;
							if (!String.IsNullOrEmpty(doc.Extension))
							{
								disName = StringUtil.ChangeExtension(StringUtil.RemoveIllegalFileNameChar(entry.Name),
									StringUtil.RemoveIllegalFileNameChar(doc.Extension));
							}

							if (ContentType.StartsWith("image/", StringComparison.OrdinalIgnoreCase))
							{
								Disposition = Util.StringExtensions.GetContentDispositionString(disName, m_context.Request.Browser, true);
							}
							else if (string.Equals(ContentType, "application/pdf", System.StringComparison.OrdinalIgnoreCase))
							{
								disName = StringUtil.ChangeExtension(StringUtil.RemoveIllegalFileNameChar(entry.Name),
									StringUtil.RemoveIllegalFileNameChar(".pdf"));
								Disposition = Util.StringExtensions.GetContentDispositionString(disName, m_context.Request.Browser, false);
							}
							else
							{
								Disposition = Util.StringExtensions.GetContentDispositionString(disName, m_context.Request.Browser, false);
								ContentType = "application/octet-stream";
							}

							// m_filesToZip[0] exists only if ExportDocument added the root file;
							// if the document had no pages or its export failed silently, this
							// index throws and the catch below logs it.
							DataStore.SetFileContents(this, m_filesToZip[0]);
							Finished = true;
							SaveState();
							return;
						}

						//saving pdf under root directory, use custom progress
						m_currentFileIndex++;
					}
					if (string.IsNullOrEmpty(ContentType))
					{
						//folder contain either image or pdf, need to zip
						ContentType = string.Empty;
					}
				}

				// When nothing was exported, Finished stays false and only the state is saved.
				if (m_filesToZip.Count > 0)
				{
					MimeType = "application/zip";
					ContentType = "application/zip";
					Disposition = "attachment; filename=ExportedContents.Zip";
					// The archive path is taken from the job token, so each job gets its own zip.
					string downloadPath = DataStore.GetLocalPath(Token, "");
					ZipUtil.ZipFiles(m_filesToZip, downloadPath, null, null);
					DataStore.SetFileContents(this, downloadPath);
					Finished = true;
				}
				SaveState();
				return;
			}
			catch (Exception exception)
			{
				Logger.WriteLogEntry(exception, WLLogLevel.Error);
				if (string.IsNullOrEmpty(ErrorMessage))
				{
					ErrorMessage = exception.Message;
				}
				SaveState();
				return;
			}
			finally
			{
				// Runs on every exit path, including the early returns above.
				WLTaskManager.EndTaskProtection(string.Format("ExportEntries-{0}", Token));
			}
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="docInfo"></param>
		/// <param name="exportRoot"></param>
		/// <param name="selectedWmIndex"></param>
		/// <param name="rootDirectory"></param>
		/// <exception cref="ArgumentException"></exception>
		private void ExportDocument(DocumentInfo docInfo, string exportRoot, int selectedWmIndex, bool rootDirectory)
		{
			DocumentVersion ver = null;
			if (docInfo.IsUnderVersionControl)
			{
				// Takes the first entry of the version history as the version to export.
				ver = (DocumentVersion)docInfo.GetVersionHistory(VersionStatisticsFlag.None).First();
			}

			// Get the extension for comparison
			string extension = String.IsNullOrEmpty(docInfo.Extension) ? "" : docInfo.Extension;


			// Get various export factors
			bool isImageOrPage = false;
			using (var pageInfos = docInfo.GetPageInfos())
			{
				foreach (PageInfo pageInfo in pageInfos)
				{
					//check for page pdf, pdf can be stored as page
					isImageOrPage = isImageOrPage || pageInfo.HasImage;
				}
			}
			// Any tag watermark or session watermark forces PDF conversion instead of handing out
			// the stored electronic file.
			bool hasWatermark = docInfo.GetTagWatermarks().Count() > 0 || m_conn.Session.GetWatermarks().Count() > 0;
			bool hasRedactions = docInfo.GetAnnotations().Where(ann =>
			{
				return ann.AnnotationType == AnnotationType.Redaction;
			}).Count() > 0;
			// An electronic PDF is exported unchanged only when it has no redactions, no watermark
			// and a non-empty electronic file.
			bool eDoc = (!hasRedactions && !hasWatermark && (docInfo.ElecDocumentSize != 0) && extension.Equals("pdf")); //just export edoc

			// Check account properties for PreferEdocOnPDFDownload
			bool preferEdocOnPDFDownload = false;
			if (eDoc)
			{
				WLVirtualDirectory virtualDirectory;
				WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_conn.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out virtualDirectory);
				preferEdocOnPDFDownload = virtualDirectory.PreferEdocOnPDFDownload;

				// Fallback to per user settings
				if (!preferEdocOnPDFDownload)
				{
					preferEdocOnPDFDownload = UserSettings.GetUserSettings(m_conn).PreferEdocOnPDFDownload;
				}
			}

			//if edoc exists and this a PDF and not an image opened in a PDF viewer & does not have an image (is a true PDF) && does not have flags that requires conversion && it's a image export setting.
			if ((docInfo.ElecDocumentSize != 0 && !(extension.Equals("pdf") && isImageOrPage)
				|| preferEdocOnPDFDownload))
			{
				//get single file
				IDocumentContents doc = docInfo.GetLatestVersion();
				ExportFile(doc, extension, docInfo, ver, exportRoot, rootDirectory);
			}
			else if (docInfo.PageCount > 0)
			{
				//convert to pdf
				string status = CreatePDF(ver, docInfo, "1 - " + docInfo.PageCount, m_conn, exportRoot, rootDirectory, selectedWmIndex);
				ContentType = "application/pdf";
				if (status != "success")
				{
					ErrorMessage = status;
					SaveState();
					// Raising here aborts the rest of the job in ZipEntries, but only after the
					// message has been saved for the client.
					throw new ArgumentException(status);
				}
			}
			else
			{
				Logger.WriteLogEntry(string.Format("{0} has no pages or has no electronic file extension", docInfo.Name), WLLogLevel.Verbose);
			}
		}


		/// <summary>
		/// Uses annotation aware pdf exporter. Supports page range PDF export.
		/// </summary>
		/// <param name="ver"></param>
		/// <param name="doc"></param>
		/// <param name="pageRange"></param>
		/// <param name="conn"></param>
		/// <param name="savePath"></param>
		/// <param name="rootDirectory"></param>
		/// <param name="selectedWmIndex"></param>
		/// <returns></returns>
		public string CreatePDF(DocumentVersion ver, DocumentInfo doc, string pageRange,
			WLConnection conn, string savePath, bool rootDirectory, int selectedWmIndex)
		{
			//sanitize file name
			string savedFileName = StringUtil.RemoveIllegalFileNameChar(doc.Name);
			// Length limit of 75 characters is applied after sanitizing, so name clashes are
			// resolved on the shortened name.
			savedFileName = StringUtil.GetSanitizedZipName(savedFileName, ref nonASCIINameCount);

			if (savedFileName.Length > FILENAME_MAXLENGTH)
			{
				savedFileName = savedFileName.Substring(0, FILENAME_MAXLENGTH);
			}

			string tempFile = savedFileName;
			tempFile = StringUtil.ChangeExtension(StringUtil.RemoveIllegalFileNameChar(tempFile),
				StringUtil.RemoveIllegalFileNameChar(".pdf"));
			string filePath = Path.Combine(savePath, tempFile);
			string fileNameWithoutExt = Path.GetFileNameWithoutExtension(tempFile);
			int i = 2;
			// Numbering starts at 2: "Report.pdf", then "Report (2).pdf".
			while (File.Exists(filePath))
			{
				string filename = string.Format("{0} ({1})", fileNameWithoutExt, i++);
				filename += ".pdf";
				filePath = Path.Combine(savePath, filename);
			}


			try
			{
				WLConnection.LogError(WLLogLevel.PerformanceTimer, 0, "Creating PDF for pages " + pageRange + " of document " + doc.Id);

				SmartDocumentExporter exp = new SmartDocumentExporter(conn, m_strings);
				exp.SetSourceDocument(doc);
				exp.BlackoutRedactions = GlobalUserSettings.GetExportShowRedactions(m_context.Request);
				exp.IncludeAnnotations = GlobalUserSettings.GetExportAnnotations(m_context.Request);
				exp.SetExportPageRange(new List<int>(new PageListSelection().ParseList(pageRange)));

				//This event reports progress for exporting image files. For HTML exports, page exported notifications are sent in the real time as the
				//export is taking place. This event is fired only after the HTML content has been fully exported.
				exp.SetPageExportedCallback(docExportRef_PageExported);

				//set PDF options
				UserSettings settings = conn.SettingsCache.GetUserSettings(conn);
				bool addAnnotationAsDocNote = Util.StringExtensions.GetBooleanValue(settings["[Settings]ExportImageConvertPdfAnnotations"], true);
				PdfExportOptions pdfExportOption = 0;
				pdfExportOption |= PdfExportOptions.DefaultQuality;
				//if set to add drawings as notes, ignore rendering drawings onto the image when exporting
				if (!addAnnotationAsDocNote)
				{
					pdfExportOption |= PdfExportOptions.AnnotationsAsVectorGraphics;
				}
				string wmRequired = "";
				if (conn.Session.Repository.GetServer().Features.Contains("Watermark"))
				{
					WatermarkCollection wmProps = conn.Session.GetWatermarks();
					if (wmProps.Count > 0)
					{
						// An index of -1 or one past the end falls back to the first watermark.
						if (selectedWmIndex == -1 || selectedWmIndex >= wmProps.Count)
							selectedWmIndex = 0;
						wmRequired = wmProps[selectedWmIndex];
					}
				}
				// Falls back to the virtual directory's watermark text only when the server offers
				// none.
				if (string.IsNullOrEmpty(wmRequired))
				{
					WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(m_conn.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out WLVirtualDirectory virtualDirectory);
					if (virtualDirectory.AssignedEnableWatermark == true)
					{
						wmRequired = virtualDirectory.WatermarkText;
					}
				}
				if (string.IsNullOrEmpty(wmRequired))
				{
					exp.WatermarkText = "";
				}
				else
				{
					exp.WatermarkText = wmRequired;
				}
				exp.ExportPdfToFile(pdfExportOption, filePath);
				if (rootDirectory)
				{
					m_filesToZip.Add(filePath);
				}
				return "success";
			}
			catch (ObnevioRepositoryException lfe)
			{
				Logger.WriteLogEntry(lfe, WLLogLevel.Error);
				// Error 3012 returns an empty string, which is not "success", so ExportDocument
				// still raises with an empty message.
				if (lfe.ErrorCode == 3012)
				{
					return "";
				}
				return lfe.Message;
			}
			catch (OutOfMemoryException lfe)
			{
				Logger.WriteLogEntry(lfe, WLLogLevel.Error);
				return m_strings.GetString("STR_PDF_EXPORT_OUT_OF_MEMORY");
			}
			catch (IOException ioex)
			{
				Logger.WriteLogEntry(ioex, WLLogLevel.Error);
				if (ioex.HResult == diskFullHresult)
				{
					// Removes the partly written PDF so it is not zipped.
					File.Delete(filePath); //delete the corrupted pdf;
				}
				return ioex.Message;
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Error);
				return ex.Message;
			}
		}

		protected void PageExportedCallback(int pagesProcessed, int totalPages, ref bool cancel)
		{
			//update job percentage
			if (totalPages > 0 && m_totalFiles > 0)
			{
				// Overall percent = finished files plus this file's fraction. With 4 files, 1 done
				// and 5 of 10 pages: 25 + 50/4 = 37.
				float progress = 100f * m_currentFileIndex / m_totalFiles;
				Completion = (int)(progress + pagesProcessed * 100f / totalPages / m_totalFiles);
				SaveState();
			}
		}

		/// <summary>
		/// need to catch lower disk exception and stop processing event
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		/// <exception cref="IOException"></exception>
		protected void docExportRef_PageExported(object sender, PageExportedEventArgs e)
		{
			try
			{
				CheckDiskSpace();
			}
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Error);
				e.StopProcessing = true;
				// Rethrowing ends the export; the IOException is caught in CreatePDF, which
				// deletes the partial file.
				throw;
			}

			bool cancel = false;
			PageExportedCallback(e.PageIndex, e.PageCount, ref cancel);
			if (cancel)
			{
				e.StopProcessing = true;
			}
		}

		private void CheckDiskSpace()
		{
			var currentDrive = DriveInfo.GetDrives().Where(d => d.Name == this.m_exportDrive)
				.FirstOrDefault();
			// An export drive that cannot be found is not checked at all.
			if (currentDrive != null)
			{
				// Below 1 GB free on the export drive the export stops with a disk-full
				// IOException.
				if (currentDrive.AvailableFreeSpace < 1073741824) //1GB in byte.
				{
					throw new IOException("Low disk space.", diskFullHresult);
				}
				else { return; }
			}
		}

		/// <summary>
		/// Method that gets all the documents and subfolders in a folder (recursively) and exports them to filepath. Returns the
		/// number of exported documents directly in the folder
		/// </summary>
		/// <param name="folder"></param>
		/// <param name="conn"></param>
		/// <param name="filePath"></param>
		/// <param name="recLevel"></param>
		/// <returns></returns>
		private int ExportFolder(FolderInfo folder, WLConnection conn, string filePath, int recLevel, int selectedWmIndex)
		{
			if (!Directory.Exists(filePath))
				Directory.CreateDirectory(filePath);

			++recLevel;

			EntryListingSettings entyListingSettings = new EntryListingSettings();
			entyListingSettings.AddColumn(SystemColumn.ElementTypeAsString);
			entyListingSettings.AddColumn(SystemColumn.EntryId);

			int docsFoundInFolder = 0; //counting number of documents exported, only document not folder.

			try
			{
				//we save the list of directories and deal with recursion after we have closed the folder listing to avoid reaching the limit for the number of open folder listings
				List<FolderInfo> subFolderList = new List<FolderInfo>();

				using (FolderListing fListing = folder.OpenFolderListing(entyListingSettings))
				{
					foreach (EntryListingRow row in fListing)
					{
						string type = row.GetDatumAsString(SystemColumn.ElementType);
						string entryType = row.GetDatumAsString(SystemColumn.ElementTypeAsString);
						int entryId = int.Parse(row.GetDatumAsString(SystemColumn.EntryId));
						EntryInfo entry = Entry.GetEntryInfo(entryId, conn.Session);
						if (entry.EntryType == EntryType.Shortcut)
						{
							// Shortcuts are resolved to their targets; a shortcut to a folder is
							// not added to subFolderList because only Folder types are.
							entry = Entry.GetEntryInfo(((ShortcutInfo)entry).TargetId, conn.Session);
						}
						if (entry.EntryType == EntryType.Document)
						{
							DocumentInfo doc = (DocumentInfo)entry;
							ExportDocument(doc, filePath, selectedWmIndex, false);
							++docsFoundInFolder;
							m_currentFileIndex++;
						}
						else if (entry.EntryType == EntryType.Folder) //folder add to lists
						{
							subFolderList.Add((FolderInfo)entry);
						}
					}
				}

				// Repeat the same process for the sub folders
				foreach (FolderInfo subFolder in subFolderList)
				{
					string subFolderName = StringUtil.RemoveIllegalFileNameChar(subFolder.Name);
					if (subFolderName.Length > FILENAME_MAXLENGTH)
					{
						subFolderName = subFolderName.Substring(0, FILENAME_MAXLENGTH);
					}
					string subFolderPath = Path.Combine(filePath, subFolderName);
					// Sub-folder names are not made unique, so two sub-folders with the same
					// trimmed name share one directory.
					Directory.CreateDirectory(subFolderPath);
					ExportFolder(subFolder, conn, subFolderPath, recLevel + 1, selectedWmIndex);
				}
			} // try
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.Error);
				throw;
			}

			return docsFoundInFolder;
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="doc"></param>
		/// <param name="extension"></param>
		/// <param name="document"></param>
		/// <param name="ver"></param>
		/// <param name="savePath"></param>
		/// <param name="rootDirectory"></param>
		private void ExportFile(IDocumentContents doc, string extension, DocumentInfo document, DocumentVersion ver, string savePath, bool rootDirectory)
		{
			string savedFileName = StringUtil.RemoveIllegalFileNameChar(document.Name);
			savedFileName = StringUtil.GetSanitizedZipName(savedFileName, ref nonASCIINameCount);
			string tempFile = savedFileName;
			if (savedFileName.Length > FILENAME_MAXLENGTH)
			{
				tempFile = tempFile.Substring(0, FILENAME_MAXLENGTH);
			}
			tempFile = StringUtil.ChangeExtension(tempFile, extension);
			string filePath = Path.Combine(savePath, tempFile);

			string fileNameWithoutExt = Path.GetFileNameWithoutExtension(tempFile);
			string ext = Path.GetExtension(tempFile);
			int i = 2;
			while (File.Exists(filePath))
			{
				string filename = string.Format("{0} ({1}){2}", fileNameWithoutExt, i++, ext);
				filePath = Path.Combine(savePath, filename);
			}

			string contentType;
			using (FileStream locStream = File.Create(filePath))
			using (ObnevioReadStream cStream = (ObnevioReadStream)doc.ReadEdoc(out contentType))
			{
				long docLength = cStream.Length;
				// A negative length means the stream cannot report its size, so the electronic
				// document size is used instead.
				if (cStream.Length < 0)
				{
					// PDF convert does not support getting document stream length. Lets get it from the document information.
					docLength = doc.GetStatistics().ElecDocumentSize;
				}

				try
				{
					// 1048576/262144 is the largest value in bytes supported by the server.
					byte[] cStreamBuffer = new byte[262144];

					int currentReadBytes = 0;
					long totalReadBytes = 0L;

					while ((currentReadBytes = cStream.Read(cStreamBuffer, 0, cStreamBuffer.Length)) > 0)
					{
						CheckDiskSpace();
						locStream.Write(cStreamBuffer, 0, currentReadBytes);
						totalReadBytes += currentReadBytes;

						float progress = 100f * m_currentFileIndex / m_totalFiles;
						// Per-chunk progress works like the page callback. With 2 files, 0 done
						// and 3 MB of 6 MB read: 0 + 50/2 = 25.
						Completion = (int)progress + Convert.ToInt32(((double)totalReadBytes / docLength) * 100 / m_totalFiles);
						SaveState();
					}

					SaveState();
				}
				catch (IOException ioex)
				{
					Logger.WriteLogEntry(ioex, WLLogLevel.Error);
					ErrorMessage = ioex.Message;
					SaveState();
					if (ioex.HResult == diskFullHresult)
					{
						// The partial file is closed and deleted, and its path is not added to
						// m_filesToZip.
						locStream.Close();
						File.Delete(filePath); //delete the corrupted pdf;
						return;
					}
				}
				catch (Exception ex)
				{
					Logger.WriteLogEntry(ex, WLLogLevel.Error);
					ErrorMessage = ex.Message;
					SaveState();
					return;
				}

				// Clean up
				cStream.Close();
			}

			if (rootDirectory)
			{
				m_filesToZip.Add(filePath);
			}
		}
	}
}
