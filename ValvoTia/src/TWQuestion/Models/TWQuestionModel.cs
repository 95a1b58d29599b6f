/*
 * Holds the fields shared by all question types and converts a question to and from XML rooted at
 * questionlist. Loading deserializes the whole questionlist wrapper, picks the one question it
 * carries, and remembers the wrapper in myParent. Saving serializes that same wrapper, or a new
 * one built around this question, so elements kept in unknownElements go back out with the
 * question.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Collections.Generic;
using ValvoTia.Utilities;
using ValvoTia.TWQuestion.Models;

namespace ValvoTia.TWQuestion.Models {
    /// <summary>
    /// XmlInclude lets the serializer accept these derived types wherever the base type is
    /// declared.
    /// </summary>
    [XmlInclude(typeof(TWMultipleChoiceQuestionModel))]
    [XmlInclude(typeof(TWShortAnswerQuestionModel))]
    [XmlInclude(typeof(TWNumericResponseQuestionModel))]
    public class TWQuestionModel {

        /// <summary>
        /// Ignored by the serializer, so the back reference to the wrapper is not written into the
        /// XML.
        /// </summary>
        [XmlIgnore]
        public questionlist myParent;
        public string type;
        /// <summary>
        /// Flags are strings produced by ToLorvoniaBoolean and read back with ToBoolean.
        /// </summary>
        public string @readonly = false.ToLorvoniaBoolean();
        public string guid = ShowGuid(Guid.NewGuid());
        public string repollguid;
        public string anonymous = false.ToLorvoniaBoolean();
        public string showresults = true.ToLorvoniaBoolean();
        public string firstresponseonly = false.ToLorvoniaBoolean();
        public int countdowntime = Settings.CountdownTime;
        public double correctvalue = 1;
        public double incorrectvalue = 0;
        public string speedscoring = false.ToLorvoniaBoolean();
        public string sourceid;
        public string questiontext;
        public byte[] imageData;
        public string imageFileId;
        public string screenShotUrl;

        /// <summary>
        /// Collects child elements the serializer does not map, so they survive a load followed by
        /// a save.
        /// </summary>
        [XmlAnyElement]
        public List<XmlElement> unknownElements;

        /// <summary>
        /// XmlEnum makes the XML carry these values as -1, 0 and 1 instead of their names.
        /// </summary>
        public enum TTValueType {
            [XmlEnum("-1")]
            Incorrect = -1,
            [XmlEnum("0")]
            NoValue = 0,
            [XmlEnum("1")]
            Correct = 1
        }

        /// <summary>
        /// Takes the first non-null slot in the order multichoice, priorityranking, shortanswer,
        /// numeric, hotspot. A list holding several questions therefore yields only that one.
        /// Returns null when no slot is filled.
        /// </summary>
        public static TWQuestionModel LoadQuestionXML(string questionXml) {
            TWQuestionModel resultq = null;
            Stream ms = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(questionXml));
            XmlSerializer questionSerializer = new XmlSerializer(typeof(questionlist), new XmlRootAttribute("questionlist"));
            questionlist questions = (questionlist)questionSerializer.Deserialize(ms);
            ms.Close();
            if (questions.questions.multichoice != null) {
                resultq = questions.questions.multichoice;
            }
            else if (questions.questions.priorityranking != null) {
                resultq = questions.questions.priorityranking;
            }
            else if (questions.questions.shortanswer != null) {
                resultq = questions.questions.shortanswer;
            }
            else if (questions.questions.numeric != null) {
                resultq = questions.questions.numeric;
            }
            else if (questions.questions.hotspot != null) {
                resultq = questions.questions.hotspot;
            }
            // Linking the wrapper lets SaveQuestionXML serialize it again with its unknown
            // elements intact.
            if (resultq != null) {
                resultq.myParent = questions;
            }

            return resultq;
        }

        /// <summary>
        /// Builds a wrapper only when none is linked, placing this question in the slot that
        /// matches its runtime type. It then returns the serialized wrapper decoded as UTF-8 text.
        /// </summary>
        public string SaveQuestionXML() {
            MemoryStream baos = new MemoryStream();
            XmlSerializer questionSerializer = new XmlSerializer(typeof(questionlist));
            if (myParent == null) {
                myParent = new questionlist();
                myParent.questions = new TPQuestions();
                if (this is TWMultipleChoiceQuestionModel) {
                    myParent.questions.multichoice = (TWMultipleChoiceQuestionModel)this;
                }
                else if (this is TWShortAnswerQuestionModel) {
                    myParent.questions.shortanswer = (TWShortAnswerQuestionModel)this;
                }
				else if (this is TWNumericResponseQuestionModel) {
					myParent.questions.numeric = (TWNumericResponseQuestionModel)this;
				}
				else if (this is TWHotSpotQuestionModel) {
					myParent.questions.hotspot = (TWHotSpotQuestionModel)this;
				}
			}
            questionSerializer.Serialize(baos, myParent);
            return System.Text.Encoding.UTF8.GetString(baos.ToArray());
        }

        /// <summary>
        /// Turns 3f2504e0-4f89-11d3-9a0c-0305e82c3301 into 3F2504E04F8911D39A0C0305E82C3301.
        /// </summary>
        public static string ShowGuid(Guid guid) {
            return guid.ToString().Replace("-", "").ToUpper();
        }

        public class questionlist {
            [XmlAnyElement]
            public XmlElement[] unknownElements;

            public TPQuestions questions;
        }

        /// <summary>
        /// Holds one slot per question type. The serializer fills only the slots whose elements
        /// appear in the XML.
        /// </summary>
        public class TPQuestions {

            public TWMultipleChoiceQuestionModel multichoice;
            public TWShortAnswerQuestionModel shortanswer;
            public TWNumericResponseQuestionModel numeric;
            public TWMultipleChoiceQuestionModel priorityranking;
            public TWHotSpotQuestionModel hotspot;

            [XmlAnyElement]
            public List<XmlElement> unknownElements;
        }
    }
}
