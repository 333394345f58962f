/*
 * Loads file details for one repository document. The constructor opens a single-entry listing
 * with column settings that the static constructor builds once and every instance shares. It reads
 * four values and then disposes the listing. A value stays at its default when the listing returns
 * null or DBNull, and the parameterless constructor leaves every field at its default.
 */
using System;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Exceptions;

namespace WebLinkControls
{
	public class EFileInfo
	{

		#region Fields

		private readonly string m_extension = "";
		private readonly string m_mimeType = "";
		private readonly long m_size;
		private readonly bool m_isEdoc;
		/// <summary>
		/// Falls back to the construction time when no modified time is read.
		/// </summary>
		private DateTime m_lastChanged = System.DateTime.Now;

		private static EntryListingSettings s_getExtensionParams;

		#endregion

		#region Properties

		public string Extension
		{
			get { return m_extension; }
		}

		public long Size
		{
			get { return m_size; }
		}

		public string MimeType
		{
			get { return m_mimeType; }
		}

		public bool IsEdoc
		{
			get { return m_isEdoc; }
		}

		public DateTime LastChanged
		{
			get { return m_lastChanged; }
		}

		#endregion

		#region constructors
		
		static EFileInfo()
		{
			s_getExtensionParams = new EntryListingSettings();
			s_getExtensionParams.AddColumn(SystemColumn.Extension);
			// The datum indexes 1 to 4 read later follow this order of AddColumn calls, and each
			// cast there expects that column's type.
			s_getExtensionParams.AddColumn(SystemColumn.DocumentFileSize);
			s_getExtensionParams.AddColumn(SystemColumn.MimeType);
			s_getExtensionParams.AddColumn(SystemColumn.LastModifiedTime); // electronic file last modified
		}

		public EFileInfo()
		{
		}
		
		public EFileInfo(Session sess, int docId)
		{
			// Have this constructor get the extension of the specified docId
			SingleEntryListing entry = null;
			try
			{
				entry = new SingleEntryListing(docId, s_getExtensionParams, sess);
				object tmp = entry.GetDatum(1, 1);
				if (tmp != null && !(tmp is DBNull))
				{
					m_extension = (string)tmp;
				}
				tmp = entry.GetDatum(1, 2);
				if (tmp != null && !(tmp is DBNull))
				{
					// A file size being present marks the document as having an electronic file.
					// The unboxing cast needs a boxed long exactly.
					m_isEdoc = true;
					m_size = (long)tmp;
				}
				tmp = entry.GetDatum(1, 3);
				if (tmp != null && !(tmp is DBNull))
				{
					m_mimeType = (string)tmp;
				}
				
				tmp = entry.GetDatum(1, 4);
				if (tmp != null && !(tmp is DBNull))
				{
					m_lastChanged = (DateTime) tmp;
				}
			}
			finally 
			{
				// Dispose errors are swallowed so they cannot replace an exception thrown while
				// reading.
				try
				{
					if (entry != null)
					{
						entry.Dispose();
					}
				}
				catch {}
			}
		}
		#endregion

	}
}
