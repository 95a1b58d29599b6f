/*
 * Shared base for results slides, holding the chart, the tag key naming the source question, and
 * the selection handling that redraws the chart after the user resizes it. LoadSlide dispatches on
 * the slide-type tag. HandleWindowSelectionChange keeps the current selection in
 * ControlModule.LastSelection and flushes the earlier record through ProcessLastSelectionData when
 * shapes leave the selection. Subclasses supply ShowResults, which resizing and colour-scheme
 * changes call with null so the subclass finds the results itself.
 */
using System;
using System.Drawing;
using System.Collections.Generic;

using PP = Microsoft.Office.Interop.PowerPoint;

using NLog;
using ValvoTia;
using ValvoTia.Results;
using ValvoTia.TWQuestion.Models;
using NorlaLio;

using QualeNo.TaskPane;
using QualeNo.TWCharts;
using QualeNo.Utilities;

using Newtonsoft.Json;

namespace QualeNo.Slides
{
    internal abstract class ResultsSlide : TWASlide, IChartSlide
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Carries only the ID of the source polling slide.
        /// </summary>
        internal class ResultsOptions
        {
            public string primarySource;
            public ResultsOptions(string slideId)
            {
                primarySource = slideId;
            }
        }
        internal TWChart chart;
        /// <summary>
        /// Tag key under which a results slide stores the ID of its source question.
        /// </summary>
        public const string SOURCE_TAG = "SourceGUID";

        #region Overidden Members

        public abstract TWAPollingType PollingType { get; }
        public abstract ChartValueFormat ChartValue { get; }
        public abstract bool Uses(SortedList<string, string> slideIds);
        public abstract bool Uses(string slideId);
        public abstract void ShowResults(TWResults results);

        #endregion

        /// <summary>
        /// Only MultiChoiceResultSlide is recognised; any other or unparsable tag value gives null.
        /// </summary>
        public static ResultsSlide LoadSlide(PP.Slide slide)
        {
            ResultsSlide result = null;
            TPSlideType type = TPSlideType.MultiChoiceResultSlide;

            if (Enum.TryParse(slide.Tags[TWASlide.SLIDE_TYPE_TAG], out type))
            {
                if (type == TPSlideType.MultiChoiceResultSlide)
                {
                    result = MultipleChoiceResultSlide.LoadSlide(slide);
                }
            }

            if (result != null)
                result.chart = TWChart.LoadChart(result);

            return result;
        }

        public override void HandleWindowSelectionChange(PP.Selection sel)
        {
            // If it is part of my shapes, then I need to set it so that we know
            // it JUST CHANGED.
            ControlModule.LastSelectionData newSel = null;
            // A record left by another slide is processed by that slide and dropped first, so the
            // comparisons below only ever see this slide's shapes.
            if ((ControlModule.LastSelection != null) && (ControlModule.LastSelection.SelectedSlide != this))
            {
                ControlModule.LastSelection.SelectedSlide.ProcessLastSelectionData(ControlModule.LastSelection, true);
                ControlModule.LastSelection = null;
            }

            if (sel != null)
            {
                // Only shape or text selections are tracked; any other kind leaves newSel null.
                if ((sel.Type == PP.PpSelectionType.ppSelectionShapes) || (sel.Type == PP.PpSelectionType.ppSelectionText))
                {
                    newSel = new ControlModule.LastSelectionData();
                    newSel.SelectedSlide = this;

                    for (int i = 1; i <= sel.ShapeRange.Count; i++)
                    {
                        newSel.ShapeNames.Add(sel.ShapeRange[i].Name);

                        // Position and size are kept only when a single shape is selected;
                        // ProcessLastSelectionData later compares this size to detect a resize.
                        if (sel.ShapeRange.Count == 1)
                        {
                            newSel.ShapeLocation = new PointF(sel.ShapeRange[i].Left, sel.ShapeRange[i].Top);
                            newSel.ShapeSize = new PointF(sel.ShapeRange[i].Width, sel.ShapeRange[i].Height);
                        }
                    }
                }
            }

            // Nothing is tracked now, so the pending record is processed, the settings pane
            // refreshed and the record dropped.
            if (newSel == null)
            {
                ProcessLastSelectionData(ControlModule.LastSelection, true);
                TaskPaneModule.SettingsPane.UpdatePanel();
                ControlModule.LastSelection = null;
            }
            else if (ControlModule.LastSelection != null)
            {
                // Names still selected are removed from the old record; if any remain, those
                // shapes were deselected, so the old record is processed. For example, old
                // {TPChart, TPQuestion} and new {TPQuestion} leaves TPChart, which triggers the
                // check.
                foreach (var shopName in newSel.ShapeNames)
                {
                    if (ControlModule.LastSelection.ShapeNames.Contains(shopName))
                        ControlModule.LastSelection.ShapeNames.Remove(shopName);
                }
                if (ControlModule.LastSelection.ShapeNames.Count > 0)
                {
                    ProcessLastSelectionData(ControlModule.LastSelection, true);
                    TaskPaneModule.SettingsPane.UpdatePanel();
                }
            }
            // The new record replaces the old one in every case, including null.
            ControlModule.LastSelection = newSel;
        }

        /// <summary>
        /// Works from ControlModule.LastSelection, not from sel. If the selection is just the chart
        /// and its stored size differs from the current one, say 576 by 405 stored against 600 by
        /// 405 now, the results are redrawn and the new size stored so the same size does not
        /// redraw again.
        /// </summary>
        public override void ProcessLastSelectionData(ControlModule.LastSelectionData sel, bool selectionChanged)
        {
            // Currently the only thing going on here is resizing... we do not need to track name changes.
            // And if we are not changing WINDOW focus we do not need to track positioning...
            // so this is straight forward.
            if ((ControlModule.LastSelection != null) && (ControlModule.LastSelection.ShapeNames[0] == "TPChart")
                && (ControlModule.LastSelection.ShapeNames.Count == 1))
            {
                var shape = FindShape("TPChart");
                if (ControlModule.LastSelection.ShapeSize != new PointF(shape.Width, shape.Height))
                {
                    ShowResults(null);
                    ControlModule.LastSelection.ShapeSize = new PointF(shape.Width, shape.Height);
                }
            }
        }

        internal override void HandleColorSchemeChanged()
        {
            base.HandleColorSchemeChanged();
            // Redraws the chart so it picks up the new theme colours.
            ShowResults(null);
        }

        #region Helpers

        /// <summary>
        /// On a 960 by 540 point slide this gives left 96, width 768 and height 405, with top fixed
        /// at DEFAULT_CHART_TOP; the TPChart name is what ProcessLastSelectionData looks up.
        /// </summary>
        protected static PP.Shape InsertNewChartShape(PP.Slide slide)
        {
            var left = ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideWidth * 0.10F;
            var width = ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideWidth * 0.80F;
            var height = ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideHeight * 0.75F;

            var top = TWChart.DEFAULT_CHART_TOP;

            var chart = slide.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle, left, top, width, height);
            chart.Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse;
            chart.Name = "TPChart";

            // Force to back and make sure any selection will also grab the shape
            chart.ZOrder(Microsoft.Office.Core.MsoZOrderCmd.msoSendToBack);

            return chart;
        }

        /// <summary>
        /// Returns the slide theme's six accent colours in order from accent 1 to 6, each passed
        /// through PPConvience.FixColor before Color.FromArgb.
        /// </summary>
        protected List<Color> GetSchemeColors()
        {
            Color c1 = Color.FromArgb(PPConvience.FixColor(_slide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent1).RGB));
            Color c2 = Color.FromArgb(PPConvience.FixColor(_slide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent2).RGB));
            Color c3 = Color.FromArgb(PPConvience.FixColor(_slide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent3).RGB));
            Color c4 = Color.FromArgb(PPConvience.FixColor(_slide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent4).RGB));
            Color c5 = Color.FromArgb(PPConvience.FixColor(_slide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent5).RGB));
            Color c6 = Color.FromArgb(PPConvience.FixColor(_slide.ThemeColorScheme.Colors(Microsoft.Office.Core.MsoThemeColorSchemeIndex.msoThemeAccent6).RGB));

            List<Color> scheme = new List<Color>() { c1, c2, c3, c4, c5, c6 };
            return scheme;
        }

        #endregion
    }
}
