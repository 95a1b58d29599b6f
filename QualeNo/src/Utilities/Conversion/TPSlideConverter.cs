/*
 * Builds a per-slide converter from the slide's TYPE tag. Slide types with no conversion path get
 * a plain converter carrying one preset issue and are marked non-convertible. Analyze scans the
 * slide's tags and shapes against the TPTags and TPShapes tables and collects warnings, and can
 * still mark a slide non-convertible. AnalyzeAndRepair runs Analyze, then Repair, and returns the
 * collected issues to TPConverter for tallying.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using ValvoTia;

namespace QualeNo.Utilities.Conversion
{
    class TPSlideConverter
    {
        /// <summary>
        /// Set by both constructors here; subclasses set it themselves through the protected
        /// constructor.
        /// </summary>
        internal Slide slide;
        /// <summary>
        /// Starts true. It is cleared by the private constructor when a preset issue is given, and
        /// by Analyze when the picture-slide tag is found.
        /// </summary>
        public bool IsConvertable = true;
        public bool HasMajorIssue = false;
        /// <summary>
        /// The single preset reason a slide type cannot be converted. It is set only when
        /// IsConvertable is cleared at creation.
        /// </summary>
        public TPConverter.ConversionIssue Issue;

        /// <summary>
        /// Returns null when the TYPE tag is blank or the slide is a voting slide. Unknown or
        /// unparsable type names get a non-convertible converter with a HIGH UnknownSlideType
        /// issue.
        /// </summary>
        public static TPSlideConverter CreateSlideConverter(Slide source)
        {
            TPSlideConverter converter = null;
            string slideType = source.Tags[TPConverter.TPTags.TypeTag];
            if (!string.IsNullOrWhiteSpace(slideType))
            {
                // The initial value is used only to obtain the enum's Type for Enum.Parse.
                Slides.TPSlideType type = Slides.TPSlideType.RFChannelSlide;
                try
                {
                    // Enum.Parse is case-sensitive and throws on unknown names, which leads to the
                    // catch below. It also accepts numeric strings, so "999" parses to an
                    // undefined value and reaches the default case.
                    type = (Slides.TPSlideType)System.Enum.Parse(type.GetType(), slideType);
                    switch (type)
                    {
                        // Number and demographic slides share the multiple-choice converter.
                        case Slides.TPSlideType.NumberSlide:
                        case Slides.TPSlideType.DemographicSlide:
                            converter = new TPMultichoiceConverter(source);
                            break;
                        case Slides.TPSlideType.ShortAnswerSlide:
                            converter = new TPShortAnswerConverter(source);
                            break;
                        case Slides.TPSlideType.RangeSlide:
                            converter = new TPNumericConverter(source);
                            break;
                        case Slides.TPSlideType.EssaySlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.Essay));
                            break;
                        case Slides.TPSlideType.MomentToMomentSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.MomentToMoment));
                            break;
                        case Slides.TPSlideType.PriorityRankingSlide:
                            converter = new TPMultichoiceConverter(source);
                            break;
                        case Slides.TPSlideType.PicturePollingSlide:
                            // A null issue leaves the converter convertible, so picture-polling
                            // slides go through the base tag and shape analysis only.
                            converter = new TPSlideConverter(source, null);
                            break;
                        case Slides.TPSlideType.WagerSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.WagerSlides));
                            break;
                        case Slides.TPSlideType.RankingDataSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.RankingWizard));
                            break;
                        case Slides.TPSlideType.VotingSlide:
                            // Null makes TPConverter skip the slide entirely.
                            converter = null;
                            break;
                        case Slides.TPSlideType.RFChannelSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.RFChannel));
                            break;
                        case Slides.TPSlideType.ResponseWareSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.ResponseWare));
                            break;
                        case Slides.TPSlideType.ComparisonDataSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.DemographicComparison));
                            break;
                        case Slides.TPSlideType.ComparativePollingSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.ComparativeLink));
                            break;
                        case Slides.TPSlideType.RankingPollingSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.RankingWizard));
                            break;
                        case Slides.TPSlideType.WordCloudSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.Wordcloud));
                            break;
                        case Slides.TPSlideType.FastestFingersSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.FastestResponder));
                            break;
                        case Slides.TPSlideType.BestTeamSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.TeamMVP));
                            break;
                        case Slides.TPSlideType.BestTeamDataSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.TeamLeaderboard));
                            break;
                        case Slides.TPSlideType.LeaderboardSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.ParticipantLeaderboard));
                            break;
                        case Slides.TPSlideType.RacingSlide:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.RacingLeaderboard));
                            break;
                        default:
                            converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.UnknownSlideType));
                            break;
                    }
                }
                catch
                {
                    // Covers any exception from parsing or constructing, classing the slide as
                    // unknown.
                    converter = new TPSlideConverter(source, new TPConverter.ConversionIssue(TPConverter.Severity.HIGH, ConversionText.UnknownSlideType));
                }
            }
            return converter;
        }

        /// <summary>
        /// Marks the converter non-convertible only when an issue is supplied, which keeps Issue
        /// non-null for every converter rejected at creation.
        /// </summary>
        private TPSlideConverter(Slide source, TPConverter.ConversionIssue issue)
        {
            slide = source;
            if (issue != null)
            {
                Issue = issue;
                IsConvertable = false;
            }
        }
        /// <summary>
        /// Used by subclasses, which assign slide and their own slide type.
        /// </summary>
        protected TPSlideConverter() { }

        /// <summary>
        /// Collects warnings from the slide's tags first, then its shapes, returning at most one
        /// issue per tag and per shape.
        /// </summary>
        public virtual List<TPConverter.ConversionIssue> Analyze()
        {
            List<TPConverter.ConversionIssue> issueList = new List<TPConverter.ConversionIssue>();

            // PowerPoint's Tags collection is indexed from 1, so the loop runs from 1 through
            // Count inclusive.
            for (int i = 1; i <= slide.Tags.Count; i++)
            {
                string tagName = slide.Tags.Name(i);
                TPConverter.ConversionIssue issue = TPConverter.TPTags.WarningText(tagName, slide.Tags[tagName].ToString());
                // The picture-slide tag both adds a HIGH issue through WarningText and marks the
                // slide non-convertible, which TPConverter checks after analysis.
                if (tagName == TPConverter.TPTags.IsPictureSlideTag)
                {
                    IsConvertable = false;
                }
                if (issue != null)
                {
                    issueList.Add(issue);
                }
            }

            foreach (Shape s in slide.Shapes)
            {
                TPConverter.ConversionIssue issue = TPConverter.TPShapes.WarningText(s.Name);
                // Any shape whose name starts with CAI and whose TYPE tag is not "1" gets a LOW
                // warning, replacing whatever WarningText returned.
                if(s.Name.StartsWith(TPConverter.TPShapes.CAI))
                {
                    if(s.Tags["TYPE"] != "1")
                    {
                        issue = new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.CorrectAnswerIndicators);
                    }
                }
                // Only the shape named exactly TPChart is checked. Its TYPE tag "1" or "2" (pie or
                // doughnut) gives a LOW chart warning, while other values add nothing.
                if (s.Name == TPConverter.TPShapes.TPChart)
                {
                    // This initial value is overwritten on the next line.
                    TWChartType chartType = (TWChartType)(-1);
                    chartType = TPConverter.TPChartTypeConverter(s.Tags[TPConverter.TPTags.TypeTag]);
                    if (chartType == TWChartType.PIE || chartType == TWChartType.DOUGHNUT)
                    {
                        issue = new TPConverter.ConversionIssue(TPConverter.Severity.LOW, ConversionText.Charts);
                    }
                }
                if (issue != null)
                {
                    issueList.Add(issue);
                }

            }
            return issueList;
        }

        public List<TPConverter.ConversionIssue> AnalyzeAndRepair()
        {
            // Analysis runs before Repair, so the returned issues describe the slide as it was
            // before any repair.
            List<TPConverter.ConversionIssue> list = Analyze();
            Repair();
            return list;
        }

        /// <summary>
        /// The base version changes nothing; subclasses can override it, and AnalyzeAndRepair calls
        /// it after Analyze.
        /// </summary>
        public virtual void Repair()
        {


        }


    }

}
