/*
 * Orders doubles from largest to smallest, so sorting 1, 3, 2 yields 3, 2, 1.
 */
using System.Collections.Generic;

namespace SharedLibrary
{
    public class DescDouble : Comparer<double>
    {
        public override int Compare(double x, double y)
        {
            // double comparer for descending order
            if (x > y)
                return -1;
            // NaN is neither greater nor smaller, so it compares equal to everything.
            if (x < y)
                return 1;
            return 0;
        }
    }
}
