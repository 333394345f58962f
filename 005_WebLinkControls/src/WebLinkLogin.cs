using System;
using System.Runtime.InteropServices;


namespace WebLinkControls
{
	/// <summary>
	///	Exposes methods in WebLinkLogin.dll to C# code. 
	/// </summary>
	/// <remarks>
	///		These methods are not expected to be called directly from C# code.  Instead a <see cref="WebLinkCommon.WLConnection"/>
	///		object should be created which will offer access to all operations concerning the URL parameters and authentication
	///		information.
	///	</remarks>
	class WebLinkLogin
	{
        /// <summary>
        /// The result of whether an item should be appended, returned by LoginUser and IsAllowed
        /// </summary>
        public enum AppendResult
        {
            /// <summary>
            /// If the append was succesful
            /// </summary>
            Success,

            /// <summary>
            /// If the append failed because of an exceeded amount of repositories appended.
            /// </summary>
            ReposLimit,

            /// <summary>
            /// If the append failed because of an exceedec amount of users appended.
            /// </summary> 
            SecurityLimit
        };

        /// <param name="repoName">repository name</param>
        /// <param name="userName">user name</param>
        /// <param name="virtualDirectory">virtual directory path</param>
        /// <param name="reposLimit">max repos allowed</param>
        /// <param name="securityLimit">max users allowed</param>
        [DllImport("WebLinkLogin.dll")]
        public static extern AppendResult LoginUser([MarshalAs(UnmanagedType.LPWStr)] string repoName,
                                 [MarshalAs(UnmanagedType.LPWStr)] string userName,
                                 [MarshalAs(UnmanagedType.LPWStr)] string virtualDirectory,
                                 int reposLimit,
                                 int securityLimit);

        /// <summary>
        /// Before a user is appended, this method is called and will return <see cref="AppendResult"/> describing
        /// </summary>
        /// <param name="repoName">repository name</param>
        /// <param name="userName">user name</param>
        /// <param name="virtualDirectory">virtual directory path</param>
        /// <param name="reposLimit">max repos allowed</param>
        /// <param name="securityLimit">max users allowed</param>
        [DllImport("WebLinkLogin.dll")]
        public static extern AppendResult IsAllowed([MarshalAs(UnmanagedType.LPWStr)] string repoName,
                                 [MarshalAs(UnmanagedType.LPWStr)] string userName,
                                 [MarshalAs(UnmanagedType.LPWStr)] string virtualDirectory,
                                 int reposLimit,
                                 int securityLimit);
		
		/// <summary>
		/// Returns 0 on success and passes a BSTR out through result, which the caller has to free.
		/// </summary>
		[DllImport("WebLinkLogin.dll")]
		private static extern int	GetRepositoryList(ref System.IntPtr result);
		
		[DllImport("WebLinkLogin.dll")]
		private static extern int	GetUserList([MarshalAs(UnmanagedType.LPWStr)] string reposName, ref System.IntPtr result);

		/// <summary>
		/// Returns an empty string when the native call fails. On success the BSTR is copied into a
		/// managed string and then freed, so it is not read after the free.
		/// </summary>
		public static string GetRepositoryList()
		{
            string retVal = String.Empty;

			IntPtr pStr = (IntPtr)0;
            if (GetRepositoryList(ref pStr) == 0)
            {
                retVal = Marshal.PtrToStringBSTR(pStr);
                Marshal.FreeBSTR(pStr);
            }

			return retVal;
		}
		
		/// <summary>
		/// Same pattern as GetRepositoryList: an empty string on a nonzero result, and the BSTR is
		/// freed once it has been copied.
		/// </summary>
		public static string GetUserList(string reposName)
		{
            string retVal = String.Empty;

			IntPtr pStr = (IntPtr) 0;
            if (GetUserList(reposName, ref pStr) == 0)
            {
                retVal = Marshal.PtrToStringBSTR(pStr);
                Marshal.FreeBSTR(pStr);
            }
		
			return retVal;
		}
    }
}
