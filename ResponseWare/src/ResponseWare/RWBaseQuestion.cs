/*
 * Scoring and response settings shared by the concrete question types. Fields marked [JsonIgnore]
 * stay local; the rest are serialized with the slide fields.
 */
using Newtonsoft.Json;

namespace ResponseWare
{
  public abstract class RWBaseQuestion : RWBaseSlide
  {
    /// <summary>
    /// Values the concrete question classes assign to type; INFO_SLIDE is also RWBaseSlide's
    /// default type.
    /// </summary>
    public const string MULTIPLE_CHOICE = "MULTIPLE_CHOICE";
    public const string HOT_SPOT = "HOT_SPOT";
    public const string TEXT = "TEXT";

    public const string INFO_SLIDE = "INFO_SLIDE";
    /// <summary>
    /// SINGLE_ANSWER is the scoringType the hot-spot question sets.
    /// </summary>
    public const string SINGLE_RESPONSE = "SINGLE_RESPONSE";
    public const string MULTIPLE_RESPONSE = "MULTIPLE_RESPONSE";
    public const string SINGLE_ANSWER = "SINGLE_ANSWER";
    [JsonIgnore]
    public bool isContentAltered;
    public int responseLimit = 1;
    public double points;
    public bool anonymous;
    public bool firstResponseOnly;
    public bool allowDuplicates;
    [JsonIgnore]
    public string responsewareGuid = string.Empty;
    [JsonIgnore]
    public string questionGuid = string.Empty;
    public string scoringType = string.Empty;
  }
}
