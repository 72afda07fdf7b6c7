// Stand-in for FastColoredTextBoxNS.FastColoredTextBox, a third-party text control that no registry
// serves, written from the remote control's calls: a read-only log view of coloured lines that may be
// written from any thread, with scrolling, mouse selection, copy and search. It draws only the visible
// lines, so long logs stay fast.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

namespace FastColoredTextBoxNS
{
    /// <summary>One line of text, each character with its style.</summary>
    public class Line
    {
        internal readonly StringBuilder Text = new StringBuilder();
        internal readonly List<Style> Styles = new List<Style>();

        /// <summary>Number of characters.</summary>
        public int Count
        {
            get { return Text.Length; }
        }
    }

    public class FastColoredTextBox : ScrollableControl, ISupportInitialize
    {
        private const int LEFT_Margin = 3;

        /// <summary>Guards the lines and the selection: writers may be on the socket thread.</summary>
        private readonly object mLock = new object();
        private readonly List<Line> mLines = new List<Line> { new Line() };
        private readonly Range mSelection;
        private int mUpdating;
        private volatile bool mfScrollToCaret;
        private bool mfDragging;
        private float mCharWidth = 8;
        private static readonly StringFormat mFormat = StringFormat.GenericTypographic;

        public FastColoredTextBox()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint
                     | ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
            mSelection = new Range(this, new Place(0, 0), new Place(0, 0));
            BackColor = Color.White;
            Font = new Font(FontFamily.GenericMonospace, 9.75f);
            AutoScroll = true;
        }

        #region properties the designer sets
        /// <summary>
        /// These are plain stored values that nothing in this stub reads: ShowLineNumbers draws no
        /// numbers and Zoom scales nothing here, whereas in FastColoredTextBox these properties
        /// change how the text is drawn.
        /// </summary>
        public bool AcceptsReturn { get; set; }
        public bool AcceptsTab { get; set; }
        public char[] AutoCompleteBracketsList { get; set; }
        public Brush BackBrush { get; set; }
        public int CharHeight { get; set; }
        public int CharWidth { get; set; }
        public Color DisabledColor { get; set; }
        public bool IsReplaceMode { get; set; }
        public Padding Paddings { get; set; }
        /// <summary>The user cannot type into the box; the program writes with AppendText and InsertText.</summary>
        public bool ReadOnly { get; set; }
        /// <summary>Colour laid over selected text.</summary>
        public Color SelectionColor { get; set; } = Color.FromArgb(60, 0, 0, 255);
        public bool ShowLineNumbers { get; set; }
        public int Zoom { get; set; } = 100;
        #endregion

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            Changed(false);
        }

        #region text model (any thread)
        public int LinesCount
        {
            get { lock (mLock) return mLines.Count; }
        }

        public Line this[int iLine]
        {
            get { lock (mLock) return mLines[iLine]; }
        }

        /// <summary>The live selection; the caret is its End.</summary>
        public Range Selection
        {
            get { return mSelection; }
            set
            {
                lock (mLock) mSelection.Set(Clamp(value.Start), Clamp(value.End));
                Changed(false);
            }
        }

        /// <summary>The whole text.</summary>
        public Range Range
        {
            get { lock (mLock) return new Range(this, new Place(0, 0), EndPlace()); }
        }

        public string SelectedText
        {
            get
            {
                List<int> lineStarts;
                lock (mLock) return GetText(mSelection.Start, mSelection.End, Environment.NewLine, out lineStarts);
            }
        }

        /// <summary>Writes the text at the end; the selection stays where it is.</summary>
        public void AppendText(string text, Style style)
        {
            lock (mLock) Insert(EndPlace(), text, style);
            Changed(false);
        }

        /// <summary>Writes the text at the caret (the start of the selection) and puts the caret after it.</summary>
        public void InsertText(string text, Style style)
        {
            lock (mLock)
            {
                Place at = Place.Before(mSelection.End, mSelection.Start) ? mSelection.End : mSelection.Start;
                Place end = Insert(Clamp(at), text, style);
                mSelection.Set(end, end);
            }
            Changed(false);
        }

        public void RemoveLines(List<int> iLines)
        {
            lock (mLock)
            {
                var sorted = new List<int>(iLines);
                sorted.Sort();
                for (int i = sorted.Count - 1; i >= 0; i--)
                {
                    if (sorted[i] >= 0 && sorted[i] < mLines.Count && (i == sorted.Count - 1 || sorted[i] != sorted[i + 1]))
                        mLines.RemoveAt(sorted[i]);
                }
                if (mLines.Count == 0) mLines.Add(new Line());
                mSelection.Set(Clamp(mSelection.Start), Clamp(mSelection.End));
            }
            Changed(false);
        }

        public void Clear()
        {
            lock (mLock)
            {
                mLines.Clear();
                mLines.Add(new Line());
                mSelection.Set(new Place(0, 0), new Place(0, 0));
            }
            Changed(false);
        }

        public void SelectAll()
        {
            lock (mLock) mSelection.Set(new Place(0, 0), EndPlace());
            Changed(false);
        }

        /// <summary>Caret to the end of the text, scrolled into view.</summary>
        public void GoEnd()
        {
            lock (mLock)
            {
                Place end = EndPlace();
                mSelection.Set(end, end);
            }
            Changed(true);
        }

        public void DoSelectionVisible()
        {
            Changed(true);
        }

        /// <summary>Repainting waits until the last EndUpdate.</summary>
        public void BeginUpdate()
        {
            lock (mLock) mUpdating++;
        }

        public void EndUpdate()
        {
            lock (mLock) mUpdating = Math.Max(0, mUpdating - 1);
            Changed(false);
        }

        public void ChangeFontSize(int step)
        {
            Font = new Font(Font.FontFamily, Math.Max(2f, Font.SizeInPoints + step), Font.Style, GraphicsUnit.Point);
        }

        internal void OnRangeChanged(Range range)
        {
            if (range == mSelection) Changed(false);
        }

        /// <summary>Text between two places, lines joined by the separator; lineStarts gets each line's offset.</summary>
        internal string GetText(Place from, Place to, string separator, out List<int> lineStarts)
        {
            lineStarts = new List<int>();
            var sb = new StringBuilder();
            lock (mLock)
            {
                if (Place.Before(to, from))
                {
                    Place p = from; from = to; to = p;
                }
                from = Clamp(from);
                to = Clamp(to);
                for (int i = from.iLine; i <= to.iLine; i++)
                {
                    if (i > from.iLine) sb.Append(separator);
                    lineStarts.Add(sb.Length);
                    StringBuilder line = mLines[i].Text;
                    int iStart = i == from.iLine ? from.iChar : 0;
                    int iEnd = i == to.iLine ? to.iChar : line.Length;
                    sb.Append(line.ToString(iStart, iEnd - iStart));
                }
            }
            return sb.ToString();
        }

        /// <summary>Inserts text that may hold line breaks; returns the place after it. Caller holds the lock.</summary>
        private Place Insert(Place at, string text, Style style)
        {
            string[] parts = (text ?? string.Empty).Replace("\r\n", "\n").Replace('\r', '\n').Split('\n');
            Line line = mLines[at.iLine];
            string tail = line.Text.ToString(at.iChar, line.Count - at.iChar);
            List<Style> tailStyles = line.Styles.GetRange(at.iChar, line.Count - at.iChar);
            line.Text.Length = at.iChar;
            line.Styles.RemoveRange(at.iChar, tailStyles.Count);
            int iLine = at.iLine;
            for (int i = 0; i < parts.Length; i++)
            {
                if (i > 0)
                {
                    line = new Line();
                    mLines.Insert(++iLine, line);
                }
                line.Text.Append(parts[i]);
                for (int j = 0; j < parts[i].Length; j++) line.Styles.Add(style);
            }
            Place end = new Place(line.Count, iLine);
            line.Text.Append(tail);
            line.Styles.AddRange(tailStyles);
            return end;
        }

        private Place EndPlace()
        {
            return new Place(mLines[mLines.Count - 1].Count, mLines.Count - 1);
        }

        private Place Clamp(Place p)
        {
            int iLine = Math.Max(0, Math.Min(p.iLine, mLines.Count - 1));
            return new Place(Math.Max(0, Math.Min(p.iChar, mLines[iLine].Count)), iLine);
        }
        #endregion

        #region view (UI thread)
        /// <summary>Asks the UI thread to repaint, from whatever thread wrote; without a window the next one shows it.</summary>
        private void Changed(bool fScrollToCaret)
        {
            if (fScrollToCaret) mfScrollToCaret = true;
            lock (mLock)
            {
                if (mUpdating > 0) return;
            }
            if (!IsHandleCreated || IsDisposed) return;
            try
            {
                if (InvokeRequired) BeginInvoke(new MethodInvoker(UpdateView));
                else UpdateView();
            }
            catch (InvalidOperationException)
            {
                // the window is going away
            }
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            UpdateView();
        }

        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            using (var bmp = new Bitmap(1, 1))
            using (Graphics g = Graphics.FromImage(bmp))
            {
                mCharWidth = g.MeasureString(new string('M', 40), Font, PointF.Empty, mFormat).Width / 40;
            }
            Changed(true);
        }

        private void UpdateView()
        {
            int intWidth = 0, intLines;
            Place caret;
            lock (mLock)
            {
                foreach (Line line in mLines) intWidth = Math.Max(intWidth, line.Count);
                intLines = mLines.Count;
                caret = mSelection.End;
            }
            AutoScrollMinSize = new Size((int)(intWidth * mCharWidth) + 2 * LEFT_Margin + 20, intLines * Font.Height);
            if (mfScrollToCaret)
            {
                mfScrollToCaret = false;
                int y = caret.iLine * Font.Height, x = (int)(caret.iChar * mCharWidth);
                int top = -AutoScrollPosition.Y, left = -AutoScrollPosition.X;
                if (y < top) top = y;
                else if (y + Font.Height > top + ClientSize.Height) top = y + Font.Height - ClientSize.Height;
                if (x < left) left = x;
                else if (x + LEFT_Margin > left + ClientSize.Width) left = x + LEFT_Margin - ClientSize.Width + 20;
                AutoScrollPosition = new Point(Math.Max(0, left), Math.Max(0, top));
            }
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            int h = Font.Height;
            Point offset = AutoScrollPosition;
            using (var selBrush = new SolidBrush(SelectionColor))
            lock (mLock)
            {
                Place s = mSelection.Start, t = mSelection.End;
                if (Place.Before(t, s))
                {
                    Place p = s; s = t; t = p;
                }
                int first = Math.Max(0, -offset.Y / h);
                int last = Math.Min(mLines.Count - 1, first + ClientSize.Height / h + 1);
                for (int i = first; i <= last; i++)
                {
                    Line line = mLines[i];
                    float y = i * h + offset.Y, x0 = offset.X + LEFT_Margin;
                    for (int j = 0; j < line.Count;)
                    {
                        int k = j;
                        while (k < line.Count && line.Styles[k] == line.Styles[j]) k++;
                        var style = line.Styles[j] as TextStyle;
                        float x = x0 + j * mCharWidth;
                        if (style != null && style.BackgroundBrush != null)
                            e.Graphics.FillRectangle(style.BackgroundBrush, x, y, (k - j) * mCharWidth, h);
                        e.Graphics.DrawString(line.Text.ToString(j, k - j), Font, style != null && style.ForeBrush != null ? style.ForeBrush : Brushes.Black, x, y, mFormat);
                        j = k;
                    }
                    if (i >= s.iLine && i <= t.iLine && s != t)
                    {
                        int a = i == s.iLine ? s.iChar : 0;
                        int b = i == t.iLine ? t.iChar : line.Count + 1;
                        e.Graphics.FillRectangle(selBrush, x0 + a * mCharWidth, y, (b - a) * mCharWidth, h);
                    }
                }
            }
        }

        private Place PlaceAt(Point pt)
        {
            lock (mLock)
            {
                int iLine = (pt.Y - AutoScrollPosition.Y) / Font.Height;
                int iChar = (int)Math.Round((pt.X - AutoScrollPosition.X - LEFT_Margin) / mCharWidth);
                return Clamp(new Place(iChar, iLine));
            }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            if (e.Button != MouseButtons.Left) return;
            Place p = PlaceAt(e.Location);
            lock (mLock) mSelection.Set((ModifierKeys & Keys.Shift) != 0 ? mSelection.Start : p, p);
            mfDragging = true;
            Invalidate();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (!mfDragging) return;
            Place p = PlaceAt(e.Location);
            lock (mLock) mSelection.Set(mSelection.Start, p);
            Invalidate();
        }

        /// <summary>A right click opens the menu of the nearest parent that has one (the log pages share one).</summary>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            mfDragging = false;
            if (e.Button != MouseButtons.Right || ContextMenuStrip != null) return;
            for (Control c = Parent; c != null; c = c.Parent)
            {
                if (c.ContextMenuStrip != null)
                {
                    c.ContextMenuStrip.Show(this, e.Location);
                    return;
                }
            }
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            AutoScrollPosition = new Point(-AutoScrollPosition.X, Math.Max(0, -AutoScrollPosition.Y - e.Delta / 120 * 3 * Font.Height));
            Invalidate();
        }

        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Up: case Keys.Down: case Keys.Left: case Keys.Right: return true;
            }
            return base.IsInputKey(keyData);
        }

        /// <summary>Arrows and page keys scroll, Ctrl+Home/End jump, Ctrl+A selects all, Ctrl+C copies.</summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            int h = Font.Height, x = -AutoScrollPosition.X, y = -AutoScrollPosition.Y;
            switch (e.KeyCode)
            {
                // Arrow and page keys here only scroll the view and leave the caret and selection
                // where they are, whereas in FastColoredTextBox they move the caret.
                case Keys.Up: y -= h; break;
                case Keys.Down: y += h; break;
                case Keys.Left: x -= (int)mCharWidth * 4; break;
                case Keys.Right: x += (int)mCharWidth * 4; break;
                case Keys.PageUp: y -= ClientSize.Height - h; break;
                case Keys.PageDown: y += ClientSize.Height - h; break;
                case Keys.Home: if (e.Control) y = 0; x = 0; break;
                case Keys.End: if (e.Control) GoEnd(); return;
                case Keys.A: if (e.Control) SelectAll(); return;
                case Keys.C:
                    string strText = SelectedText;
                    if (e.Control && strText.Length > 0) Clipboard.SetText(strText);
                    return;
                default: return;
            }
            AutoScrollPosition = new Point(Math.Max(0, x), Math.Max(0, y));
            Invalidate();
            e.Handled = true;
        }
        #endregion
    }
}
