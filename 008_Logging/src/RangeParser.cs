/*
 * Parses page-range text such as "1-3,5,last2-last" against a page count into inclusive (first,
 * last) tuples, then counts, tests, expands and reformats them. TryParseRanges is the entry point
 * the other methods build on. Blank input and "all" mean every page, and "last" or "lastN" stand
 * for the final page or the page N before it. FormatPageList turns an expanded page list back into
 * compact text by collapsing consecutive runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Logging
{
    public static class RangeParser
    {
        public static bool TryParseRanges(string ranges, int pageCount, out List<Tuple<int, int>> result)
        {
            result = null;
            if (pageCount < 1)
                return false;

            // The all-pages case uses int.MaxValue as an open end instead of pageCount.
            if (string.IsNullOrWhiteSpace(ranges) || string.Equals(ranges, "all", StringComparison.OrdinalIgnoreCase))
            {
                result = new List<Tuple<int, int>>() { new Tuple<int, int>(1, int.MaxValue) };
                return true;
            }

            bool success = false;
            try
            {
                result = new List<Tuple<int, int>>();
                // Input is lower-cased so "LAST" parts are matched; empty parts between commas are
                // ignored.
                foreach (string part in ranges.ToLowerInvariant().Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    string range = part;

                    // Example with pageCount 10: "last3-last" becomes "7-last" and then "7-10".
                    int index = range.IndexOf("last");
                    while (index != -1)
                    {
                        // A digit right after "last" starts an offset; length counts the four
                        // letters plus each digit consumed.
                        if ((range.Length >= (index + 5)) && Char.IsDigit(range[index + 4]))
                        {
                            int offset = 0;
                            int length = 4;
                            for (int i = index + 4; i < range.Length; i++)
                            {
                                if (!Char.IsDigit(range[i]))
                                    break;
                                offset = offset * 10 + (range[i] - '0');
                                length++;
                            }
                            // An offset above pageCount fails. An offset equal to it yields 0,
                            // which the page checks below then reject.
                            if (offset > pageCount)
                                return false;
                            // Only this token is replaced; the loop goes on until no "last" is left.
                            range = range.Remove(index, length).Insert(index, (pageCount - offset).ToString());
                        }
                        else
                            range = range.Remove(index, 4).Insert(index, pageCount.ToString());
                        index = range.IndexOf("last");
                    }

                    if (range.Contains('-'))
                    {
                        // Only the first two pieces are read, so "1-2-3" gives (1, 2). A negative
                        // number cannot be written, because '-' always splits.
                        string[] bounds = range.Split(new char[] { '-' });
                        int first, last;
                        // int.TryParse allows surrounding white space, so " 2 - 4 " parses.
                        if ((bounds.Length < 2) || !int.TryParse(bounds[0], out first) || (first <= 0) || !int.TryParse(bounds[1], out last) || (last <= 0))
                            return false;

                        // Reversed bounds are swapped, so "5-2" gives (2, 5). Pages above
                        // pageCount are not rejected here.
                        if (first > last)
                            RandomUtil.Swap(ref first, ref last);

                        result.Add(new Tuple<int, int>(first, last));
                    }
                    else
                    {
                        int page;
                        if (!int.TryParse(range, out page) || (page <= 0))
                            return false;

                        result.Add(new Tuple<int, int>(page, page));
                    }
                }
                success = true;
            }
            catch { }
            finally
            {
                // Early returns inside the try still run this finally, so every failure leaves
                // result null.
                if (!success)
                    result = null;
            }

            return success;
        }

        public static int CountPages(string ranges, int pageCount)
        {
            if (string.IsNullOrWhiteSpace(ranges) || string.Equals(ranges, "all", StringComparison.OrdinalIgnoreCase))
                return pageCount;

            List<Tuple<int, int>> parsed;
            if (TryParseRanges(ranges, pageCount, out parsed))
            {
                int count = 0;
                foreach (Tuple<int, int> range in parsed)
                {
                    // Ranges fully inside pageCount count in full. A range that starts inside but
                    // ends past the last page is clipped: with pageCount 10, "8-20" counts 3. A
                    // range starting past the end adds nothing. Overlapping ranges count once per
                    // range, so "1-3,2-4" gives 6.
                    if ((range.Item1 <= pageCount) && (range.Item2 <= pageCount))
                    {
                        if (range.Item1 == range.Item2)
                            count++;
                        else
                            count += range.Item2 - range.Item1 + 1;
                    }
                    else
                        if (range.Item1 <= pageCount)
                            count += pageCount - range.Item1 + 1;
                }
                return count;
            }
            // A parse failure counts as 0 pages.
            return 0;
        }

        /// <summary>
        /// Both bounds are inclusive, so (3, 5) contains 3, 4 and 5.
        /// </summary>
        public static bool ContainsPage(in List<Tuple<int, int>> ranges, int page)
        {
            foreach (Tuple<int, int> range in ranges)
                if ((page >= range.Item1) && (page <= range.Item2))
                    return true;
            return false;
        }

        public static bool TryFormatRanges(string ranges, int pageCount, out string result)
        {
            result = "";
            List<Tuple<int, int>> parsed;
            if (!TryParseRanges(ranges, pageCount, out parsed))
                return false;

            // Blank input, "all", or text made only of commas such as ",," formats as "1-N", for
            // example "1-10".
            if (CollectionExtensions.IsNullOrEmpty(parsed) || string.IsNullOrWhiteSpace(ranges) || string.Equals(ranges, "all", StringComparison.OrdinalIgnoreCase))
            {
                result = String.Format("1-{0}", pageCount);
                return true;
            }

            try
            {
                List<int> pages = new List<int>();
                foreach (Tuple<int, int> range in parsed)
                {
                    // Each range is expanded page by page in input order, keeping duplicates and
                    // not clipping to pageCount.
                    if (range.Item1 == range.Item2)
                        pages.Add(range.Item1);
                    else
                        if (range.Item1 < range.Item2)
                        for (int i = 0; i <= (range.Item2 - range.Item1); i++)
                            pages.Add(range.Item1 + i);
                }

                return FormatPageList(pages, pageCount, out result);
            }
            catch { }

            return false;
        }

        public static bool FormatPageList(List<int> pages, int pageCount, out string result)
        {
            result = "";
            try
            {
                for (int i = 0; i < pages.Count; i++)
                {
                    // run counts how many following entries each rise by exactly one, so
                    // [1,2,3,5,7,8] gives "1-3,5,7-8". Unsorted input is not reordered, so [3,1,2]
                    // gives "3,1-2".
                    int run = 0;
                    for (int j = i + 1; j < pages.Count; j++)
                    {
                        if (pages[j] != (pages[j - 1] + 1))
                            break;
                        run++;
                    }
                    if (run > 0)
                    {
                        result += pages[i].ToString() + "-" + pages[i + run].ToString();
                        i += run;
                    }
                    else
                        result += pages[i].ToString();
                    // A comma follows every group except the last, and an empty list gives "".
                    if (i != (pages.Count - 1))
                        result += ",";
                }
                return true;
            }
            catch { }

            return false;
        }
    }
}
