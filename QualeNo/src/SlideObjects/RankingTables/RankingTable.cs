/*
 * Builds and fills a two-column PowerPoint table that lists ranked poll responses, plus a
 * one-column companion table below it that shows a correct answer and a count. Create either
 * places a new 7-row table using default proportions of the slide or copies the position and size
 * of an existing shape. It styles the table borderless and transparent, makes or reuses the
 * companion table, then asks the polling slide to refresh results. Load wraps an existing table
 * found by name, and Recreate swaps the current table for a fresh copy. ShowResults and Clear both
 * go through UpdateTable, which writes the header, ranks, names and correct-answer lines.
 */
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using System;
using QualeNo.TWCharts;
using ValvoTia.TWQuestion.Models;
using TWClasses = QualeNo;


namespace QualeNo.SlideObjects.RankingTables
{
    class RankingTable : TWSlideObject
    {
        /// <summary>
        /// Both tables are found again on the slide by these names through FindShape, so renaming
        /// either shape detaches it from Load and from the constructor.
        /// </summary>
        internal const string RANKING_TABLE_SHAPE = "TPResults";
        internal const string CORRECT_TABLE_SHAPE = "TPKeywords";

        /// <summary>
        /// Companion table, looked up by name when this object is constructed; it stays null if no
        /// shape with that name exists at that moment, and UpdateTable skips it in that case.
        /// </summary>
        protected Microsoft.Office.Interop.PowerPoint.Shape correctTable;
        /*
        * Constructor
        */
        protected RankingTable(TWClasses.TWASlide myParent, Shape table)
        {
            parent = myParent;
            myShape = table;

            correctTable = myParent.FindShape(CORRECT_TABLE_SHAPE);
        }


        /*
         * Class Methods
         */
        public static RankingTable Create(TWClasses.TWASlide pollingSlide, Shape baseShape = null)
        {
            Shape shape;
            if (baseShape == null)
            {
                // Default geometry in slide points: a 960 by 540 slide gives left 48, width 384
                // and height 216.
                var left = TWClasses.ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideWidth * 0.05f;
                var width = TWClasses.ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideWidth * 0.4f;
                var height = TWClasses.ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideHeight * 0.4f;
                var top = TWChart.DEFAULT_CHART_TOP;
                // Seven rows by two columns: row 1 is the header, which leaves six rows for ranked
                // results.
                shape = pollingSlide.PPSlide.Shapes.AddTable(7, 2, left, top, width, height);
            }
            else
            {
                // Copying the geometry of baseShape is what lets Recreate put the new table
                // exactly where the old one was.
                shape = pollingSlide.PPSlide.Shapes.AddTable(7, 2, baseShape.Left, baseShape.Top, baseShape.Width, baseShape.Height);
            }
            shape.Name = RANKING_TABLE_SHAPE;

            // Sent to the back so other shapes on the slide draw over the table.
            shape.ZOrder(MsoZOrderCmd.msoSendToBack);

            Table table = shape.Table;
            for (int i = 1; i <= 7; i++)
            {
                // Only the header row is set bold here; later rows keep the new table's own bold
                // setting.
                if (i == 1)
                {
                    table.Cell(i, 1).Shape.TextFrame.TextRange.Font.Bold = MsoTriState.msoTrue;
                    table.Cell(i, 2).Shape.TextFrame.TextRange.Font.Bold = MsoTriState.msoTrue;
                }
                table.Cell(i, 1).Shape.TextFrame.TextRange.Text = "";
                table.Cell(i, 1).Shape.TextFrame.TextRange.Font.Color.SchemeColor = PpColorSchemeIndex.ppTitle;
                table.Cell(i, 1).Shape.TextFrame.TextRange.ParagraphFormat.Alignment = PpParagraphAlignment.ppAlignCenter;
                table.Cell(i, 1).Shape.Fill.Visible = MsoTriState.msoFalse;

                table.Cell(i, 2).Shape.TextFrame.TextRange.Text = "";
                table.Cell(i, 2).Shape.TextFrame.TextRange.Font.Color.SchemeColor = PpColorSchemeIndex.ppTitle;
                table.Cell(i, 2).Shape.TextFrame.TextRange.Font.Color.SchemeColor = PpColorSchemeIndex.ppTitle;

                table.Cell(i, 2).Shape.Fill.Visible = MsoTriState.msoFalse;

                // Fully transparent borders on all four sides make the table read as plain text
                // rather than a grid.
                table.Rows[i].Cells.Borders[PpBorderType.ppBorderBottom].Transparency = 1.0f;
                table.Rows[i].Cells.Borders[PpBorderType.ppBorderLeft].Transparency = 1.0f;
                table.Rows[i].Cells.Borders[PpBorderType.ppBorderTop].Transparency = 1.0f;
                table.Rows[i].Cells.Borders[PpBorderType.ppBorderRight].Transparency = 1.0f;

            }
            // Columns split 25/75, so a 384-point table gets a 96-point rank column and a
            // 288-point name column.
            table.Columns[1].Width = (float)(shape.Width * 0.25f);
            table.Columns[2].Width = (float)(shape.Width * 0.75f);

            RankingTable result = new RankingTable(pollingSlide, shape);

            // An existing companion table is reused rather than duplicated, and its position is
            // only set when it is newly made.
            Microsoft.Office.Interop.PowerPoint.Shape newShape = pollingSlide.FindShape(RankingTable.CORRECT_TABLE_SHAPE);
            if (newShape == null)
            {
                // Placed below the ranking table with a gap of 10% of that table's height, and
                // given 2/7 of its height so its two rows match the seven ranking rows; a
                // 280-point table gives a gap of 28 and a height of 80.
                newShape = pollingSlide.PPSlide.Shapes.AddTable(2, 1, shape.Left, shape.Top + shape.Height + ((float)shape.Height * 0.1f), shape.Width, ((float)shape.Height * 2 / 7));
            }
            newShape.Name = RankingTable.CORRECT_TABLE_SHAPE;
            newShape.ZOrder(MsoZOrderCmd.msoSendToBack);

            Table table2 = newShape.Table;
            for (int i = 1; i <= 2; i++)
            {
                table2.Cell(i, 1).Shape.TextFrame.TextRange.Font.Bold = Microsoft.Office.Core.MsoTriState.msoFalse;
                table2.Cell(i, 1).Shape.TextFrame.TextRange.Text = "";
                table2.Cell(i, 1).Shape.TextFrame.TextRange.Font.Color.SchemeColor = PpColorSchemeIndex.ppTitle;
                table2.Cell(i, 1).Shape.TextFrame.TextRange.ParagraphFormat.Alignment = PpParagraphAlignment.ppAlignLeft;
                table2.Cell(i, 1).Shape.Fill.Visible = MsoTriState.msoFalse;
                table2.Rows[i].Cells.Borders[PpBorderType.ppBorderBottom].Transparency = 1.0f;
                table2.Rows[i].Cells.Borders[PpBorderType.ppBorderLeft].Transparency = 1.0f;
                table2.Rows[i].Cells.Borders[PpBorderType.ppBorderTop].Transparency = 1.0f;
                table2.Rows[i].Cells.Borders[PpBorderType.ppBorderRight].Transparency = 1.0f;

            }


            // Refreshing only after both tables exist lets the slide fill them with current
            // results.
            pollingSlide.PollingSlide.RefreshResults();

            return result;
        }

        /// <summary>
        /// The old shape is renamed first so FindShape cannot return it in place of the new table.
        /// The new table copies its geometry, this object adopts the new shape, and only then is
        /// the old one deleted.
        /// </summary>
        internal void Recreate()
        {
            Microsoft.Office.Interop.PowerPoint.Shape oldShape = myShape;
            oldShape.Name = "OldShape";
            RankingTable newTable = Create(parent, oldShape);
            myShape = newTable.myShape;
            oldShape.Delete();
        }

        /// <summary>
        /// Returns null when the slide has no ranking table shape.
        /// </summary>
        public static RankingTable Load(PollingSlide myParent)
        {
            Shape shape = myParent.FindShape(RANKING_TABLE_SHAPE);
            if (shape != null)
            {
                return new RankingTable(myParent, shape);
            }
            return null;
        }
        /*
         * Properties
         */
        public virtual Boolean IsAnimated
        {
            get
            {
                return true;
            }
        }

        /*
         * Public methods
         */

        public void ShowResults(TWResults results)
        {
            UpdateTable(results);
        }

        /// <summary>
        /// This shape's main-sequence effects are removed before one entrance effect is added that
        /// runs with the previous effect, so repeated calls do not stack effects.
        /// </summary>
        public override void SetAnimations()
        {
            ClearAnimations();
            PollingSlide pollSlide = (PollingSlide)parent;
            AddAppearAnimation(MsoAnimEffect.msoAnimEffectAppear, false);
        }

        /// <summary>
        /// AddAppearAnimation calls this after appending the effect. The effect gets a 0.5-second
        /// delay and moves right after the polling shape's first entrance effect, or to the start
        /// of the sequence when that shape has none.
        /// </summary>
        public override void PositionAnimationEffect(Effect myEffect)
        {
            PollingSlide pollSlide = (PollingSlide)parent;
            Effect effect = FindEffect(TWPolling.POLLING_SHAPE, MsoTriState.msoFalse, false);
            myEffect.Timing.TriggerDelayTime = 0.5f;
            if (effect != null)
            {
                myEffect.MoveAfter(effect);
            } else
            {
                myEffect.MoveTo(1);
            }
            


        }

        /*
         * Internal methods
         */
        internal void Clear()
        {
            // Passes UpdateTable a freshly constructed TWResults, so the header is rewritten and
            // the rows show whatever that default object yields.
            TWResults results = new TWResults();
            UpdateTable(results);
        }

        /*
         * Protected methods
         */
        protected virtual void UpdateTable(TWResults results)
        {
            // Row i (from 2) shows result i-2, and its rank is i-1 plus results.offset, so with
            // offset 6 row 2 reads 7. Rows past the result count are blanked, and so is every row
            // when Defaults is set.
            int i = 0;
            Table table = myShape.Table;
            table.Cell(1, 1).Shape.TextFrame.TextRange.Text = Translations.Rank;
            table.Cell(1, 2).Shape.TextFrame.TextRange.Text = Translations.Responses;
            for (i = 2; i < table.Rows.Count + 1; i++)
            {
                if (results.results.Count > i - 2 && !results.Defaults)
                {
                    table.Cell(i, 1).Shape.TextFrame.TextRange.Text = (i - 1 + results.offset).ToString();
                    string name = results.results[i - 2].name;
                    // Names longer than 14 characters keep their first 12 plus an ellipsis, so a
                    // 20-character name becomes 15 characters.
                    if (name.Length > 14)
                        name = name.Substring(0, 12) + "...";
                    table.Cell(i, 2).Shape.TextFrame.TextRange.Text = name;
                }
                else
                {
                    table.Cell(i, 1).Shape.TextFrame.TextRange.Text = "";
                    table.Cell(i, 2).Shape.TextFrame.TextRange.Text = "";
                }
            }

            // HasTable guards against a shape that has the companion name but is not a table.
            if (correctTable != null && correctTable.HasTable == MsoTriState.msoTrue)
            {
                var ctable = correctTable.Table;
                // Both lines are blanked when there is no correct text.
                if (String.IsNullOrEmpty(results.correctText))
                {
                    ctable.Cell(1, 1).Shape.TextFrame.TextRange.Text = String.Empty;
                    ctable.Cell(2, 1).Shape.TextFrame.TextRange.Text = String.Empty;
                }
                else
                {
                    var r1 = ctable.Cell(1, 1).Shape.TextFrame.TextRange;
                    r1.Font.Bold = MsoTriState.msoTrue;
                    // The label always shows, and the answer text is appended only for final
                    // results. The whole range is made bold first, then the characters after the
                    // label are unbolded, so only the label stays bold.
                    r1.Text = results.correctLabel + (results.FinalResults ? results.correctText : string.Empty);
                    r1.Characters(results.correctLabel.Length + 1, results.correctText.Length).Font.Bold = Microsoft.Office.Core.MsoTriState.msoFalse;
                    var r2 = ctable.Cell(2, 1).Shape.TextFrame.TextRange;
                    r2.Font.Bold = MsoTriState.msoTrue;
                    r2.Text = results.correctCountLabel + (results.FinalResults ? results.correctCountText : string.Empty);
                    r2.Characters(results.correctCountLabel.Length + 1, results.correctCountText.Length).Font.Bold = Microsoft.Office.Core.MsoTriState.msoFalse;
                }
            }
        }

    }
}
