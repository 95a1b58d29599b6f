/*
 * Stores a hot spot question's model and collects one click point per device, scaled from
 * percentages to the 0 to 1 range. It then scores each point against the model's answer groups.
 * The same groups are flattened into ResponseWare rectangles, used both for the question
 * definition and for the correct-answer info. The base class's responseLock guards the point list
 * while it is written, cleared or tallied. Static helpers turn an uploaded image file into an
 * upright copy within a size limit, saved in a temporary file.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Drawing;
using ResponseWare;
using ValvoTia.Utilities;

namespace ValvoTia.TWQuestion
{
    public class TWHotSpotQuestion : TWBaseQuestion
    {
        internal Models.TWHotSpotQuestionModel data;
        /// <summary>
        /// Holds the latest point for each device, keyed by device id, so one device never counts
        /// twice.
        /// </summary>
        private SortedList<string, RWPoint> pointResponses = new SortedList<string, RWPoint>();

        public TWHotSpotQuestion(Models.TWHotSpotQuestionModel questionData)
        {
            data = questionData;
        }
        
        /// <summary>
        /// Replaces the whole group block, so after this call the given area is the only group and
        /// any earlier groups are dropped.
        /// </summary>
        public void SetCorrectAnswerArea(Models.TWHotSpotQuestionModel.HotSpotGroup area)
        {
            data.areas = new Models.TWHotSpotQuestionModel.GroupBlock();
            data.areas.group.Add(area);
        }

        /// <summary>
        /// Returns the first group, or null when the model, its block or its group list is empty.
        /// </summary>
        public Models.TWHotSpotQuestionModel.HotSpotGroup GetCorrectAnswerArea()
        {
            if (data != null && data.areas != null && data.areas.group.Count > 0)
            {
                return data.areas.group[0];
            }
            return null;
        }

        public override Models.TWQuestionModel baseModel
        {
            get { return data; }
        }

        public override TWQuestionType QuestionType
        {
            get { return TWQuestionType.HotSpot; }
        }

        public override string AnalyticType
        {
            get
            {
                return "HotSpot";
            }
        }

        public override bool CanScore
        {
            get
            {
                // Scoring needs a non-anonymous question and at least one answer group.
                return (!this.Anonymous && data.areas.group.Count > 0);
            }
        }

        public bool ShowCorrectAnswerAreas
        {
            get
            {
                return data.showCorrectAnswerAreas.ToBoolean();
            }
            // The flag is kept in the model in the form ToLorvoniaBoolean produces, and ToBoolean
            // converts it back on read.
            set
            {
                data.showCorrectAnswerAreas = value.ToLorvoniaBoolean();
            }                
        }
        
        #region ResponseWare

        public override RWBaseQuestion ResponseWareQuestion
        {
            get
            {
                RWHotSpotQuestion question = new RWHotSpotQuestion();
                question.text = Text;
                question.anonymous = Anonymous;
                // A question that cannot score is sent with zero points, whatever Points holds.
                question.points = CanScore ? Points : 0;
                question.html = GenerateQuestionHTML(false);
                question.hotspotFileId = data.imageFileId;
                question.correctAnswerRectangles = BuildCorrectAnswerRectangles();
                return (question);
            }
        }

        public override RWCorrectAnswerInfo BuildResponseWareCorrectAnswerInfo()
        {
            return (new RWCorrectAnswerInfo(BuildCorrectAnswerRectangles()));
        }

        /// <summary>
        /// Flattens every shape of every group, in group order, into one list of rectangles built
        /// from each shape's top-left and bottom-right corners. An empty group list yields an empty
        /// list.
        /// </summary>
        private List<RWCorrectAnswerRectangle> BuildCorrectAnswerRectangles()
        {
            List<RWCorrectAnswerRectangle> output = new List<RWCorrectAnswerRectangle>();
            foreach (Models.TWHotSpotQuestionModel.HotSpotGroup group in data.areas.group)
            {
                foreach (Models.TWHotSpotQuestionModel.HotSpotRectangle rect in group.shapes)
                {
                    RWCorrectAnswerRectangle correctAnswerRect = new RWCorrectAnswerRectangle();
                    correctAnswerRect.topLeft = new RWPoint(rect.topLeft);
                    correctAnswerRect.bottomRight = new RWPoint(rect.bottomRight);
                    output.Add(correctAnswerRect);
                }
            }
            return (output);
        }

        #endregion

        #region Responses

        /// <summary>
        /// Expects "x,y" in percent. Empty text, fewer than two fields or an unparsable field is
        /// dropped silently, and any fields after the second are ignored.
        /// </summary>
        public override void AddResponse(string deviceId, string response)
        {
            if (String.IsNullOrEmpty(response))
            {
                return;
            }
            string[] coords = response.Split(',');
            float rawX;
            float rawY;
            if (coords.Length < 2 || !float.TryParse(coords[0], out rawX) || !float.TryParse(coords[1], out rawY))
            {
                return;
            }
            // Scales the percentages to fractions, for example "25.5,40" becomes (0.255, 0.4).
            // Inputs below 0 or above 100 give points that IsPointValid rejects.
            float x = rawX / 100;
            float y = rawY / 100;
            AddPointResponse(deviceId, new RWPoint(x, y));
        }

        /// <summary>
        /// Accepts only points inside the unit square, edges included. Subclasses may override this
        /// to widen or narrow the range.
        /// </summary>
        protected virtual bool IsPointValid(RWPoint response)
        {
            return (response.x >= 0 && response.x <= 1 && response.y >= 0 && response.y <= 1);
        }

        /// <summary>
        /// Invalid points are discarded without touching the stored entry, so a device keeps its
        /// previous valid point.
        /// </summary>
        public void AddPointResponse(string deviceId, RWPoint response)
        {
            if (IsPointValid(response))
            {
                responseLock.WaitOne();
                // A repeat response from the same device overwrites its earlier point rather than
                // adding a second one.
                if (!this.pointResponses.ContainsKey(deviceId))
                {
                    this.pointResponses.Add(deviceId, response);
                }
                else
                {
                    this.pointResponses[deviceId] = response;
                }
                responseLock.Release();
            }
        }        

        public override int ResponderCount
        {
            get { return (pointResponses.Count); }
        }

        /// <summary>
        /// Removing an unknown device id is a no-op.
        /// </summary>
        public override void ClearResponse(string deviceId)
        {
            responseLock.WaitOne();
            if (pointResponses.ContainsKey(deviceId))
            {
                pointResponses.Remove(deviceId);
            }
            responseLock.Release();
        }

        #endregion

        #region Results

        public static string ANSWER_FONT = "Tahoma";
        public static string ANSWER_FONT_SIZE = "22";

        public static int MAX_HOTSPOT_IMAGE_SIZE = 1048576;
        /// <summary>
        /// CompressImage scales any image larger than these bounds down until it fits.
        /// </summary>
        public static int MAX_HOTSPOT_WIDTH = 1280;
        public static int MAX_HOTSPOT_HEIGHT = 720;
        /// <summary>
        /// Builds sample results flagged as defaults: one Correct and one Incorrect entry, each
        /// with value 1, and counts of 2.
        /// </summary>
        protected Models.TWResults GetEmptyResults()
        {
            return new Models.TWResults
            {
                Defaults = true,
                responderCount = 2,
                responseCount = 2,
                highest = 2,
                results = new List<Models.TWResults.TWResult> { 
                    new Models.TWResults.TWResult(Translations.Correct, null, 1),
                    new Models.TWResults.TWResult(Translations.Incorrect, null, 1),
                }
            };
        }

        /// <summary>
        /// Sorts every stored point into correct, incorrect or other lists while holding the lock,
        /// then builds the summary entries.
        /// </summary>
        protected override Models.TWResults GenerateResults(bool isFinal)
        {
            int correct = 0;
            responseLock.WaitOne();
            Models.TWResults results = new Models.TWResults();
            results.responses = new List<string>();
            results.correctPoints = new List<PointF>();
            results.incorrectPoints = new List<PointF>();
            results.otherPoints = new List<PointF>();
            foreach (var response in pointResponses.Values)
            {
                // With no answer groups there is nothing to score against, so every point goes to
                // the other list.
                if (this.data.areas.group.Count == 0)
                {
                    results.otherPoints.Add(new PointF(response.x, response.y));
                }
                else
                {
                    bool foundCorrect = false;
                    // The groups' own Contains test decides hits. The break means a point inside
                    // several groups is still counted once as correct.
                    foreach (var group in this.data.areas.group)
                    {
                        if (group.Contains(response.x, response.y))
                        {
                            correct++;
                            foundCorrect = true;
                            results.correctPoints.Add(new PointF(response.x, response.y));
                            break;
                        }
                    }
                    if (!foundCorrect)
                    {
                        results.incorrectPoints.Add(new PointF(response.x, response.y));
                    }
                }
            }
            responseLock.Release();

            results.Defaults = false;
            // The response count never drops below 1: with no points it is 1, while the responder
            // count stays 0.
            int responseCount = (pointResponses.Count == 0) ? 1 : pointResponses.Count;
            results.responseCount = responseCount;
            results.responderCount = pointResponses.Count;
            results.highest = 2;
            // Unscored questions get a single Responses entry. Scored ones get a Correct entry and
            // an Incorrect entry, and the two always add up to the number of points.
            if (this.data.areas.group.Count == 0)
            {
                results.results.Add(new Models.TWResults.TWResult(Translations.Responses, responseValue: pointResponses.Count));
            }
            else 
            {
                results.results.Add(new Models.TWResults.TWResult(Translations.Correct, responseValue: correct));
                results.results.Add(new Models.TWResults.TWResult(Translations.Incorrect, responseValue: (pointResponses.Count - correct)));
            }
            return (results);
        }

        #endregion

        #region Image Validation

        /// <summary>
        /// Loads the file as a bitmap, makes it upright and scales it down, then saves it under a
        /// temporary name ending in ".jpg". Any exception on the way gives null instead of a path.
        /// </summary>
        public static string ValidateImage(string stagedImage)
        {
            string tempFileName = null;
            try
            {
                Bitmap bitmap = new Bitmap(stagedImage);                
                Image image = CompressImage(bitmap);
                tempFileName = System.IO.Path.GetTempFileName() + ".jpg";
                image.Save(tempFileName);               
            }
            catch (Exception)
            {
                tempFileName = null;
            }
            return (tempFileName);
        }

        // Compress the selected image.
        private static Image CompressImage(Image image)
        {
            // Check the image for a Rotation property.
            if (Array.IndexOf(image.PropertyIdList, 274) > -1)
            {
                // Convert the orientation data to an int.
                int orientationValue = Convert.ToInt32(image.GetPropertyItem(274).Value[0]);

                // Determine the appropriate RotateFlip type to use,
                // based on the orientation value.
                switch (orientationValue)
                {
                    // Each orientation value maps to the flip and rotation that shows the image
                    // upright. Value 1 needs no change, and values outside 1 to 8 leave the image
                    // as it is.
                    case 2:
                        image.RotateFlip(RotateFlipType.RotateNoneFlipX);
                        break;
                    case 3:
                        image.RotateFlip(RotateFlipType.Rotate180FlipNone);
                        break;
                    case 4:
                        image.RotateFlip(RotateFlipType.Rotate180FlipX);
                        break;
                    case 5:
                        image.RotateFlip(RotateFlipType.Rotate90FlipX);
                        break;
                    case 6:
                        image.RotateFlip(RotateFlipType.Rotate90FlipNone);
                        break;
                    case 7:
                        image.RotateFlip(RotateFlipType.Rotate270FlipX);
                        break;
                    case 8:
                        image.RotateFlip(RotateFlipType.Rotate270FlipNone);
                        break;
                    case 1:
                        break;
                }

                // Once the MetaData is corrected, delete the property
                // that describes the rotation that took place.
                image.RemovePropertyItem(274);
            }

            // Only images over either bound are scaled. Images within both bounds are returned at
            // their own size.
            if (image.Size.Width > TWHotSpotQuestion.MAX_HOTSPOT_WIDTH || image.Size.Height > TWHotSpotQuestion.MAX_HOTSPOT_HEIGHT)
            {
                float widthRatio = (float)TWHotSpotQuestion.MAX_HOTSPOT_WIDTH / (float)image.Size.Width;
                float heightRatio = (float)TWHotSpotQuestion.MAX_HOTSPOT_HEIGHT / (float)image.Size.Height;
                // The smaller ratio is the one that makes both sides fit when applied to both. For
                // example, 2000 by 1000 gives ratios 0.64 and 0.72, so 0.64 is used and the result
                // is 1280 by 640.
                float percent = Math.Min(widthRatio, heightRatio);
                // The same factor is passed for width and height, so the proportions of the image
                // are kept.
                image = RenriBex.DrawingCommon.ScaleImageAndDPI(ref image, new SizeF(percent, percent));
            }            
            return (image);
        }

        #endregion
    }
}
