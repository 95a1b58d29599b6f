// Stand-in for Microsoft.Office.Core (Office's shared object model, part of the host program): the ribbon, the custom
// task panes, the language settings, theme colours and the enums the add-in uses.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace Microsoft.Office.Core
{
    public enum MsoTriState { msoFalse = 0, msoTrue = -1 }
    public enum MsoAppLanguageID { msoLanguageIDUI = 2 }
    public enum MsoAutoShapeType { msoShapeRectangle = 1, msoShapeRoundedRectangle = 5, msoShapeOval = 9 }
    public enum MsoEditingType { msoEditingAuto = 0, msoEditingCorner = 1 }
    public enum MsoSegmentType { msoSegmentLine = 0 }
    public enum MsoHorizontalAnchor { msoAnchorCenter = 2 }
    public enum MsoVerticalAnchor { msoAnchorMiddle = 3 }
    public enum MsoShapeType { msoAutoShape = 1, msoGroup = 6, msoPicture = 13, msoPlaceholder = 14, msoTextBox = 17, msoTable = 19, msoFreeform = 5 }
    public enum MsoTextOrientation { msoTextOrientationHorizontal = 1 }
    public enum MsoZOrderCmd { msoBringToFront = 0, msoSendToBack = 1 }
    public enum MsoThemeColorSchemeIndex { msoThemeAccent1 = 5, msoThemeAccent2 = 6, msoThemeAccent3 = 7, msoThemeAccent4 = 8, msoThemeAccent5 = 9, msoThemeAccent6 = 10 }

    public interface IRibbonControl
    {
        string Id { get; }
    }

    public interface IRibbonUI
    {
        void InvalidateControl(string ControlID);
    }

    public interface IRibbonExtensibility
    {
        string GetCustomUI(string RibbonID);
    }

    public interface ICTPFactory
    {
        CustomTaskPane CreateCTP(string CTPAxID, string CTPTitle, object CTPParentWindow);
    }

    public interface ICustomTaskPaneConsumer
    {
        void CTPFactoryAvailable(ICTPFactory CTPFactoryInst);
    }

    public delegate void _CustomTaskPaneEvents_VisibleStateChangeEventHandler(CustomTaskPane CustomTaskPaneInst);

    /// <summary> A task pane beside a document window, holding the control made from the add-in's ProgId. </summary>
    public class CustomTaskPane
    {
        private bool visible;

        public CustomTaskPane(object contentControl, object window)
        {
            ContentControl = contentControl;
            Window = window;
        }

        public object ContentControl { get; private set; }
        public object Window { get; private set; }
        public bool IsDeleted { get; private set; }

        public event _CustomTaskPaneEvents_VisibleStateChangeEventHandler VisibleStateChange;

        public bool Visible
        {
            get { CheckDeleted(); return visible; }
            set
            {
                CheckDeleted();
                if (visible != value)
                {
                    visible = value;
                    VisibleStateChange?.Invoke(this);
                }
            }
        }

        public void Delete()
        {
            CheckDeleted();
            IsDeleted = true;
            (ContentControl as IDisposable)?.Dispose();
        }

        private void CheckDeleted()
        {
            if (IsDeleted)
            {
                throw new COMException("The task pane has been deleted", unchecked((int)0x800A01A8));
            }
        }
    }

    /// <summary> Creates task panes: the control is the class whose ProgId (or full name) is asked for. </summary>
    public class CTPFactory : ICTPFactory
    {
        public List<CustomTaskPane> Created { get; } = new List<CustomTaskPane>();

        public CustomTaskPane CreateCTP(string CTPAxID, string CTPTitle, object CTPParentWindow)
        {
            // Looks for the control among the types of assemblies already loaded, matched by full
            // name or by ProgId attribute, and ignores CTPTitle, whereas Office creates the
            // control through the COM registration of the ProgId and shows the title on the pane.
            Type type = AppDomain.CurrentDomain.GetAssemblies().SelectMany(TypesOf)
                .FirstOrDefault(t => t.FullName == CTPAxID || t.GetCustomAttributes(typeof(ProgIdAttribute), false).Cast<ProgIdAttribute>().Any(p => p.Value == CTPAxID));
            if (type == null)
            {
                throw new COMException("No class is registered as " + CTPAxID, unchecked((int)0x80040154));
            }
            CustomTaskPane pane = new CustomTaskPane(Activator.CreateInstance(type), CTPParentWindow);
            Created.Add(pane);
            return pane;
        }

        /// <summary> The assembly's types that load (the host finds the add-in's Connect this way too). </summary>
        public static IEnumerable<Type> TypesOf(System.Reflection.Assembly assembly)
        {
            try
            {
                return assembly.GetTypes();
            }
            catch (System.Reflection.ReflectionTypeLoadException ex)
            {
                return ex.Types.Where(t => t != null);
            }
        }
    }

    public class LanguageSettings
    {
        public int UILanguage { get; set; } = 1033;

        /// <summary>
        /// The id argument is ignored, so UILanguage (1033 unless set) comes back for every kind of
        /// language asked, whereas Office gives the language of the kind asked for, such as the
        /// install or help language.
        /// </summary>
        public int get_LanguageID(MsoAppLanguageID id)
        {
            return UILanguage;
        }
    }

    public class ThemeColor
    {
        public int RGB { get; set; }
    }

    /// <summary> The theme's accent colours, 1 to 6. </summary>
    public class ThemeColorScheme
    {
        private readonly Dictionary<MsoThemeColorSchemeIndex, ThemeColor> colors = new Dictionary<MsoThemeColorSchemeIndex, ThemeColor>
        {
            [MsoThemeColorSchemeIndex.msoThemeAccent1] = new ThemeColor { RGB = 0xC47244 },
            [MsoThemeColorSchemeIndex.msoThemeAccent2] = new ThemeColor { RGB = 0x317DED },
            [MsoThemeColorSchemeIndex.msoThemeAccent3] = new ThemeColor { RGB = 0xA5A5A5 },
            [MsoThemeColorSchemeIndex.msoThemeAccent4] = new ThemeColor { RGB = 0x00C0FF },
            [MsoThemeColorSchemeIndex.msoThemeAccent5] = new ThemeColor { RGB = 0xC69B5B },
            [MsoThemeColorSchemeIndex.msoThemeAccent6] = new ThemeColor { RGB = 0x47AD70 },
        };

        /// <summary>
        /// Every presentation gets these same six accent colours, and any other index throws
        /// KeyNotFoundException here, whereas an Office theme also holds its dark, light and
        /// hyperlink colours.
        /// </summary>
        public ThemeColor Colors(MsoThemeColorSchemeIndex index)
        {
            return colors[index];
        }
    }

    public class Font2
    {
        private readonly PowerPoint.Font font;

        internal Font2(PowerPoint.Font font)
        {
            this.font = font;
        }

        public string Name { get { return font.Name; } }
        public float Size { get { return font.Size; } }
    }

    public class TextRange2
    {
        internal TextRange2(PowerPoint.TextRange range)
        {
            Font = new Font2(range.Font);
        }

        public Font2 Font { get; private set; }
    }

    public class TextFrame2
    {
        private readonly PowerPoint.TextFrame frame;

        internal TextFrame2(PowerPoint.TextFrame frame)
        {
            this.frame = frame;
        }

        public TextRange2 TextRange { get { return new TextRange2(frame.TextRange); } }
    }

    public class GlowFormat
    {
        public PowerPoint.ColorFormat Color { get; } = new PowerPoint.ColorFormat();
        public float Radius { get; set; }
        public float Transparency { get; set; }
    }
}
