/*
 * Runs application-wide start and stop work. Start creates one shared timer (outside cloud mode)
 * that refreshes the account's configuration on a thread-pool thread. It clears the PDF and image
 * temp caches and turns on method tracing when LfsoTracingPath is set. Shutdown disposes the timer
 * and clears the caches again. Cache cleanup logs failures rather than throwing, and each cache is
 * cleared on its own.
 */
using System;
using System.IO;
using Obnevio.RepositoryAccess;
using Util;
using WebLinkCommon;
using WLConfigUtility;
using System.Threading;
using System.Configuration;

namespace WebLinkControls
{
    public class WebLinkApplication
    {
        private static Timer s_configTimer;

        public static void Start()
        {
            // The null check keeps repeated Start calls from creating a second timer. Shutdown
            // resets the field to null, so a later Start can create one again.
            if (!WLConnectionManager.CloudMode && s_configTimer == null)
            {
                //check for changes to make sure that weblink picks up configuration set by tasktray
                //configuration is refreshed every 5 minutes
                s_configTimer = new Timer(delegate
                {
                    // The first refresh runs one second after Start, and every later one runs on a
                    // thread-pool thread.
                    WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).Refresh();
                }, null, 1000, 300000);
            }

            CleanupTempDirectories();

            //Enable timings for performance measurements by setting the LfsoTracingPath app setting to a valid location on the hard disk
            String traceDirectory = ConfigurationManager.AppSettings["LfsoTracingPath"];
            if (!String.IsNullOrEmpty(traceDirectory))
            {
                MethodTracer.InitializeMethodTracer(traceDirectory);
            }
        }

        public static void Shutdown()
        {
            if (s_configTimer != null)
            {
                s_configTimer.Dispose();
                s_configTimer = null;
            }

            CleanupTempDirectories();
        }

        /// <summary>
        ///	Removes old temporary PDF and image cache files.
        /// </summary>
        private static void CleanupTempDirectories()
        {
            try
            {
                WLVirtualDirectory wlVd;
                // If the lookup leaves wlVd null, reading a cache path from it throws, and the
                // matching middle handler logs the error.
                WLConfigHelper.GetLocalConfiguration().TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out wlVd);

                // The PDF and image caches each have their own handlers, so a failure with one
                // does not stop the other from being cleared.
                try
                {
                    String pdfCacheDir = wlVd.TemporaryPDFCache;

                    try
                    {
                        DeleteDirectoryContents(pdfCacheDir);
                    }
                    catch (Exception ex)
                    {
                        WLConfigUtility.Logger.WriteLogEntry(String.Format("Could not clear the PDF cache directory '{0}': {1}", pdfCacheDir, ex.Message), WLLogLevel.ERRORS);
                    }
                }
                catch (Exception ex)
                {
                    WLConfigUtility.Logger.WriteLogEntry(String.Format("There was an error clearing the PDF cache directories: {0}", ex.Message), WLLogLevel.ERRORS);
                }

                try
                {
                    String imgCacheDir = wlVd.TemporaryImageCache;

                    try
                    {
                        DeleteDirectoryContents(imgCacheDir);
                    }
                    catch (Exception ex)
                    {
                        WLConfigUtility.Logger.WriteLogEntry(String.Format("Could not clear the image cache directory '{0}': {1}", imgCacheDir, ex.Message), WLLogLevel.ERRORS);
                    }
                }
                catch (Exception ex)
                {
                    WLConfigUtility.Logger.WriteLogEntry(String.Format("There was an error clearing the image cache directories: {0}", ex.Message), WLLogLevel.ERRORS);
                }
            }
            catch (Exception ex)
            {
                WLConfigUtility.Logger.WriteLogEntry(String.Format("There was an error clearing the temp directories: {0}", ex.Message), WLLogLevel.ERRORS);
            }
        }

        private static void DeleteDirectoryContents(string inPath)
        {
            // A missing path is not an error; Directory.Exists also returns false for null or
            // empty paths.
            if (!Directory.Exists(inPath))
            {
                return;
            }

            DirectoryInfo topDirectory = new DirectoryInfo(inPath);
            if (topDirectory == null)
            {
                return;
            }

            // Only top-level entries are checked for the System and Hidden attributes. A
            // subdirectory that is not skipped is deleted with everything under it.
            FileSystemInfo[] fileInfoList = topDirectory.GetFileSystemInfos();
            foreach (FileSystemInfo fileInfo in fileInfoList)
            {
                try
                {
                    FileAttributes fileAttr = fileInfo.Attributes;

                    // we don't delete system or hidden files.
                    if ((fileAttr & FileAttributes.System) == FileAttributes.System || (fileAttr & FileAttributes.Hidden) == FileAttributes.Hidden)
                    {
                        continue;
                    }
                    else if ((fileAttr & FileAttributes.Directory) == FileAttributes.Directory)
                    {
                        Directory.Delete(fileInfo.FullName, true);
                    }
                    else
                    {
                        fileInfo.Delete();
                    }
                }
                catch (Exception)
                {
                    // maybe some one is using the file, just let it go because this is the cleanup
                }
            }            
        }
    }
}
