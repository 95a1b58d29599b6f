/*
 * Models the questions the results service stores, with one subclass for each kind, and reads
 * their JSON back into the right subclass. QuestionModelConverter looks at the "type" field first,
 * creates the matching empty subclass and then lets the serializer fill it, so every field of that
 * kind is read. The typed accessors on BaseQuestion cast to one kind and give null for the others.
 * NumericQuestion puts its correct range in order before the range is used. Hot spot answers are
 * rectangles given by two corner points.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelviTroApi.Models.QuestionModels
{
    /// <summary> A polled question as the results service keeps it; "type" names the kind. </summary>
    public abstract class BaseQuestion
    {
        public string id;
        public string type;
        /// <summary>
        /// Nullable, so a question can carry no points at all until SetPoints assigns a value.
        /// </summary>
        public double? points;

        /// <summary>
        /// Each accessor is an "as" cast and gives null unless the object is that subclass.
        /// JsonIgnore keeps these accessors out of serialized JSON.
        /// </summary>
        [JsonIgnore] public MultipleChoiceQuestion MultipleChoice { get { return this as MultipleChoiceQuestion; } }
        [JsonIgnore] public ShortAnswerQuestion ShortAnswer { get { return this as ShortAnswerQuestion; } }
        [JsonIgnore] public NumericQuestion Numeric { get { return this as NumericQuestion; } }
        [JsonIgnore] public HotSpotQuestion HotSpot { get { return this as HotSpotQuestion; } }

        public void SetPoints(double value)
        {
            points = value;
        }
    }

    public class MultipleChoiceQuestion : BaseQuestion
    {
        public class Answer
        {
            public string id;
            public string text;
            public bool isCorrect;
        }

        public List<Answer> answers = new List<Answer>();
    }

    public class ShortAnswerQuestion : BaseQuestion
    {
        public List<string> keywords;
    }

    public class NumericCorrectValue
    {
        public double? min;
        public double? max;
    }

    public class NumericQuestion : BaseQuestion
    {
        public NumericCorrectValue correctValue;
        public double? minimumValue;
        public double? maximumValue;

        /// <summary> Orders the correct range (one bound alone is an exact value) and takes it as the question's range. </summary>
        public void adjustCorrectValues()
        {
            if (correctValue != null)
            {
                // A single bound stands for an exact value: min 3 with max null becomes 3 to 3.
                // Reversed bounds are swapped: min 7 with max 2 becomes min 2 and max 7.
                double? min = correctValue.min ?? correctValue.max;
                double? max = correctValue.max ?? correctValue.min;
                correctValue.min = min < max ? min : max;
                correctValue.max = min < max ? max : min;
                // When both bounds are null, the comparison with null is false and leaves null, so
                // there is no correct range and the object is dropped.
                if (correctValue.min == null)
                {
                    correctValue = null;
                }
            }
            // Runs even when correctValue was null from the start, so both fields are cleared in
            // that case.
            minimumValue = correctValue?.min;
            maximumValue = correctValue?.max;
        }
    }

    public class HotSpotPoint
    {
        public float x;
        public float y;

        public HotSpotPoint() { }

        public HotSpotPoint(PointF point)
        {
            x = point.X;
            y = point.Y;
        }
    }

    public class CorrectAnswerRectangles
    {
        public HotSpotPoint topLeft;
        public HotSpotPoint bottomRight;
    }

    public class HotSpotQuestion : BaseQuestion
    {
        public List<CorrectAnswerRectangles> correctAnswerRectangles;
    }

    /// <summary> Reads a BaseQuestion as the kind its "type" names. </summary>
    public class QuestionModelConverter : JsonConverter
    {
        public static readonly QuestionModelConverter Instance = new QuestionModelConverter();

        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(BaseQuestion);
        }

        /// <summary>
        /// With CanWrite false, Json.NET writes these objects its default way and never calls
        /// WriteJson.
        /// </summary>
        public override bool CanWrite { get { return false; } }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            JObject json = JObject.Load(reader);
            BaseQuestion question;
            // A missing "type" field casts to null and lands in the default branch, so missing and
            // unknown types both throw.
            switch ((string)json["type"])
            {
                case "multipleChoice": question = new MultipleChoiceQuestion(); break;
                case "shortAnswer": question = new ShortAnswerQuestion(); break;
                case "numeric": question = new NumericQuestion(); break;
                case "hotspot": question = new HotSpotQuestion(); break;
                default: throw new JsonSerializationException("Unknown question type " + json["type"]);
            }
            // The instance that was already created is filled, so the chosen subclass is kept. A
            // new reader is made from the loaded JObject because the original reader has already
            // been read to its end.
            serializer.Populate(json.CreateReader(), question);
            return question;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }
    }
}
