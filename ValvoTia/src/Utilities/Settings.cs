/*
 * Holds an ISettings object handed to Initialize and reads settings through it. Until Initialize
 * is called, or after it is passed null, the countdown time is 10 and correct-answer indicators
 * are off. Calling Initialize again replaces the earlier object.
 */
namespace ValvoTia.Utilities
{
    public static class Settings
    {
        public interface ISettings
        {
            int CountdownTime { get; }
            bool ShowCorrectAnswerIndicators { get; }
        }

        private static ISettings mySettings;

        public static void Initialize(ISettings settings)
        {
            mySettings = settings;
        }

        public static int CountdownTime
        {
            get
            {
                if( mySettings == null )
                {
                    return 10;
                }
                return mySettings.CountdownTime;
            }
        }

        public static bool ShowCorrectAnswerIndicators
        {
            get
            {
                if (mySettings == null)
                {
                    return false;
                }
                return mySettings.ShowCorrectAnswerIndicators;
            }
        }
    }
}
