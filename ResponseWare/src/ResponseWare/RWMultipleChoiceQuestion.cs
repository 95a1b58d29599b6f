/*
 * Multiple-choice question whose type is fixed at construction and whose answer list starts empty
 * rather than null.
 */
using System.Collections.Generic;

namespace ResponseWare
{
  public class RWMultipleChoiceQuestion : RWBaseQuestion
  {
    public List<RWAnswer> answers;

    public RWMultipleChoiceQuestion()
    {
      type = MULTIPLE_CHOICE;
      answers = new List<RWAnswer>();
    }
  }
}
