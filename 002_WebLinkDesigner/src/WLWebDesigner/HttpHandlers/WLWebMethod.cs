/*
 * Empty attribute class with no members; the handler methods below are tagged with it.
 */
using System;

namespace WLWebDesigner.HttpHandlers
{
	public class WLWebMethod : System.Attribute
	{

	}
}
