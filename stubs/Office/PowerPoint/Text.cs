// Stand-in for PowerPoint's text: a shape's text frame, ranges of its paragraphs ("\r" ends each) and characters,
// one font and paragraph format per frame. Bounds are laid out line by line from the font size; nothing is rendered.
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public class ColorFormat
    {
        public int RGB { get; set; }
        public PpColorSchemeIndex SchemeColor { get; set; }
    }

    public class Font
    {
        public string Name { get; set; } = "Calibri";
        public float Size { get; set; } = 18;
        public MsoTriState Bold { get; set; } = MsoTriState.msoFalse;
        public ColorFormat Color { get; } = new ColorFormat();
    }

    public class BulletFormat
    {
        public PpBulletType Type { get; set; } = PpBulletType.ppBulletNone;
        public PpNumberedBulletStyle Style { get; set; }
    }

    public class ParagraphFormat
    {
        public PpParagraphAlignment Alignment { get; set; } = PpParagraphAlignment.ppAlignLeft;
        public BulletFormat Bullet { get; } = new BulletFormat();
    }

    public class TextEffectFormat
    {
        private readonly TextFrame frame;

        internal TextEffectFormat(TextFrame frame)
        {
            this.frame = frame;
        }

        public string FontName { get { return frame.Font.Name; } }
        public float FontSize { get { return frame.Font.Size; } }
    }

    public class TextFrame
    {
        private const float INSET = 7.2f;

        internal TextFrame(Shape shape)
        {
            Shape = shape;
        }

        internal Shape Shape { get; private set; }
        internal string Text { get; set; } = string.Empty;
        internal Font Font { get; } = new Font();
        internal ParagraphFormat ParagraphFormat { get; } = new ParagraphFormat();

        public PpAutoSize AutoSize { get; set; }
        public MsoHorizontalAnchor HorizontalAnchor { get; set; }
        public MsoVerticalAnchor VerticalAnchor { get; set; }

        public TextRange TextRange
        {
            get { return new TextRange(this, 0, Text.Length); }
        }

        // Start of each paragraph, and the text's end
        internal List<int> ParagraphStarts()
        {
            List<int> starts = new List<int> { 0 };
            for (int i = 0; i < Text.Length; i++)
            {
                if (Text[i] == '\r' && i + 1 < Text.Length)
                {
                    starts.Add(i + 1);
                }
            }
            return starts;
        }

        internal int ParagraphOf(int position)
        {
            return ParagraphStarts().Count(start => start <= position);
        }

        internal float LineHeight { get { return Font.Size * 1.2f; } }
        internal float Left { get { return Shape.Left + INSET; } }
        internal float Top { get { return Shape.Top + INSET; } }
        internal float Width { get { return Math.Max(0, Shape.Width - 2 * INSET); } }
    }

    public class TextRange
    {
        private readonly TextFrame frame;
        private readonly int start;
        private int length;

        internal TextRange(TextFrame frame, int start, int length)
        {
            this.frame = frame;
            this.start = Math.Max(0, Math.Min(start, frame.Text.Length));
            this.length = Math.Max(0, Math.Min(length, frame.Text.Length - this.start));
        }

        public string Text
        {
            get { return frame.Text.Substring(start, length); }
            set
            {
                frame.Text = frame.Text.Substring(0, start) + (value ?? string.Empty) + frame.Text.Substring(start + length);
                length = (value ?? string.Empty).Length;
            }
        }

        public int Length { get { return length; } }
        public Font Font { get { return frame.Font; } }
        public ParagraphFormat ParagraphFormat { get { return frame.ParagraphFormat; } }

        /// <summary> The number of paragraphs the range spans. </summary>
        public int Count
        {
            get { return length == 0 ? (frame.Text.Length == 0 && start == 0 ? 0 : 1) : frame.ParagraphOf(start + length - 1) - frame.ParagraphOf(start) + 1; }
        }

        /// <summary> Paragraphs counted from 1 within this range; -1 for Start means all, Length defaults to one. </summary>
        public TextRange Paragraphs(int Start = -1, int Length = -1)
        {
            List<int> starts = frame.ParagraphStarts().Where(s => s >= start && s < start + Math.Max(length, 1)).ToList();
            if (starts.Count == 0 || starts[0] != start)
            {
                starts.Insert(0, start);
            }
            int first = Start < 1 ? 0 : Start - 1;
            int count = Start < 1 ? starts.Count : (Length < 1 ? 1 : Length);
            if (first >= starts.Count)
            {
                return new TextRange(frame, start + length, 0);
            }
            int end = first + count < starts.Count ? starts[first + count] : start + length;
            return new TextRange(frame, starts[first], end - starts[first]);
        }

        public TextRange Characters(int Start = -1, int Length = -1)
        {
            int first = Start < 1 ? 0 : Start - 1;
            return new TextRange(frame, start + first, Length < 0 ? length - first : Length);
        }

        public void Delete()
        {
            Text = string.Empty;
        }

        /// <summary>
        /// Does nothing here; PowerPoint selects the text in the active window.
        /// </summary>
        public void Select()
        {
        }

        private int FirstLine { get { return frame.ParagraphOf(start) - 1; } }

        public float BoundLeft { get { return frame.Left; } }
        /// <summary>
        /// Each paragraph counts as one line of 1.2 times the font size, with no wrapping and a
        /// fixed 7.2-point inset: the third paragraph at 18 points starts 43.2 points below the
        /// inset top, while PowerPoint measures the laid-out text.
        /// </summary>
        public float BoundTop { get { return frame.Top + FirstLine * frame.LineHeight; } }
        public float BoundHeight { get { return Math.Max(1, Count) * frame.LineHeight; } }

        public float BoundWidth
        {
            get
            {
                // Width is guessed as half the font size per character of the longest paragraph,
                // capped at the frame's inner width: 10 characters at 18 points give 90 points.
                int longest = Text.Split('\r').Max(line => line.Length);
                return Math.Min(frame.Width, longest * frame.Font.Size * 0.5f);
            }
        }
    }
}
