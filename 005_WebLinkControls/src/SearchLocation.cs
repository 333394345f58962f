namespace WebLinkControls
{
    /// <summary>
    /// Search locations in the Obnevio repository.
    /// 1. On folder browser, options = current folder, entire repository.
    /// 2. On search page, options = entire repository, within folder.
    /// </summary>
    public enum SearchLocation
    {
        /// <summary>
        /// Default: current folder.
        /// </summary>
        CurrentFolder,

        /// <summary>
        /// Entire repository.
        /// </summary>
        EntireRepository,
    }
}
