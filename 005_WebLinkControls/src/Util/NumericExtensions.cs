/*
 * Lazy integer ranges as extension methods: Through includes the end value and To excludes it, so
 * 1.Through(3) yields 1, 2, 3 and 1.To(3) yields 1, 2.
 */
using System.Collections.Generic;

namespace Util
{
    public static class NumericExtensions
    {
        // http://reddevnews.com/articles/2008/02/the-cool-c-extensions-for-fun-and.html
        public static IEnumerable<int> Through(this int start, int end)
        {
            return start.Through(end, 1);
        }

        public static IEnumerable<int> Through(this int start, int end, int step)
        {
            // Values are produced one at a time as they are enumerated; a start above end yields
            // nothing.
            for (int result = start; result <= end; result += step)
            {
                yield return result;
            }
        }

        public static IEnumerable<int> To(this int start, int end)
        {
            return start.To(end, 1);
        }

        public static IEnumerable<int> To(this int start, int end, int step)
        {
            for (int result = start; result < end; result += step)
            {
                yield return result;
            }
        }
    }
}
