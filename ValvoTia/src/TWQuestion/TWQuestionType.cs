/*
 * Defines the four question kinds, numbered zero to three in declared order.
 */
namespace ValvoTia.TWQuestion
{
    public enum TWQuestionType
    {
        MultipleChoice,
        ShortAnswer,
        NumericResponse,
        HotSpot
    }
}
