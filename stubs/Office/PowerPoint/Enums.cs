// Stand-in for the enums of Microsoft.Office.Interop.PowerPoint that the add-in uses.
namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary>
    /// Each enum lists only some of the members of the PowerPoint enum it imitates; the others have
    /// no name here.
    /// </summary>
    public enum MsoAnimEffect { msoAnimEffectAppear = 1, msoAnimEffectFlashBulb = 55, msoAnimEffectGrowShrink = 59, msoAnimEffectBoldFlash = 63, msoAnimEffectWave = 111, msoAnimEffectTransparency = 62 }
    public enum MsoAnimProperty { msoAnimOpacity = 9 }
    public enum MsoAnimTriggerType { msoAnimTriggerOnPageClick = 1, msoAnimTriggerWithPrevious = 2, msoAnimTriggerAfterPrevious = 3, msoAnimTriggerOnShapeClick = 4 }
    public enum MsoAnimType { msoAnimTypeScale = 3, msoAnimTypeSet = 6 }
    public enum MsoAnimateByLevel { msoAnimateLevelNone = 0 }
    public enum PpAutoSize { ppAutoSizeNone = 0, ppAutoSizeShapeToFitText = 1 }
    public enum PpBorderType { ppBorderTop = 1, ppBorderLeft = 2, ppBorderBottom = 3, ppBorderRight = 4 }
    public enum PpBulletType { ppBulletNone = 0, ppBulletUnnumbered = 1, ppBulletNumbered = 2 }
    public enum PpColorSchemeIndex { ppForeground = 2, ppTitle = 4, ppFill = 6 }
    public enum PpExportMode { ppScaleXY = 2 }
    public enum PpNumberedBulletStyle { ppBulletAlphaUCPeriod = 1 }
    public enum PpParagraphAlignment { ppAlignLeft = 1, ppAlignCenter = 2 }
    public enum PpSelectionType { ppSelectionNone = 0, ppSelectionSlides = 1, ppSelectionShapes = 2, ppSelectionText = 3 }
    public enum PpShapeFormat { ppShapeFormatJPG = 1, ppShapeFormatPNG = 2 }
    public enum PpSlideLayout { ppLayoutText = 2 }
    public enum PpSlideShowState { ppSlideShowRunning = 1, ppSlideShowPaused = 2, ppSlideShowBlackScreen = 3, ppSlideShowDone = 5 }
}
