namespace Obnevio.WebAccess.Common.Util
{
	/// <summary>
	/// Types of sort order for column display.
	/// </summary>
    public enum ColumnDisplaySortOrderEnum
	{
		/// <summary>
		/// Default value, no specified sort order.
		/// </summary>
		Unspecified,
		/// <summary>
		/// Ascending sort order.
		/// </summary>
		A,
		/// <summary>
		/// Descending sort order.
		/// </summary>
		D

	};
}
