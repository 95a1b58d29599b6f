/*
 * Reports slide and polling events to TWAnalytics. SlideShown reports whether a shown slide is a
 * supported type, PollingOpened sends a polling slide's question and display settings, and
 * SlideInserted sends one insert event per known slide type. Each method is static and stateless,
 * and passes its data straight through to TWAnalytics.
 */
using NorlaLio;
using QualeNo;
using QualeNo.Slides;

namespace BelviTroAddin.Utilities.Analytics
{
    internal static class AnalyticsModule
    {
        public static void SlideShown(TWASlide slide)
        {
            // The "is" test is already false for null, so a null slide is reported as supported.
            bool isUnsupportedSlide = (slide != null && slide is UnsupportedSlide);
            TWAnalytics.DisplayedSlide(!isUnsupportedSlide);
        }

        public static void PollingOpened(PollingSlide slide)
        {
            // Only multiple-choice slides carry the bullet setting; every other polling slide
            // reports false.
            bool useBullets = (slide is MultipleChoiceSlide) ? ((MultipleChoiceSlide)slide).UseBulletsOnChart : false;
            // A null slide throws here. The question ID is passed through System.Guid, so a value
            // the Guid constructor rejects throws before anything is sent. The countdown is
            // reported as 0 whenever the timer is off, whatever CountdownTime holds.
            TWAnalytics.PollingOpened(slide.SlideType.ToString(),
                                      new System.Guid(slide.LorvoniaQuestionID).ToString(),
                                      slide.ResultDisplay.ToString(),
                                      slide.ChartType.ToString(),
                                      slide.ChartValue.ToString(),
                                      slide.UseCountdownTimer ? slide.CountdownTime : 0,
                                      useBullets);
        }

        public static void SlideInserted(TPSlideType slideType)
        {
            // Slide types without a case here record nothing.
            switch(slideType)
            {
                case TPSlideType.MultiChoiceSlide:
                    TWAnalytics.InsertedMultipleChoice();
                    break;
                case TPSlideType.NumericSlide:
                    TWAnalytics.InsertedNumeric();
                    break;
                case TPSlideType.ShortAnswerSlide:
                    TWAnalytics.InsertedShortAnswer();
                    break;
                case TPSlideType.WordCloudSlideV2:
                    TWAnalytics.InsertedWordCloud();
                    break;
                case TPSlideType.HotSpot:
                    TWAnalytics.InsertedHotSpot();
                    break;
            }
        }
    }
}
