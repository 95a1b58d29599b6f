/*
 * One answer option of a multiple-choice question, serialized field by field.
 */
namespace ResponseWare
{
  public class RWAnswer
  {
    public string displayValue;
    public string transmitValue;
    public string text;
    public string html;
    public double points;
    public bool correctAnswer;
  }
}
