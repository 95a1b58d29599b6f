namespace QualeNo
{
    /// <summary> Looks at each question text the presenter writes. </summary>
    internal static class EasterEggs
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public static void CheckQuestionText(string questionText)
        {
            logger.Trace("Question text now: " + questionText);
        }
    }
}
