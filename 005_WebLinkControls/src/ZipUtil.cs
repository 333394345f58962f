using System;
using System.Collections.Generic;
using System.IO;
using System.Web;
using Ionic.Zip;

namespace WebLinkControls
{
	class ZipUtil
	{
		/// <summary>
		/// add given list of files to a zip stream and saves it either to the response output stream if response is provided or to the given file path
		/// </summary>
		/// <param name="lFilesToZip">list of file names of active files to zip</param>
		/// <param name="zipFullPath">path of zip file to generate</param>
		/// <param name="response">with output stream to fill with the generated zip</param>
		/// <param name="password">optional password for the zip</param>
		public static void ZipFiles(List<string> lFilesToZip, string zipFullPath, HttpResponse response, string password)
		{
			// UTF-8 names are used only where needed, and Zip64 is switched on only for archives
			// too large for the classic format.
			using (ZipFile zip = new ZipFile
			{ AlternateEncoding = System.Text.Encoding.UTF8, AlternateEncodingUsage = ZipOption.AsNecessary, UseZip64WhenSaving = Zip64Option.AsNecessary })
			{
				if (!string.IsNullOrEmpty(password))
				{
					zip.Password = password;
				}

				int numberOfFilenameNonASCII = 0;
				foreach (string file in lFilesToZip)
				{
					// Folders are added under their sanitized full path and files under their
					// sanitized directory path. The counter is shared across every item in the
					// list.
					string adjustedFileName = StringUtil.GetSanitizedZipName(file, ref numberOfFilenameNonASCII);
					string filename = StringUtil.GetSanitizedZipName(Path.GetFileName(adjustedFileName), ref numberOfFilenameNonASCII);
					//closed folders are files to be added
					if (!Directory.Exists(file))
						zip.AddFile(file, adjustedFileName.Replace(filename, ""));
					else
						zip.AddDirectory(file, adjustedFileName);
				}

				if (response == null)
				{
					zip.Save(zipFullPath);
				}
				else
				{
					zip.Save(response.OutputStream);
				}
			}
		}

		/// <summary>
		/// add given list of files and directories to a zip and saves it to the given file path
		/// </summary>
		/// <param name="lFilesToZip">list of file names of active files to zip</param>
		/// <param name="zipRootPath">root path removed from the archived names</param>
		/// <param name="zipFullPath">path of zip file to generate</param>
		/// <param name="password">optional password for the zip</param>
		public static void ZipDirectoriesAndFiles(List<string> lFilesToZip, string zipRootPath, string zipFullPath, string password)
		{
			using (ZipFile zip = new ZipFile { AlternateEncoding = System.Text.Encoding.UTF8, AlternateEncodingUsage = ZipOption.AsNecessary, UseZip64WhenSaving = Zip64Option.AsNecessary })
			{
				if (!string.IsNullOrEmpty(password))
				{
					zip.Password = password;
				}

				int numberOfFilenameNonASCII = 0;
				foreach (string filename in lFilesToZip)
				{
					// Paths relative to zipRootPath, e.g. root "C:\x" turns "C:\x\a\b.pdf" into
					// "a\b.pdf".
					string sanitizedFileName = filename.Replace(zipRootPath + @"\", "");

					string processedFileName = StringUtil.GetSanitizedZipName(Path.GetFileName(sanitizedFileName), ref numberOfFilenameNonASCII);
					if (!processedFileName.Equals(Path.GetFileName(sanitizedFileName), StringComparison.Ordinal))
					{
						sanitizedFileName = Path.Combine(Path.GetDirectoryName(sanitizedFileName), processedFileName);
					}
					// Only names ending in "/" are treated as directories; anything else is added
					// as a file.
					if (!sanitizedFileName.EndsWith("/"))
					{
						zip.AddFile(filename, Path.GetDirectoryName(sanitizedFileName));
					}
					else
					{
						zip.AddDirectory(filename, sanitizedFileName);
					}
				}
				zip.Save(zipFullPath);
			}
		}

		/// <summary>
		/// add given list of files to a zip under the given archived names and saves it to the given file path
		/// </summary>
		/// <param name="lFilesToZip">list of file names of active files to zip</param>
		/// <param name="lArchivedNames">list of corresponding archived file names to lFilesToZip</param>
		/// <param name="zipFullPath">path of zip file to generate</param>
		/// <param name="password">optional password for the zip</param>
		public static void ZipAndRenameFiles(List<string> lFilesToZip, List<string> lArchivedNames, string zipFullPath, string password)
		{
			using (ZipFile zip = new ZipFile
			{ AlternateEncoding = System.Text.Encoding.UTF8, AlternateEncodingUsage = ZipOption.AsNecessary, UseZip64WhenSaving = Zip64Option.AsNecessary })
			{
				if (!string.IsNullOrEmpty(password))
				{
					zip.Password = password;
				}

				int numberOfFilenameNonASCII = 0;
				for (int i = 0; i < lFilesToZip.Count; i++)
				{
					string file = lFilesToZip[i];
					string archivedName = StringUtil.GetSanitizedZipName(lArchivedNames[i], ref numberOfFilenameNonASCII);
					string filename = StringUtil.GetSanitizedZipName(Path.GetFileName(archivedName), ref numberOfFilenameNonASCII);
					using (FileStream fs = File.OpenRead(file))
					{
						zip.AddEntry(archivedName, fs);
						// Saves the archive once per added entry, rewriting zipFullPath each time.
						zip.Save(zipFullPath);
					}
				}
			}
		}
	}
}
