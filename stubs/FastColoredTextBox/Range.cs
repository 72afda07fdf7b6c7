// Stand-in for Place and Range of the third-party control FastColoredTextBoxNS, written from the
// remote control's calls: a position (character, line) and a stretch of text between two positions.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace FastColoredTextBoxNS
{
    public struct Place : IEquatable<Place>
    {
        public int iChar;
        public int iLine;

        public Place(int iChar, int iLine)
        {
            this.iChar = iChar;
            this.iLine = iLine;
        }

        public bool Equals(Place other) { return iChar == other.iChar && iLine == other.iLine; }
        public override bool Equals(object obj) { return obj is Place && Equals((Place)obj); }
        public override int GetHashCode() { return iLine * 4099 + iChar; }
        public static bool operator ==(Place a, Place b) { return a.Equals(b); }
        public static bool operator !=(Place a, Place b) { return !a.Equals(b); }

        internal static bool Before(Place a, Place b)
        {
            return a.iLine < b.iLine || (a.iLine == b.iLine && a.iChar < b.iChar);
        }
    }

    /// <summary>
    /// The text box's Selection is a live Range: setting its Start or End moves the selection.
    /// </summary>
    public class Range
    {
        public readonly FastColoredTextBox tb;
        private Place mStart, mEnd;

        public Range(FastColoredTextBox tb, Place start, Place end)
        {
            this.tb = tb;
            mStart = start;
            mEnd = end;
        }

        public Range(FastColoredTextBox tb, int iStartChar, int iStartLine, int iEndChar, int iEndLine)
            : this(tb, new Place(iStartChar, iStartLine), new Place(iEndChar, iEndLine))
        {
        }

        public Place Start
        {
            get { return mStart; }
            set { mStart = value; tb.OnRangeChanged(this); }
        }

        public Place End
        {
            get { return mEnd; }
            set { mEnd = value; tb.OnRangeChanged(this); }
        }

        public bool IsEmpty
        {
            get { return mStart == mEnd; }
        }

        public Range Clone()
        {
            return new Range(tb, mStart, mEnd);
        }

        /// <summary>Selection changes raise no events here, so there is nothing to hold back.</summary>
        public void BeginUpdate()
        {
        }

        public void EndUpdate()
        {
        }

        internal void Set(Place start, Place end)
        {
            mStart = start;
            mEnd = end;
        }

        /// <summary>One range per match of the pattern in this range's text.</summary>
        public IEnumerable<Range> GetRanges(string regexPattern, RegexOptions options)
        {
            var result = new List<Range>();
            Place from = Place.Before(mEnd, mStart) ? mEnd : mStart;
            Place to = Place.Before(mEnd, mStart) ? mStart : mEnd;
            List<int> lineStarts;
            string text = tb.GetText(from, to, "\n", out lineStarts);
            foreach (Match m in Regex.Matches(text, regexPattern, options))
            {
                result.Add(new Range(tb, ToPlace(from, lineStarts, m.Index), ToPlace(from, lineStarts, m.Index + m.Length)));
            }
            return result;
        }

        private static Place ToPlace(Place from, List<int> lineStarts, int offset)
        {
            int i = lineStarts.BinarySearch(offset);
            if (i < 0) i = ~i - 1;
            return new Place((i == 0 ? from.iChar : 0) + offset - lineStarts[i], from.iLine + i);
        }
    }
}
