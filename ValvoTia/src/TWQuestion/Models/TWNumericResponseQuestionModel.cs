/*
 * Adds numeric bounds and a value type to the question model. Each is nullable, so an unset value
 * stays distinct from zero.
 */
using System.Xml.Serialization;
namespace ValvoTia.TWQuestion.Models {
    public class TWNumericResponseQuestionModel : TWQuestionModel {
        public double? acceptablevalue;
        public double? minvalue;
        public double? maxvalue;
        public int? numericvaluetype;
    }
}
