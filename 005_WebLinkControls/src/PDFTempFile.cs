using Obnevio.RepositoryAccess;
using System;
using System.Web.UI;
using System.Web;

namespace WebLinkControls
{
  /// <summary>
  /// Summary description for PDFTempFile.
  /// </summary>
  internal class PDFTempFile
  {
    /// <summary>
    /// PDF file name.
    /// </summary>
    internal string Name;

    /// <summary>
    /// Creation time of the file.
    /// </summary>
    internal DateTime CreationTime;

    /// <summary>
    /// Returns whether or not the file is still valid, or if it's expired.
    /// </summary>
    internal bool Valid;

    /// <summary>
    /// The creation time uses local time, and every file starts out valid.
    /// </summary>
    internal PDFTempFile(string FileName)
    {
      this.Name = FileName;
      this.CreationTime = DateTime.Now;
      this.Valid = true;
    }
  }
}
