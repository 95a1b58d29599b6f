/*
 * Free-text question settings: response type, capitalization, a 500-character default length,
 * keywords and an optional numeric correct range.
 */
using System;
using System.Collections.Generic;

namespace ResponseWare
{
  public class RWTextQuestion : RWBaseQuestion
  {
    public const string ALPHA_NUMERIC = "ALPHA_NUMERIC";
    public const string NUMERIC = "NUMERIC";
    public const string ALL = "ALL";
    public const string NONE = "NONE";
    public const string WORDS = "WORDS";
    public const string SENTENCES = "SENTENCES";
    public const string SHORT_ANSWER = "SHORT_ANSWER";
    public List<string> keywords;
    /// <summary>
    /// Nullable, so "not set" stays distinct from false.
    /// </summary>
    public bool? caseSensitive;
    public int length = 500;
    public string responseType = String.Empty;
    public string autoCapitalization = string.Empty;
    /// <summary>
    /// Stays null unless a numeric range is assigned; it is then serialized as an object with min
    /// and max.
    /// </summary>
    public CorrectValue correctValue;

    public RWTextQuestion()
    {
      type = TEXT;
    }
  }

  public class CorrectValue
  {
    #region Variables and Declaration
    public double min;
    public double max;
    #endregion
  }
}
