/*
 * Converts slides tagged in a TW polling format into this add-in's polling slides, in place.
 * Convert walks each slide carrying a polling-type tag, reads the slide's JSON question data and
 * options from its tags, strips all TW tags and shapes, and then rebuilds the slide through the
 * matching slide type's PopulateSlide. Presentation-level TW tags are removed last. While a slide
 * is rebuilt, the converter publishes itself in ITPSlideConverter.ActiveConverter, and its
 * overridden properties report the chart settings gathered from that slide. The Create methods
 * copy the JSON options onto question models.
 */
using System;
using System.Collections.Generic;
using Microsoft.Office.Interop.PowerPoint;
using Newtonsoft.Json;
using PelvoZo;
using ValvoTia.Utilities;
using TWChartType = ValvoTia.TWChartType;
using ChartValueFormat = ValvoTia.ChartValueFormat;
using TwLabelFormat = ValvoTia.TWLabelFormat;

namespace QualeNo.Utilities.Conversion.TWBeta
{
    class TWBetaConverter : ITPSlideConverter
    {
        public Presentation presentation;
        private ChartValueFormat _valueFormat = ChartValueFormat.PERCENT;
        /// <summary>
        /// Starts from the user's countdown setting and changes only when a slide has both question
        /// data and options. A slide without them leaves the value from the last such slide in
        /// place, and the same holds for _valueFormat and _labelFormat.
        /// </summary>
        private int _countdownTime = UserSettings.CountdownTime;
        private TwLabelFormat _labelFormat;
        private ValvoTia.TWChartType _chartType;
        private ValvoTia.TWColorType _chartColor;
        private bool _showCountdownTimer;

        public TWBetaConverter(Presentation source)
        {
            presentation = source;
        }

        public override TwLabelFormat ChartLabelFormat => _labelFormat;

        public override TWChartType ChartType => _chartType;

        public override ChartValueFormat ChartValueFormat => _valueFormat;

        public override bool ShowCountdownTimer => _showCountdownTimer;

        public override int CountdownTime => _countdownTime;

        public override ValvoTia.TWColorType ChartColorType => _chartColor;

        /// <summary>
        /// True when the presentation's "TWInfo" tag has a non-empty value.
        /// </summary>
        public static bool IsConvertable(Presentation source)
        {
            return !string.IsNullOrEmpty(source.Tags["TWInfo"].ToString());
        }

        /// <summary>
        /// Slides are converted in collection order, and each one is changed in place.
        /// </summary>
        public void Convert()
        {
            foreach (Slide slide in presentation.Slides)
            {
                if(!string.IsNullOrEmpty(slide.Tags["TWPollingType"]))
                {
                    ConvertSlide(slide);
                }
            }

            // Names are collected first and deleted in a second pass: Tags is addressed by a
            // 1-based index, and deleting inside the loop would shift later tags down and skip
            // some of them.
            List<string> p_Tags = new List<string>();
            for (int i = 1; i <= presentation.Tags.Count; i++)
            {
                string tag = presentation.Tags.Name(i);
                if (tag.StartsWith("TW"))
                {
                    p_Tags.Add(tag);
                }
            }
            foreach (string tag in p_Tags)
            {
                presentation.Tags.Delete(tag);
            }
        }

        void ConvertSlide(Slide slide)
        {
            string rawType = null;
            BetaQuestionData questionData = null;
            BetaQuestionOptions questionOptions = null;
            // Chart type and the countdown flag are reset for each slide, since they are derived
            // only from shapes found on that slide.
            _chartType = TWChartType.VERTICAL;
            _showCountdownTimer = false;

            // TW tags are removed even if the JSON read here later turns out to be incomplete.
            List<string> tags = new List<string>();
            for (int i = 1; i <= slide.Tags.Count; i++)
            {
                string tag = slide.Tags.Name(i);
                if (tag == "TWPOLLINGTYPE")
                {
                    rawType = slide.Tags[tag];
                }
                else if (tag == "TWQUESTIONDATA")
                {
                    // JsonConvert throws on malformed JSON, which stops Convert for the remaining
                    // slides and leaves earlier slides already converted.
                    questionData = JsonConvert.DeserializeObject<BetaQuestionData>(slide.Tags[tag]);
                }
                else if (tag == "TWQUESTIONOPTIONS")
                {
                    questionOptions = JsonConvert.DeserializeObject<BetaQuestionOptions>(slide.Tags[tag]);
                }

                if (tag.StartsWith("TW"))
                {
                    tags.Add(tag);
                }
            }
            foreach (string tag in tags)
            {
                slide.Tags.Delete(tag);
            }

            // The index moves only in the else branch. Deleting a shape shifts the next one into
            // index i. A renamed shape is visited again, and because its new name no longer starts
            // with "TW", that second visit moves i on. Example: [TWQuestionShape,
            // TWCountdownShape, Title] renames shape 1, moves to 2, deletes the countdown so Title
            // becomes 2, then moves to 3 and stops.
            for (int i = 1; i <= slide.Shapes.Count; )
            {
                string tag = slide.Shapes[i].Name;
                if (tag == "TWQuestionShape")
                {
                    slide.Shapes[i].Name = "TPQuestion";
                }
                else if (tag == "TWAnswersShape")
                {
                    slide.Shapes[i].Name = "TPAnswers";
                }
                else if (tag.StartsWith("TW"))
                {
                    // Results and countdown shapes only contribute settings; like every other TW
                    // shape that is not renamed, they are deleted.
                    if (tag == "TWResultsShape")
                    {
                        if(slide.Shapes[i].Tags["TWTYPE"] == "RESULTS_ONLY")
                        {
                            _chartType = TWChartType.RESPONSESONLY;
                        }
                    }
                    else if(tag == "TWCountdownShape")
                    {
                        _showCountdownTimer = true;
                    }
                    slide.Shapes[i].Delete();
                }
                else
                {
                    i++;
                }
            }

            // Without both JSON tags, the slide loses its TW tags and shapes but is not
            // repopulated.
            if (questionData != null && questionOptions != null)
            {
                // The converter is published before PopulateSlide and cleared afterwards, so its
                // properties describe the slide currently being rebuilt.
                ITPSlideConverter.ActiveConverter = this;
                // The tag holds bool.ToString(), which is "True" only when results are shown
                // during polling.
                slide.Tags.Add(PollingSlide.LIVE_CHARTING_TAG, (questionOptions.showResults == BetaQuestionOptions.ShowResults.DURING_POLLING).ToString());
                _valueFormat = questionOptions.chartValueFormat;
                _labelFormat = TwLabelFormat.BULLETS;
                _countdownTime = questionOptions.countdownTime;

                // A rawType outside these four cases populates nothing, but the live-charting tag
                // above is still added.
                switch (rawType)
                {
                    case "MULTIPLE_CHOICE":
                        if (!questionOptions.useBulletsOnChart)
                            _labelFormat = TwLabelFormat.TEXT;
                        MultipleChoiceSlide.PopulateSlide(slide, CreateMCQuestion(questionData, questionOptions));
                        break;
                    case "SHORT_ANSWER":
                        // Short answer, numeric and word cloud override any RESULTS_ONLY chart
                        // type found in the shapes; only multiple choice keeps it. Word cloud
                        // reuses the short-answer model.
                        _chartType = TWChartType.VERTICAL;
                        ShortAnswerSlide.PopulateSlide(slide, CreateShortAnswerQuestion(questionData, questionOptions));
                        break;
                    case "NUMERIC_RESPONSE":
                        _chartType = TWChartType.VERTICAL;
                        NumericResponseSlide.PopulateSlide(slide, CreateNumericResponseQuestion(questionData, questionOptions));
                        break;
                    case "WORDCLOUD":
                        _chartType = TWChartType.WORDCLOUD;
                        WordCloudSlide.PopulateSlide(slide, CreateShortAnswerQuestion(questionData, questionOptions));
                        break;
                }

                ITPSlideConverter.ActiveConverter = null;
            }
        }

        private ValvoTia.TWQuestion.Models.TWMultipleChoiceQuestionModel CreateMCQuestion(BetaQuestionData data, BetaQuestionOptions options)
        {
            ValvoTia.TWQuestion.Models.TWMultipleChoiceQuestionModel model = new ValvoTia.TWQuestion.Models.TWMultipleChoiceQuestionModel();
            PopulateBasicModel(model, data, options);

            // Each answer is paired with the entry of options.answerOptions at the same position,
            // so answerOptions needs at least as many entries as data.answers.
            for (int i = 0; i < data.answers.Count; ++i)
            {
                ValvoTia.TWQuestion.Models.TWMultipleChoiceQuestionModel.TPAnswer answer
                        = new ValvoTia.TWQuestion.Models.TWMultipleChoiceQuestionModel.TPAnswer(data.answers[i].text);

                if (options.answerOptions[i].isCorrect)
                {
                    answer.valuetype = ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType.Correct;
                }
                else
                {
                    answer.valuetype = ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType.Incorrect;
                }

                model.answers.answer.Add(answer);
            }

            model.correctanswerindicator = options.useCorrectAnswerIndicators.ToLorvoniaBoolean();
            return model;
        }

        private ValvoTia.TWQuestion.Models.TWShortAnswerQuestionModel CreateShortAnswerQuestion(BetaQuestionData data, BetaQuestionOptions options)
        {
            ValvoTia.TWQuestion.Models.TWShortAnswerQuestionModel model = new ValvoTia.TWQuestion.Models.TWShortAnswerQuestionModel();
            PopulateBasicModel(model, data, options);

            model.casesensitive = options.caseSensitive.ToLorvoniaBoolean();
            model.keywords.keyword = options.keywords;

            return model;
        }

        private ValvoTia.TWQuestion.Models.TWNumericResponseQuestionModel CreateNumericResponseQuestion(BetaQuestionData data, BetaQuestionOptions options)
        {
            ValvoTia.TWQuestion.Models.TWNumericResponseQuestionModel model = new ValvoTia.TWQuestion.Models.TWNumericResponseQuestionModel();
            PopulateBasicModel(model, data, options);

            // Range scoring stores a minimum and a maximum; any other scoring method stores a
            // single acceptable value.
            if (options.numericScoringMethod == BetaQuestionOptions.NumericScoringMethod.RANGE)
            {
                model.maxvalue = options.maxValue;
                model.minvalue = options.minValue;
            }
            else
            {
                model.acceptablevalue = options.correctValue;
            }
            return model;
        }

        private void PopulateBasicModel(ValvoTia.TWQuestion.Models.TWQuestionModel question, BetaQuestionData data, BetaQuestionOptions options)
        {
            question.correctvalue = options.correctPoints;
            question.questiontext = data.questionText;
            // Results are shown unless the option is HIDE, so every other ShowResults value maps
            // to true.
            question.showresults = (options.showResults != BetaQuestionOptions.ShowResults.HIDE).ToLorvoniaBoolean();
        }
    }
}
