/*
 * Slide payload that StartQuestionPollingMessage carries. type stays INFO_SLIDE unless a question
 * subclass changes it.
 */
using System.Collections.Generic;

namespace ResponseWare
{
  public class RWBaseSlide
  {
    public string id = "";

    public string text;
    public List<string> files;
    public string html = string.Empty;
    public bool imageTooLargeToLoad;
    public string type = "INFO_SLIDE";
  }
}
