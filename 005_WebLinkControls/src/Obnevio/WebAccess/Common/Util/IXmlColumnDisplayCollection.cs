namespace Obnevio.WebAccess.Common.Util
{
	using System;
	/// <summary>
	/// Layout of Column Display page.
	/// </summary>
	public interface IXmlColumnDisplayCollection
	{
		/// <summary>
		/// Get XML layout of unique folder by ID.
		/// </summary>
		/// <param name="id">ID of unique folder.</param>
		/// <returns>XML layout of unique folder.</returns>
		XmlUniqueFolderLayout GetFolderById(int id);
		/// <summary>
		/// Set XML layout of unique folder.
		/// </summary>
		/// <param name="value">XML layout of unique folder.</param>
		/// <returns>
		/// return true if SetValue success, other vice return false.
		/// </returns>
		bool SetFolder(XmlUniqueFolderLayout value);
		/// <summary>
		/// Remove unique folder by id.
		/// </summary>
		/// <param name="id">ID of unique folder.</param>
		/// <returns>
		///	return true if remove success, otherwise return false.
		/// </returns>
		bool RemoveFolderById(int id);

		/// <summary>
		/// Get all folders.
		/// </summary>
		/// <returns>XML layout of all folders</returns>
		XmlAllFoldersLayout GetAllFolders();
		/// <summary>
		/// Set all folders.
		/// </summary>
		/// <param name="inVal">XML layout of all folders</param>
		void SetAllFolders(XmlAllFoldersLayout inVal);

		/// <summary>
		/// Get recycle bin.
		/// </summary>
		XmlRecycleBinLayout GetRecycleBin();
		/// <summary>
		/// Set recycle bin
		/// </summary>
		/// <param name="inVal">XML layout of recycle bin</param>
		void SetRecycleBin(XmlRecycleBinLayout inVal);

		/// <summary>
		/// Get search
		/// </summary>
		/// <returns>XML layout of search</returns>
		XmlSearchLayout GetSearch();
		/// <summary>
		/// Set search.
		/// </summary>
		/// <param name="inVal">XML layout of search</param>
		void SetSearch(XmlSearchLayout inVal);

		/// <summary>
		/// Convert to user attribute string.
		/// </summary>
		/// <returns>User Attribute string</returns>
		string ToUserAttributeString();
	}
}
