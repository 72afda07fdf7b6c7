// Stand-in for Style and TextStyle of the third-party control FastColoredTextBoxNS, written from the
// remote control's calls: the colour in which a piece of text is drawn.
using System.Drawing;

namespace FastColoredTextBoxNS
{
    public abstract class Style
    {
    }

    public class TextStyle : Style
    {
        public Brush ForeBrush { get; set; }

        /// <summary>null: the box's background shows through.</summary>
        public Brush BackgroundBrush { get; set; }

        public FontStyle FontStyle { get; set; }

        public TextStyle(Brush foreBrush, Brush backgroundBrush, FontStyle fontStyle)
        {
            ForeBrush = foreBrush;
            BackgroundBrush = backgroundBrush;
            FontStyle = fontStyle;
        }
    }
}
