using System;
using System.Collections.Generic;

using Util;

namespace WebLinkControls
{
	internal class PageListSelection
	{
		public PageListSelection()
		{
			RangeChar = '-';
			SeparatorChar = ',';
		}

		public char RangeChar { get; set; }
		public char SeparatorChar { get; set; }

		/// <summary>
		/// Turns text such as "1,3-5" into page numbers. A range continues after the last number
		/// read (1 at the start) and throws if it goes backwards. As an iterator, it raises parse
		/// errors only during enumeration.
		/// </summary>
		public IEnumerable<int> ParseList(string list)
		{
			list = list.Replace(SeparatorChar, ' ').Replace(RangeChar.ToString(), " " + RangeChar + " ");
			var parts = list.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
			int lastNum = 1; //keep track of the last number we found, default to 1
			for (int i = 0; i < parts.Length; i++)
			{
				string part = parts[i];
				if (part.Length == 1 && part[0] == RangeChar)
				{
					i++;
					int end = int.Parse(parts[i]);
					if (end < lastNum)
					{
						throw new Exception("Illegal page range");
					}
					if (end != lastNum)
					{
						foreach (var j in (lastNum + 1).Through(end))
						{
							yield return j;
						}
						lastNum = end; //don't forget to update where we are in the list
					}
				}
				else
				{
					int num = int.Parse(part);
					lastNum = num; //update position
					yield return num;
				}
			}
		}
	}
}
