namespace QualeNo.Slides
{
    /// <summary> The kinds of slide, as the "TYPE" tag names them (older kinds are converted or left unsupported). </summary>
    public enum TPSlideType
    {
        MultiChoiceSlide,
        MultiChoiceResultSlide,
        ShortAnswerSlide,
        NumericSlide,
        WordCloudSlideV2,
        HotSpot,
        TrueFalse,
        YesNo,
        // Kinds of the older add-in
        NumberSlide = 100,
        DemographicSlide,
        RangeSlide,
        EssaySlide,
        MomentToMomentSlide,
        PriorityRankingSlide,
        PicturePollingSlide,
        WagerSlide,
        RankingDataSlide,
        VotingSlide,
        RFChannelSlide,
        ResponseWareSlide,
        ComparisonDataSlide,
        ComparativePollingSlide,
        RankingPollingSlide,
        WordCloudSlide,
        FastestFingersSlide,
        BestTeamSlide,
        BestTeamDataSlide,
        LeaderboardSlide,
        RacingSlide
    }
}
