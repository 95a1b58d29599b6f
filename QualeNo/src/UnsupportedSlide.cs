/*
 * Wraps a slide with a caller-given slide type and no question data. It reports the label
 * "Unsupported" and does nothing on window or last-selection changes.
 */
namespace QualeNo {
    using QualeNo.Slides;
    using Microsoft.Office.Interop.PowerPoint;
    using QualeNo.Utilities;

    internal class UnsupportedSlide : TWASlide {
        /// <summary>
        /// Reads no tags; the type comes from the caller.
        /// </summary>
        public static UnsupportedSlide LoadSlide(Slide slide, TPSlideType type) {
            return new UnsupportedSlide { _slide = slide, _slideType = type };
        }

        public override string SlideTypeText {
            get {
                return "Unsupported";
            }
        }

        public override void HandleWindowSelectionChange(Selection sel) {
        }

        public override void ProcessLastSelectionData(ControlModule.LastSelectionData sel, bool selectionChanged) {

        }
    }
}
