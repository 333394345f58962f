namespace Obnevio.WebAccess.Common.Util
{
	/// <summary>
	/// Types of states about column display.
	/// </summary>
    public enum ColumnDisplayStateTypeEnum
	{
		/// <summary>
		/// Default value, no specified state.
		/// </summary>
		Unspecified,
		/// <summary>
		/// System state.
		/// </summary>
		System,
		/// <summary>
		/// Field state.
		/// </summary>
		Field,
		/// <summary>
		/// Recycle bin state.
		/// </summary>
		RecycleBin,
		/// <summary>
		/// Case state.
		/// </summary>
		Case

	}
}
