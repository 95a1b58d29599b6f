/*
 * Sorts the slides of a presentation by how well they convert. For each slide, a TPSlideConverter
 * is built from its TYPE tag. Convertible slides are analyzed and repaired, and every slide that
 * gets a converter lands in one of four buckets while its reported issue messages are tallied.
 * NeedsAnalysis decides from the TPVERSION presentation tag whether this pass applies at all. The
 * nested TPShapes and TPTags tables hold the shape and tag names the slide converters inspect and
 * turn into ConversionIssue warnings. TPChartTypeConverter maps stored chart-type strings to
 * TWChartType.
 */
using static BelriDex.Dialogs.MessageBoxWindow;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using NorlaLio;
using ValvoTia;

namespace QualeNo.Utilities.Conversion
{
    /// <summary>
    /// Instance state accumulates: AnalyzeAndRepair appends to the buckets and tallies without
    /// clearing them, so running it twice on one instance counts every slide twice.
    /// </summary>
    class TPConverter
    {
        /// <summary>
        /// Convertible slides whose analysis returned an empty issue list.
        /// </summary>
        public List<TPSlideConverter> FullyConvertibleSlides = new List<TPSlideConverter>();
        /// <summary>
        /// Slides rejected by the factory with a preset issue, plus slides that Analyze marked
        /// non-convertible because they carry the picture-slide tag.
        /// </summary>
        public List<TPSlideConverter> NonconvertableSlides = new List<TPSlideConverter>();
        /// <summary>
        /// Convertible slides whose issues are all LOW severity.
        /// </summary>
        public List<TPSlideConverter> ConvertableWithMinor = new List<TPSlideConverter>();
        /// <summary>
        /// Convertible slides with at least one HIGH severity issue.
        /// </summary>
        public List<TPSlideConverter> ConvertableWithMajor = new List<TPSlideConverter>();
        /// <summary>
        /// Occurrence count per issue message across all slides, sorted by message text. It is
        /// keyed by text alone, so two issues with the same message but different severities share
        /// one entry.
        /// </summary>
        public SortedList<string, int> Issues = new SortedList<string, int>();
        /// <summary>
        /// Each distinct message appears once, added the first time it is seen with LOW severity.
        /// </summary>
        public List<string> MinorIssues = new List<string>();
        /// <summary>
        /// Each distinct message appears once, added the first time it is seen with any severity
        /// other than LOW.
        /// </summary>
        public List<string> MajorIssues = new List<string>();
        /// <summary>
        /// The presentation last passed to AnalyzeAndRepair.
        /// </summary>
        public Presentation presentation;

        /// <summary>
        /// Returns true only for TPVERSION values "5" through "8", recording an analytics event
        /// first. "2008" shows a not-convertible dialog and returns false, and any other value
        /// returns false without a message.
        /// </summary>
        public static bool NeedsAnalysis(Presentation source)
        {
            bool needsAnalysis = false;
            // The comparisons below are exact string matches, so for example "8.0" or " 8" would
            // fall through to false.
            string version = source.Tags["TPVERSION"].ToString();
            if (version == "8" || version == "7" || version == "6" || version == "5")
            {
                TWAnalytics.OpenedDraleZaPresentation();
                needsAnalysis = true;
            }
            else if (version == "2008")
            {
                PromptData.Create(
                    Translations.NotConvertable,
                    Translations.TP2008ConversionError).ShowDialog();
            }

            return needsAnalysis;
        }

        /// <summary>
        /// One warning: the user-facing message text and its severity. Callers treat the message
        /// text as the issue's identity when counting.
        /// </summary>
        public class ConversionIssue
        {
            public string message;
            /// <summary>
            /// The LOW default is always overwritten, because the only constructor assigns
            /// severity.
            /// </summary>
            public Severity severity = Severity.LOW;

            public ConversionIssue(Severity severity, string text)
            {
                this.severity = severity;
                this.message = text;
            }
        }

        public static SortedList<string, string> UsedIds = new SortedList<string, string>();
        /// <summary>
        /// Walks every slide in order and builds a converter for it. Convertible slides are
        /// analyzed, repaired and bucketed by the worst severity found. Slides rejected at creation
        /// contribute their single preset Issue to the tallies.
        /// </summary>
        public void AnalyzeAndRepair(Presentation source)
        {
            presentation = source;
            foreach (Slide slide in presentation.Slides)
            {
                // The factory returns null for slides with a blank TYPE tag or of voting type;
                // such slides are skipped and land in no bucket.
                TPSlideConverter converter = TPSlideConverter.CreateSlideConverter(slide);
                if (converter != null)
                {
                    // Only converters that passed creation are analyzed; rejected ones are never
                    // run through AnalyzeAndRepair.
                    if (converter.IsConvertable)
                    {
                        List<TPConverter.ConversionIssue> issueList = converter.AnalyzeAndRepair();
                        foreach (TPConverter.ConversionIssue issue in issueList)
                        {
                            // Counting example: if two slides both report the same bullets
                            // message, Issues holds that message with count 2, and MinorIssues
                            // lists it once.
                            if (Issues.ContainsKey(issue.message))
                            {
                                Issues[issue.message] += 1;
                            }
                            else
                            {
                                Issues.Add(issue.message, 1);
                                // Severity is fixed on first occurrence: a later issue with the
                                // same text but another severity only bumps the count and stays in
                                // the list chosen first.
                                if (issue.severity == Severity.LOW)
                                {
                                    MinorIssues.Add(issue.message);
                                }
                                else
                                {
                                    MajorIssues.Add(issue.message);
                                }
                            }
                        }
                        // Checked again because Analyze sets IsConvertable to false when the slide
                        // carries the ISPICTURESLIDE tag. Such a slide still has its issues
                        // tallied above but goes to NonconvertableSlides.
                        if (converter.IsConvertable)
                        {
                            // Bucket example: issues [LOW, HIGH] go to major, [LOW, LOW] to minor,
                            // and an empty list to fully convertible.
                            if (issueList.Any(i => i.severity == Severity.HIGH))
                            {
                                ConvertableWithMajor.Add(converter);
                            }
                            else if (issueList.Count > 0)
                            {
                                ConvertableWithMinor.Add(converter);
                            }
                            else
                            {
                                FullyConvertibleSlides.Add(converter);
                            }
                        }
                        else
                        {
                            NonconvertableSlides.Add(converter);
                        }
                    }
                    else
                    {
                        // Issue is non-null here, since the private constructor clears
                        // IsConvertable only when it is given an issue.
                        NonconvertableSlides.Add(converter);
                        if (Issues.ContainsKey(converter.Issue.message))
                        {
                            Issues[converter.Issue.message] += 1;
                        }
                        else
                        {
                            Issues.Add(converter.Issue.message, 1);
                            if (converter.Issue.severity == Severity.LOW)
                            {
                                MinorIssues.Add(converter.Issue.message);
                            }
                            else
                            {
                                MajorIssues.Add(converter.Issue.message);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The values are explicit. AnalyzeAndRepair treats any severity other than LOW as major.
        /// </summary>
        public enum Severity
        {
            HIGH = 0, LOW = 1
        }

        /// <summary>
        /// Name tables for special shapes on a slide, grouped as supported, unsupported and
        /// removed, plus the warnings the unsupported ones raise.
        /// </summary>
        public static class TPShapes
        {
            /// <summary>
            /// These arrays can list constants declared further down because const fields are
            /// compile-time values and do not depend on initialization order.
            /// </summary>
            public static string[] supported = new string[] { TPQuestionShape, TPAnswersShape, TPAnswers, TPQuestion, TPResults, TPChart, CAI,
                TPCountdown, WordCloud };
            public static string[] unsupported = new string[] { TPGrid, TPResponseCounter, TPPrompt, TPStat, ResponseGrid, NonResponseGrid };
            public static string[] removed = new string[] { Countdown, TPCountdownTrigger, TPPolling, TPKeywords, TPPercentages };

            public const string TPAnswers = "TPAnswers";
            public const string TPQuestion = "TPQuestion";
            public const string TPAnswersShape = "TPAnswersShape";
            public const string TPQuestionShape = "TPQuestionShape";
            public const string TPResults = "TPResults";
            public const string TPChart = "TPChart";
            public const string CAI = "CAI";
            public const string TPCountdown = "TPCountdown";
            public const string WordCloud = "TPWordCloud";

            public const string TPGrid = "TPGrid";
            public const string TPResponseCounter = "TPResponseCounter";
            public const string TPPrompt = "TPPrompt";
            public const string TPStat = "TPStat";
            public const string ResponseGrid = "ResponseGrid";
            public const string NonResponseGrid = "NonResponseGrid";

            public const string Countdown = "Countdown";
            public const string TPCountdownTrigger = "TPCountdownTrigger";
            public const string TPPolling = "TPPolling";
            public const string TPKeywords = "TPKeywords";
            public const string TPPercentages = "TPPercentages";

            /// <summary>
            /// Listed in none of the arrays, so Contains returns false for it.
            /// </summary>
            public const string TPLeaderBoardTable = "TPLeaderBoardTable";

            /// <summary>
            /// Maps an unsupported shape name to a LOW warning. Several grid names share one
            /// message.
            /// </summary>
            public static ConversionIssue WarningText(string shapeName)
            {
                ConversionIssue issue = null;
                switch (shapeName)
                {
                    case TPGrid:
                    case ResponseGrid:
                    case NonResponseGrid:
                        issue = new ConversionIssue(Severity.LOW, ConversionText.ResponseGrids);
                        break;
                    case TPResponseCounter:
                        issue = new ConversionIssue(Severity.LOW, ConversionText.ResponseCounters);
                        break;
                    case TPPrompt:
                        issue = new ConversionIssue(Severity.LOW, ConversionText.AnswerPrompts);
                        break;
                    case TPStat:
                        issue = new ConversionIssue(Severity.LOW, ConversionText.StatObjects);
                        break;
                }
                // Some stat objects have a suffix for id' which affects the name
                if(shapeName.StartsWith(TPStat))
                {
                    // Replaces the switch result for any name with the TPStat prefix, such as
                    // "TPStat3". For plain "TPStat" the outcome is the same.
                    issue = new ConversionIssue(Severity.LOW, ConversionText.StatObjects);
                }

                // Null for supported, removed or unrecognized names.
                return issue;
            }
            /// <summary>
            /// Matching is exact, so a suffixed name like "TPStat2" is not found here even though
            /// WarningText still warns for it.
            /// </summary>
            public static bool Contains(string shapeName)
            {
                bool found = false;
                if (supported.Contains(shapeName) || unsupported.Contains(shapeName) || removed.Contains(shapeName))
                {
                    found = true;
                }
                return found;
            }
        }

        /// <summary>
        /// Name tables for slide and presentation tags, grouped by how conversion treats them, plus
        /// the warnings some tags raise.
        /// </summary>
        public static class TPTags
        {
            public static string[] supported = new string[] { NumberFormatTag, LabelFormatTag, LiveChartingTag,
                TPCountdownSecondsTag, IsReadOnlyTag, AutoOpenPollTag, ZerobasedTag, ColorTypeTag };
            public static string[] unsupported = new string[] { BranchesTag, CountdownSoundTag, TPStandardsTag };
            public static string[] removed = new string[] { ReadOnlyShapeCountTag, ReadOnlyShapesTag, NumResponsesTag, PriorityRankingTag,
            BulletTypeTag, KeywordsTag, ResultsTag, ChartTypeTag, ChartDimensionsTag, ChartFormatTag, GridTag, AutoFormatChartTag, AutoAdvanceSlideTag,
                IsCAITag, IsStatTag, DefinedColorsTag, RGBColorsTag, TextColorTag, CountdownSecondsTag, TPCountdownSoundTag, AnimatedImageTag,
            AnimationTag, AnimationSpeedTag, HasResultsTag};
            /// <summary>
            /// These count as known for Contains, alongside supported, unsupported and removed.
            /// </summary>
            public static string[] specials = new string[] { TypeTag, TPQuestionXMLTag };
            /// <summary>
            /// Presentation-level tags; Contains does not consult this array.
            /// </summary>
            public static string[] presentation = new string[] { TPVersionTag, TPFullVersionTag, PPTVersionTag, TPOSTag, TPLastSaveVersion, PresentationGuidTag, WasPolledTag };
            

            public const string NumberFormatTag = "NUMBERFORMAT";
            public const string LabelFormatTag = "LABELFORMAT";
            public const string LiveChartingTag = "LIVECHARTING";
            public const string TPQuestionXMLTag = "TPQUESTIONXML";
            public const string SlideTypeTag = "SLIDETYPE";
            public const string SlideGUIDTag = "SLIDEGUID";
            public const string TPCountdownSecondsTag = "TPCOUNTDOWNSECONDS";
            public const string IsReadOnlyTag = "ISREADONLY";
            public const string AutoOpenPollTag = "AUTOOPENPOLL";
            public const string ZerobasedTag = "ZEROBASED";
            public const string ColorTypeTag = "COLORTYPE";
            public const string BranchesTag = "BRANCHES";
            public const string CountdownSoundTag = "COUNTDOWNSOUND";
            public const string TPStandardsTag = "TPSTANDARDS";

            public const string ReadOnlyShapeCountTag = "READONLYSHAPECOUNT";
            public const string ReadOnlyShapesTag = "READONLYSHAPES";
            public const string NumResponsesTag = "NUMRESPONSES";
            public const string PriorityRankingTag = "PRIORITYRANKING";
            public const string BulletTypeTag = "BULLETTYPE";
            public const string KeywordsTag = "KEYWORDS";
            public const string ResultsTag = "RESULTS";
            public const string ChartTypeTag = "CHARTTYPE";
            public const string ChartDimensionsTag = "CHARTDIMENSIONS";
            public const string ChartFormatTag = "CHARTFORMAT";
            public const string GridTag = "GRIDTYPE";
            public const string AutoFormatChartTag = "AUTOFORMATCHART";
            public const string AutoAdvanceSlideTag = "AUTOADVANCESLIDE";
            public const string IsCAITag = "ISCAI";
            public const string IsStatTag = "ISSTAT";
            public const string DefinedColorsTag = "DEFINEDCOLORS";
            public const string RGBColorsTag = "RGBCOLORS";
            public const string TextColorTag = "TEXTCOLOR";
            public const string CountdownSecondsTag = "COUNTDOWNSECONDS";
            public const string TPCountdownSoundTag = "TPCOUNTDOWNSOUND";
            public const string AnimationTag = "ANIMATION";
            public const string AnimationSpeedTag = "ANIMATIONSPEED";
            public const string AnimatedImageTag = "ANIMATEDIMAGE";
            public const string HasResultsTag = "HASRESULTS";

            public const string TypeTag = "TYPE";
            public const string PrimaryGUIDTag = "PRIMARYGUID";
            public const string SecondaryGUIDTag = "SECONDARYGUID";

            /// <summary>
            /// Listed in no array, so Contains returns false for it. WarningText still turns it
            /// into a HIGH issue, and Analyze marks the slide non-convertible when it is present.
            /// </summary>
            public const string IsPictureSlideTag = "ISPICTURESLIDE";

            public const string TPVersionTag = "TPVERSION";
            public const string TPFullVersionTag = "TPVULLVERSION";
            public const string PPTVersionTag = "PPTVERSION";
            public const string TPOSTag = "TPOS";
            public const string TPLastSaveVersion = "TPLASTSAVEVERSION";
            public const string PresentationGuidTag = "TPPRESENTATIONGUID";
            public const string WasPolledTag = "WASPOLLED";

            /// <summary>
            /// Returns the warning for a tag, or null. The first switch warns on the tag's mere
            /// presence; the second depends on its value.
            /// </summary>
            public static ConversionIssue WarningText(string tagName, string value)
            {
                ConversionIssue issue = null;
                switch (tagName)
                {
                    case BranchesTag:
                        issue = new ConversionIssue(Severity.HIGH, ConversionText.ConditionalBranching);
                        break;
                    case CountdownSoundTag:
                        issue = new ConversionIssue(Severity.LOW, ConversionText.CountdownSounds);
                        break;
                    case TPStandardsTag:
                        issue = new ConversionIssue(Severity.LOW, ConversionText.Standards);
                        break;
                    case IsPictureSlideTag:
                        issue = new ConversionIssue(Severity.HIGH, ConversionText.PictureSlide);
                        break;
                }
                // The two switches cover disjoint names, so at most one issue is produced. Values
                // are compared after upper-casing: ("AUTOOPENPOLL","false") yields a LOW issue,
                // while ("AUTOOPENPOLL","True") yields none.
                switch (tagName)
                {
                    case IsReadOnlyTag:
                        if (value.ToUpper() == "TRUE")
                        {
                            issue = new ConversionIssue(Severity.LOW, ConversionText.ReadonlySlides);
                        }
                        break;
                    case AutoOpenPollTag:
                        if (value.ToUpper() == "FALSE")
                        {
                            issue = new ConversionIssue(Severity.LOW, ConversionText.AutomaticalyOpenPolling);
                        }
                        break;
                }
                return issue;
            }
            /// <summary>
            /// Known means present in supported, unsupported, removed or specials; matching is
            /// exact and case-sensitive.
            /// </summary>
            public static bool Contains(string tagName)
            {
                bool found = false;
                if (supported.Contains(tagName) || unsupported.Contains(tagName) || removed.Contains(tagName) || specials.Contains(tagName))
                {
                    found = true;
                }
                return found;
            }
        }

        /// <summary>
        /// Converts a chart type stored as a digit string into TWChartType. Only "0" to "4" and "9"
        /// are recognized.
        /// </summary>
        public static TWChartType TPChartTypeConverter(string TPChartType)
        {
            // Returned unchanged for any other input, for example "5", an empty string or null,
            // since a null switch value falls to the default case.
            TWChartType chart = (TWChartType)(-1);

            // Old values as TWChartType get saved as strings
            switch (TPChartType)
            {
                case "0":
                    chart = TWChartType.VERTICAL;
                    break;
                case "1":
                    chart = TWChartType.PIE;
                    break;
                case "2":
                    chart = TWChartType.DOUGHNUT;
                    break;
                case "3":
                    chart = TWChartType.HORIZONTAL;
                    break;
                case "4":
                    chart = TWChartType.LINE;
                    break;
                case "9":
                    chart = TWChartType.RESPONSESONLY;
                    break;
                default:
                    break;
            }
            return chart;
        }


    }
}
