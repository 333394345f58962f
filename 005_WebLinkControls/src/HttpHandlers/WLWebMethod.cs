/*
 * Declares WLWebMethod, an empty marker attribute with only a parameterless constructor.
 */
namespace WebLinkControls.HttpHandlers
{
	using System;
	using System.Web;
	using System.Web.SessionState;

	public class WLWebMethod : Attribute
	{
		/// <summary>
		/// Constructor
		/// </summary>
		public WLWebMethod()
		{
		}
	}
}
