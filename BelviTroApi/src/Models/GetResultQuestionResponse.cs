/*
 * Holds the list of polled questions that a results reply carries.
 */
using System.Collections.Generic;
using BelviTroApi.Models.QuestionModels;

namespace BelviTroApi.Models
{
    public class GetResultQuestionResponse
    {
        public List<BaseQuestion> questions;
    }
}
