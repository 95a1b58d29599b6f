/*
 * Describes a hot-spot question: its correct answers are rectangles on an image referenced by
 * hotspotFileId. Coordinates are kept as fractions of the image, and each rectangle is stored as
 * two RWPoint corners taken from a RectangleF.
 */
using System.Collections.Generic;
using System.Drawing;

using ResponseWare.Utilities;

namespace ResponseWare
{
  public class RWPoint
  {
    /// <summary>
    /// Value between 0 and 1 inclusive
    /// </summary>
    [Newtonsoft.Json.JsonProperty(Required = Newtonsoft.Json.Required.Always, DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Include)]
    public float x;
    /// <summary>
    /// Value between 0 and 1 inclusive
    /// </summary>
    [Newtonsoft.Json.JsonProperty(Required = Newtonsoft.Json.Required.Always, DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Include)]
    public float y;

    public RWPoint()
    {
    }

    public RWPoint(float x, float y)
    {
      this.x = x;
      this.y = y;
    }

    /// <summary>
    /// Passes each coordinate through Clamp with bounds 0 and 1, whereas the (x, y) constructor
    /// stores its values unchanged.
    /// </summary>
    public RWPoint(PointF sourcePoint)
    {
      this.x = sourcePoint.X.Clamp(0.0f,1.0f);
      this.y = sourcePoint.Y.Clamp(0.0f, 1.0f);
    }

  }

  public class RWCorrectAnswerRectangle
  {
    public RWPoint topLeft;
    public RWPoint bottomRight;

    public RWCorrectAnswerRectangle() { }

    /// <summary>
    /// Uses the unclamped constructor, so the rectangle must already lie in the 0..1 range. For
    /// example, X 0.2 with Width 0.3 gives a right edge of 0.5.
    /// </summary>
    public RWCorrectAnswerRectangle(RectangleF rectangle)
    {
      topLeft = new RWPoint(rectangle.X, rectangle.Y);
      bottomRight = new RWPoint(rectangle.Right, rectangle.Bottom);
    }
  }

  public class RWHotSpotQuestion : RWBaseQuestion
  {
    public string hotspotFileId;
    public List<RWCorrectAnswerRectangle> correctAnswerRectangles = new List<RWCorrectAnswerRectangle>();

    /// <summary>
    /// Fixes type to HOT_SPOT and scoring to SINGLE_ANSWER.
    /// </summary>
    public RWHotSpotQuestion()
    {
      type = HOT_SPOT;
      scoringType = SINGLE_ANSWER;
    }
  }
}
