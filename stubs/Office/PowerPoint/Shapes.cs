// Stand-in for PowerPoint's shapes (part of the host program): the shapes of a slide with their geometry, names,
// tags, text, fill (a picture fill keeps its file), line, glow, groups, tables and freeforms. Nothing is rendered:
// Export writes the shape's picture, or a blank image of its size.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public class FillFormat
    {
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public ColorFormat ForeColor { get; } = new ColorFormat();
        public ColorFormat BackColor { get; } = new ColorFormat();
        public float Transparency { get; set; }
        public string PictureFile { get; private set; }

        public void Solid()
        {
            // Only the file name is cleared here; Picture keeps its bytes and Export still writes
            // them.
            PictureFile = null;
        }

        /// <summary> Fills the shape with the picture in the file (its bytes are kept, as PowerPoint embeds them). </summary>
        public void UserPicture(string PictureFile)
        {
            Picture = System.IO.File.ReadAllBytes(PictureFile);
            this.PictureFile = PictureFile;
        }

        public byte[] Picture { get; private set; }
    }

    public class LineFormat
    {
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public ColorFormat ForeColor { get; } = new ColorFormat();
        public float Weight { get; set; } = 0.75f;
        public float Transparency { get; set; }
    }

    public class Shape
    {
        private string name;
        private TextFrame textFrame;

        internal Shape(Slide slide, MsoShapeType type, string name, float left, float top, float width, float height)
        {
            Slide = slide;
            Type = type;
            this.name = name;
            Left = left;
            Top = top;
            Width = width;
            Height = height;
            textFrame = new TextFrame(this);
        }

        internal Slide Slide { get; private set; }
        internal Shape Group { get; set; }
        public bool IsDeleted { get; private set; }

        public dynamic Parent { get { return Slide; } }
        public MsoShapeType Type { get; private set; }
        public MsoAutoShapeType AutoShapeType { get; set; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        public float Rotation { get; set; }
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public MsoTriState LockAspectRatio { get; set; }
        public Tags Tags { get; } = new Tags();
        public FillFormat Fill { get; } = new FillFormat();
        public LineFormat Line { get; } = new LineFormat();
        public GlowFormat Glow { get; } = new GlowFormat();
        public GroupShapes GroupItems { get; internal set; }
        public Table Table { get; internal set; }
        public MsoTriState HasTable { get { return Table != null ? MsoTriState.msoTrue : MsoTriState.msoFalse; } }
        public TextFrame TextFrame { get { return textFrame; } }
        public TextFrame2 TextFrame2 { get { return new TextFrame2(textFrame); } }
        public TextEffectFormat TextEffect { get { return new TextEffectFormat(textFrame); } }

        public string Name
        {
            get
            {
                if (IsDeleted)
                {
                    // Only Name checks for deletion here; other members of a deleted shape still
                    // answer, while PowerPoint fails on all of them.
                    throw new COMException("The object does not exist.", unchecked((int)0x80048010));
                }
                return name;
            }
            set { name = value; }
        }

        public void Delete()
        {
            if (Group != null)
            {
                Group.GroupItems.list.Remove(this);
            }
            else
            {
                Slide.Shapes.list.Remove(this);
            }
            IsDeleted = true;
            foreach (Effect effect in Slide.TimeLine.AllEffects().Where(e => e.Shape == this).ToList())
            {
                effect.Delete();
            }
        }

        public void ZOrder(MsoZOrderCmd ZOrderCmd)
        {
            List<Shape> list = Group != null ? Group.GroupItems.list : Slide.Shapes.list;
            list.Remove(this);
            // Every command other than msoSendToBack brings the shape to the front, so one-step
            // moves such as msoSendBackward or msoBringForward are not imitated.
            if (ZOrderCmd == MsoZOrderCmd.msoSendToBack)
            {
                list.Insert(0, this);
            }
            else
            {
                list.Add(this);
            }
        }

        /// <summary> Writes the shape as a picture: its picture fill, else a blank image of its size. </summary>
        public void Export(string PathName, PpShapeFormat Filter, int ScaleWidth = 0, int ScaleHeight = 0, PpExportMode ExportMode = PpExportMode.ppScaleXY)
        {
            // Nothing is rendered, and ScaleWidth, ScaleHeight and ExportMode are ignored: the
            // picture fill is written at its own size, else a blank bitmap of Width by Height, at
            // least 1 by 1.
            ImageFormat format = Filter == PpShapeFormat.ppShapeFormatJPG ? ImageFormat.Jpeg : ImageFormat.Png;
            if (Fill.Picture != null)
            {
                using (Image picture = Image.FromStream(new System.IO.MemoryStream(Fill.Picture)))
                {
                    picture.Save(PathName, format);
                }
                return;
            }
            using (Bitmap blank = new Bitmap(Math.Max(1, (int)Width), Math.Max(1, (int)Height)))
            {
                blank.Save(PathName, format);
            }
        }
    }

    public class Shapes : IEnumerable
    {
        private readonly Slide slide;
        internal readonly List<Shape> list = new List<Shape>();
        private int lastId;

        internal Shapes(Slide slide)
        {
            this.slide = slide;
        }

        public int Count { get { return list.Count; } }

        /// <summary> A shape by its index (from 1) or its name. </summary>
        public Shape this[object Index]
        {
            get { return Find(list, Index); }
        }

        internal static Shape Find(List<Shape> list, object index)
        {
            Shape shape = index is string ? list.FirstOrDefault(s => s.Name == (string)index)
                : (int)index >= 1 && (int)index <= list.Count ? list[(int)index - 1] : null;
            if (shape == null)
            {
                throw new ArgumentException("The item " + index + " was not found in the collection.");
            }
            return shape;
        }

        internal Shape Add(MsoShapeType type, string kind, float left, float top, float width, float height)
        {
            Shape shape = new Shape(slide, type, kind + " " + (++lastId), left, top, width, height);
            list.Add(shape);
            return shape;
        }

        internal Shape AddPlaceholder(string name, float left, float top, float width, float height)
        {
            Shape shape = Add(MsoShapeType.msoPlaceholder, "Placeholder", left, top, width, height);
            shape.Name = name;
            return shape;
        }

        public Shape AddShape(MsoAutoShapeType Type, float Left, float Top, float Width, float Height)
        {
            Shape shape = Add(MsoShapeType.msoAutoShape, Type == MsoAutoShapeType.msoShapeOval ? "Oval" : "Rectangle", Left, Top, Width, Height);
            shape.AutoShapeType = Type;
            return shape;
        }

        public Shape AddTextbox(MsoTextOrientation Orientation, float Left, float Top, float Width, float Height)
        {
            return Add(MsoShapeType.msoTextBox, "TextBox", Left, Top, Width, Height);
        }

        public Shape AddPicture(string FileName, MsoTriState LinkToFile, MsoTriState SaveWithDocument, float Left, float Top, float Width = -1, float Height = -1)
        {
            // Without a size, each pixel counts as 0.75 points, as at 96 dpi, so an 800 by 600
            // pixel image becomes 600 by 450 points; the image's own resolution, LinkToFile and
            // SaveWithDocument are ignored.
            if (Width < 0 || Height < 0)
            {
                using (Image picture = Image.FromFile(FileName))
                {
                    Width = picture.Width * 0.75f;
                    Height = picture.Height * 0.75f;
                }
            }
            Shape shape = Add(MsoShapeType.msoPicture, "Picture", Left, Top, Width, Height);
            shape.Fill.UserPicture(FileName);
            return shape;
        }

        public Shape AddTable(int NumRows, int NumColumns, float Left, float Top, float Width, float Height)
        {
            Shape shape = Add(MsoShapeType.msoTable, "Table", Left, Top, Width, Height);
            // Height stays only on the shape: every cell is 20 points high, and each column gets
            // Width divided by the column count.
            shape.Table = new Table(slide, NumRows, NumColumns, Width);
            return shape;
        }

        public FreeformBuilder BuildFreeform(MsoEditingType EditingType, float X1, float Y1)
        {
            return new FreeformBuilder(this, X1, Y1);
        }

        public ShapeRange Range(object Index)
        {
            IEnumerable indexes = Index as IEnumerable;
            if (Index is string || indexes == null)
            {
                return new ShapeRange(slide, new[] { this[Index] });
            }
            return new ShapeRange(slide, indexes.Cast<object>().Select(i => this[i]));
        }

        public IEnumerator GetEnumerator()
        {
            return list.ToList().GetEnumerator();
        }
    }

    public class ShapeRange : IEnumerable
    {
        private readonly Slide slide;
        private readonly List<Shape> shapes;

        public ShapeRange(Slide slide, IEnumerable<Shape> shapes)
        {
            this.slide = slide;
            this.shapes = shapes.ToList();
        }

        public int Count { get { return shapes.Count; } }

        public Shape this[object Index]
        {
            get { return Shapes.Find(shapes, Index); }
        }

        /// <summary> Puts the shapes into one group shape around them, in their place among the slide's shapes. </summary>
        public Shape Group()
        {
            float left = shapes.Min(s => s.Left), top = shapes.Min(s => s.Top);
            float right = shapes.Max(s => s.Left + s.Width), bottom = shapes.Max(s => s.Top + s.Height);
            int place = shapes.Min(s => slide.Shapes.list.IndexOf(s));
            Shape group = slide.Shapes.Add(MsoShapeType.msoGroup, "Group", left, top, right - left, bottom - top);
            slide.Shapes.list.Remove(group);
            group.GroupItems = new GroupShapes();
            foreach (Shape shape in shapes)
            {
                slide.Shapes.list.Remove(shape);
                shape.Group = group;
                group.GroupItems.list.Add(shape);
            }
            slide.Shapes.list.Insert(Math.Max(0, Math.Min(place, slide.Shapes.list.Count)), group);
            return group;
        }

        public IEnumerator GetEnumerator()
        {
            return shapes.GetEnumerator();
        }
    }

    public class GroupShapes : IEnumerable
    {
        internal readonly List<Shape> list = new List<Shape>();

        public int Count { get { return list.Count; } }

        public Shape this[object Index]
        {
            get { return Shapes.Find(list, Index); }
        }

        public IEnumerator GetEnumerator()
        {
            return list.ToList().GetEnumerator();
        }
    }

    /// <summary> Draws a freeform from straight segments; the shape spans its nodes. </summary>
    public class FreeformBuilder
    {
        private readonly Shapes shapes;
        private readonly List<PointF> nodes = new List<PointF>();

        internal FreeformBuilder(Shapes shapes, float x, float y)
        {
            this.shapes = shapes;
            nodes.Add(new PointF(x, y));
        }

        public void AddNodes(MsoSegmentType SegmentType, MsoEditingType EditingType, float X1, float Y1, float X2 = 0, float Y2 = 0, float X3 = 0, float Y3 = 0)
        {
            // Only X1 and Y1 are kept, so every segment is straight; for a corner curve PowerPoint
            // takes X3 and Y3 as the end point, which this stub drops.
            nodes.Add(new PointF(X1, Y1));
        }

        public Shape ConvertToShape()
        {
            float left = nodes.Min(n => n.X), top = nodes.Min(n => n.Y);
            return shapes.Add(MsoShapeType.msoFreeform, "Freeform", left, top, nodes.Max(n => n.X) - left, nodes.Max(n => n.Y) - top);
        }
    }

    public class Table
    {
        private readonly Cell[,] cells;

        internal Table(Slide slide, int rows, int columns, float width)
        {
            cells = new Cell[rows, columns];
            for (int r = 0; r < rows; r++)
            {
                for (int c = 0; c < columns; c++)
                {
                    cells[r, c] = new Cell(new Shape(slide, MsoShapeType.msoTextBox, "Cell", 0, 0, width / columns, 20));
                }
            }
            Rows = new Rows(Enumerable.Range(0, rows).Select(r => new Row(Enumerable.Range(0, columns).Select(c => cells[r, c]).ToList())).ToList());
            Columns = new Columns(Enumerable.Range(0, columns).Select(c => new Column { Width = width / columns }).ToList());
        }

        public Rows Rows { get; private set; }
        public Columns Columns { get; private set; }

        public Cell Cell(int Row, int Column)
        {
            return cells[Row - 1, Column - 1];
        }
    }

    public class Cell
    {
        internal Cell(Shape shape)
        {
            Shape = shape;
        }

        public Shape Shape { get; private set; }
        public Borders Borders { get; } = new Borders();
    }

    public class Borders
    {
        private readonly Dictionary<PpBorderType, LineFormat> borders = new Dictionary<PpBorderType, LineFormat>();

        public LineFormat this[PpBorderType BorderType]
        {
            get
            {
                if (!borders.ContainsKey(BorderType))
                {
                    borders[BorderType] = new LineFormat();
                }
                return borders[BorderType];
            }
        }
    }

    /// <summary> The borders of a row's cells, set together. </summary>
    public class CellRange
    {
        private readonly List<Cell> cells;

        internal CellRange(List<Cell> cells)
        {
            this.cells = cells;
        }

        /// <summary>
        /// Only the first cell's borders are returned, so formatting set through a row's cells
        /// reaches that cell alone, while PowerPoint applies it to each cell of the row.
        /// </summary>
        public Borders Borders { get { return cells[0].Borders; } }
    }

    public class Row
    {
        internal Row(List<Cell> cells)
        {
            Cells = new CellRange(cells);
        }

        public CellRange Cells { get; private set; }
    }

    public class Rows
    {
        private readonly List<Row> rows;

        internal Rows(List<Row> rows)
        {
            this.rows = rows;
        }

        public int Count { get { return rows.Count; } }
        public Row this[int Index] { get { return rows[Index - 1]; } }
    }

    public class Column
    {
        public float Width { get; set; }
    }

    public class Columns
    {
        private readonly List<Column> columns;

        internal Columns(List<Column> columns)
        {
            this.columns = columns;
        }

        public Column this[int Index] { get { return columns[Index - 1]; } }
    }
}
