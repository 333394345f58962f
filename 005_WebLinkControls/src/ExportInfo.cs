/*
 * Serializable pairing of a document id with its expiry time.
 */
using System;

namespace WebLinkControls
{
	[Serializable]
	public struct ExportInfo
	{
		public int DocId { get; set; }
		public DateTime Expiry { get; set; }
	}
}
