/*
 * Runs an endless cleanup loop over a shared queue of generated PDF temp files. It deletes each
 * file's directory once the file is older than s_PDFCacheTime minutes or has been marked invalid.
 * Only the head of the queue is examined, so an expired entry behind a younger one waits until the
 * younger one expires too. PdfCreatorThread raises s_CreatingPDF while an export runs, and the
 * loop keeps the shared parent directory while that count is nonzero.
 */
using System.IO;
using System.Security.Principal;

using WebLinkCommon;

namespace WebLinkControls
{
    class PDFDeleterThread
    {
        static PDFDeleterThread()
        {
            s_PDFQueue = new System.Collections.Queue();
            s_PDFCacheTime = 10;
            s_CreatingPDF = 0;
         }
        
        internal static void MonitorCache()
        {
            // s_ToImpersonate must be assigned before this runs, since every delete below happens
            // under that identity.
            s_ToImpersonate.Impersonate();

            while (true)
            {
                try
                {
                    // The pass repeats about every six seconds, and the queue lock is not held
                    // during the sleep.
                    System.Threading.Thread.Sleep(6000);
                    lock (s_PDFQueue.SyncRoot)
                    {
                        if (s_PDFQueue.Count > 0)
                        {
                            PDFTempFile TempFile = (PDFTempFile)s_PDFQueue.Peek();
                            // The pass stops at the first entry that is valid and still young.
                            // With a 10 minute cache, an entry created 4 minutes ago ends the
                            // pass.
                            while (System.DateTime.Now.Subtract(TempFile.CreationTime).TotalMinutes > s_PDFCacheTime || TempFile.Valid == false)
                            {
                                WLConnection.LogError(WLConfigUtility.WLLogLevel.Trace, 0, "Cleaning up PDF temp file: " + TempFile.Name + " added at " + TempFile.CreationTime);

                                // The entry leaves the queue before its files are deleted, so if
                                // the delete throws, those files are not retried.
                                s_PDFQueue.Dequeue();
                                if (TempFile.Valid)
                                {
                                    FileInfo finfo = new FileInfo(TempFile.Name);
                                    DirectoryInfo Parent = finfo.Directory.Parent;
                                    finfo.Directory.Delete(true);
                            
                                    // The shared parent is removed only when it has no
                                    // subdirectories left and no export is counted as running.
                                    if (Parent.GetDirectories().Length == 0 && s_CreatingPDF == 0)
                                    {
                                        Parent.Delete(true);
                                    }
                                    WLConnection.LogError(WLConfigUtility.WLLogLevel.Trace, 0, "Successfully deleted PDF temp file");

                                    if (s_PDFQueue.Count <= 0)
                                    {
                                        break;
                                    }
                                    TempFile = (PDFTempFile)s_PDFQueue.Peek();
                                }
                                else
                                {
                                    WLConnection.LogError(WLConfigUtility.WLLogLevel.Trace, 0, "Ignoring PDF temp file");

                                    if (s_PDFQueue.Count <= 0)
                                    {
                                        break;
                                    }
                                    TempFile = (PDFTempFile)s_PDFQueue.Peek();
                                }
                            }
                        }
                    }
                }
                catch (System.Threading.ThreadAbortException)
                {
                    // Abort ends the loop; any other exception is logged and the next cycle runs
                    // as usual.
                    break;
                }
                catch (System.Exception Ex)
                {
                    WLConnection.LogError(WLConfigUtility.WLLogLevel.Error, 0, "Error cleaning up PDF temp file", Ex);
                }
            }
        }

        internal static System.Collections.Queue s_PDFQueue;
        internal static int s_PDFCacheTime;
        internal static int s_CreatingPDF;
        internal static WindowsIdentity s_ToImpersonate;
    }
}
