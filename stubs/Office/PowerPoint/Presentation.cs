// Stand-in for PowerPoint's presentations, slides and tags (part of the host program): kept in memory.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary> Named string values: names are case-insensitive and read back in upper case; a missing tag is "". </summary>
    public class Tags
    {
        private readonly List<KeyValuePair<string, string>> tags = new List<KeyValuePair<string, string>>();

        public int Count { get { return tags.Count; } }

        public string this[string Name]
        {
            get { return tags.FirstOrDefault(t => t.Key == Name.ToUpperInvariant()).Value ?? string.Empty; }
        }

        public void Add(string Name, string Value)
        {
            Delete(Name);
            tags.Add(new KeyValuePair<string, string>(Name.ToUpperInvariant(), Value));
        }

        public void Delete(string Name)
        {
            tags.RemoveAll(t => t.Key == Name.ToUpperInvariant());
        }

        public string Name(int Index)
        {
            return tags[Index - 1].Key;
        }

        public string Value(int Index)
        {
            return tags[Index - 1].Value;
        }
    }

    public class PageSetup
    {
        /// <summary>
        /// Every presentation starts at 960 by 540 points here, while PowerPoint reports the size
        /// saved in the presentation.
        /// </summary>
        public float SlideWidth { get; set; } = 960;
        public float SlideHeight { get; set; } = 540;
    }

    public class Master
    {
        private readonly PageSetup pageSetup;

        internal Master(PageSetup pageSetup)
        {
            this.pageSetup = pageSetup;
        }

        public float Width { get { return pageSetup.SlideWidth; } }
        public float Height { get { return pageSetup.SlideHeight; } }
    }

    public class RGBColor
    {
        public int RGB { get; set; }
    }

    public class ColorScheme
    {
        /// <summary>
        /// Only these three indexes exist and their colours are fixed, so any other index throws
        /// KeyNotFoundException, while PowerPoint reads every scheme colour from the slide's theme.
        /// </summary>
        private readonly Dictionary<PpColorSchemeIndex, RGBColor> colors = new Dictionary<PpColorSchemeIndex, RGBColor>
        {
            [PpColorSchemeIndex.ppForeground] = new RGBColor { RGB = 0x000000 },
            [PpColorSchemeIndex.ppTitle] = new RGBColor { RGB = 0x000000 },
            [PpColorSchemeIndex.ppFill] = new RGBColor { RGB = 0xC47244 },
        };

        public RGBColor this[PpColorSchemeIndex SchemeColor]
        {
            get { return colors[SchemeColor]; }
        }
    }

    public class Presentation
    {
        internal Presentation(Application application, string name)
        {
            Application = application;
            Name = name;
            Slides = new Slides(this);
        }

        public Application Application { get; private set; }
        public string Name { get; set; }
        public PageSetup PageSetup { get; } = new PageSetup();
        public Slides Slides { get; private set; }
        public Tags Tags { get; } = new Tags();
        internal int LastSlideID { get; set; } = 255;
    }

    public class Slides : IEnumerable
    {
        private readonly Presentation presentation;
        internal readonly List<Slide> list = new List<Slide>();

        internal Slides(Presentation presentation)
        {
            this.presentation = presentation;
        }

        public int Count { get { return list.Count; } }

        public Slide this[object Index]
        {
            // Only an integer index works here; a slide name, which PowerPoint also accepts, fails
            // the cast.
            get { return list[(int)Index - 1]; }
        }

        /// <summary> Inserts a slide at the index; the text layout has a title (shape 1) and a body (shape 2). </summary>
        public Slide Add(int Index, PpSlideLayout Layout)
        {
            // Layout is ignored: every new slide gets the same title and body placeholders, while
            // PowerPoint builds them from the layout.
            Slide slide = new Slide(presentation, ++presentation.LastSlideID);
            slide.Shapes.AddPlaceholder("Title 1", 48, 30, presentation.PageSetup.SlideWidth - 96, 90);
            slide.Shapes.AddPlaceholder("Content Placeholder 2", 48, 135, presentation.PageSetup.SlideWidth - 96, presentation.PageSetup.SlideHeight - 170);
            list.Insert(Index - 1, slide);
            presentation.Application.OnPresentationNewSlide(slide);
            return slide;
        }

        public IEnumerator GetEnumerator()
        {
            return list.ToList().GetEnumerator();
        }
    }

    public class SlideRange : IEnumerable
    {
        private readonly List<Slide> slides;

        public SlideRange(IEnumerable<Slide> slides)
        {
            this.slides = slides.ToList();
        }

        public int Count { get { return slides.Count; } }

        public Slide this[object Index]
        {
            get { return slides[(int)Index - 1]; }
        }

        public IEnumerator GetEnumerator()
        {
            return slides.GetEnumerator();
        }
    }

    public class Slide
    {
        private readonly Presentation presentation;

        internal Slide(Presentation presentation, int slideID)
        {
            this.presentation = presentation;
            SlideID = slideID;
            Shapes = new Shapes(this);
            TimeLine = new TimeLine(this);
            Master = new Master(presentation.PageSetup);
        }

        public dynamic Parent { get { return presentation; } }
        public Presentation Presentation { get { return presentation; } }
        public Shapes Shapes { get; private set; }
        public Tags Tags { get; } = new Tags();
        public TimeLine TimeLine { get; private set; }
        public Master Master { get; private set; }
        public ColorScheme ColorScheme { get; } = new ColorScheme();
        public ThemeColorScheme ThemeColorScheme { get; } = new ThemeColorScheme();
        public int SlideID { get; private set; }
        public bool IsDeleted { get; private set; }

        public int SlideIndex
        {
            // After Delete this gives 0, since the slide has left the list, while PowerPoint fails
            // on any member of a deleted slide.
            get { return presentation.Slides.list.IndexOf(this) + 1; }
        }

        public void Delete()
        {
            presentation.Slides.list.Remove(this);
            IsDeleted = true;
        }

        public void Select()
        {
            presentation.Application.ActiveWindow.Selection.SelectSlide(this);
        }
    }
}
