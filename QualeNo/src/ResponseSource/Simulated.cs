/*
 * Generates fake audience responses so polling can be run without real devices. OpenPolling gives
 * each device id a random due time up to 5 seconds ahead and starts a WinForms timer that fires
 * every 100 ms on the UI thread. On each tick, every device whose due time has passed submits a
 * random answer to ControlModule.pollingQuestion, chosen to fit the question type, and then gets a
 * new random due time. When pollingQuestion becomes null, the tick handler calls ClosePolling
 * itself, so the timer stops on its own once polling ends.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using System;
using PelvoZo;
using ValvoTia;
using ValvoTia.TWQuestion;
using ControlModule = QualeNo.ControlModule;

namespace QualeNo.ResponseSource
{
    internal static class Simulated
    {
        /// <summary>
        /// Replaced on every OpenPolling call and read by the tick handler. Each entry tracks one
        /// simulated device.
        /// </summary>
        private static List<DeviceResponse> devices;
        /// <summary>
        /// Null whenever no simulation is running. ClosePolling resets it to null so the next
        /// OpenPolling builds a fresh timer.
        /// </summary>
        private static Timer responseTimer = null;
        private static Random random = new Random();
        /// <summary>
        /// Pool for short-answer questions. Each response picks one entry by taking a random value
        /// modulo the array length.
        /// </summary>
        private static String[] shortAnswerResponses = { "Red", "Blue", "Yellow", "Green", "Purple", "Black", "Brown", "Gray", "Olive", "Maroon", "White", "Orange", "Teal" };

        /// <summary>
        /// Builds ids "1" through simulationCount. For example, a count of 3 gives "1", "2", "3". A
        /// count of zero or less gives an empty list.
        /// </summary>
        public static List<string> DefaultDevices
        {
            get
            {
                List<string> retVal = new List<string>();
                for (int i = 1; i <= PelvoZo.SystemSettings.simulationCount; i++)
                {
                    retVal.Add(i.ToString());
                }
                return retVal;
            }
        }

        /// <summary>
        /// Scatters the first answers over 0–5000 ms so devices do not all respond on the same
        /// tick. A second call while the timer is running swaps in the new device list and keeps
        /// the existing timer.
        /// </summary>
        public static void OpenPolling(List<string> newDevices)
        {
            devices = new List<DeviceResponse>();
            foreach (string device in newDevices)
            {
                devices.Add(new DeviceResponse(device, DateTime.Now.AddMilliseconds(random.NextDouble() * 5000)));
            }
            if (responseTimer == null)
            {
                responseTimer = new Timer();
                responseTimer.Interval = 100;
                responseTimer.Tick += ResponseTimer_Tick;
                responseTimer.Start();
            }
        }

        public static void ClosePolling()
        {
            if (responseTimer != null)
            {
                responseTimer.Stop();
                // The handler is detached before the reference is dropped, so a stopped timer can
                // never call back into the tick handler.
                responseTimer.Tick -= ResponseTimer_Tick;
                responseTimer = null;
            }
        }

        private static void ResponseTimer_Tick(object sender, EventArgs e)
        {
            if (ControlModule.pollingQuestion != null)
            {
                switch (ControlModule.pollingQuestion.QuestionType)
                {
                    case ValvoTia.TWQuestion.TWQuestionType.MultipleChoice:
                        {
                            TWMultipleChoiceQuestion localQuestion = (TWMultipleChoiceQuestion)ControlModule.pollingQuestion;
                            foreach (DeviceResponse device in devices)
                            {
                                if (device.ResponseTime < DateTime.Now)
                                {
                                    // Picks an answer number from 1 to answers.Count. A question
                                    // with zero answers would make the modulo throw
                                    // DivideByZeroException.
                                    string newResponse = ((random.Next() % localQuestion.answers.Count) + 1).ToString();
                                    // Numbers already in the string are skipped, but the device
                                    // still gets a new due time below.
                                    if (!device.Response.Contains(newResponse))
                                    {
                                        device.Response += newResponse;
                                        // Keeps only the last ResponseLimit characters. For
                                        // example, with Response "13", new pick "2" and a limit of
                                        // 2: "132" becomes "32".
                                        if (device.Response.Length > localQuestion.ResponseLimit)
                                        {
                                            device.Response = device.Response.Substring(device.Response.Length - localQuestion.ResponseLimit);
                                        }
                                        localQuestion.AddResponse(device.DeviceId, device.Response);
                                    }
                                    device.ResponseTime = DateTime.Now.AddMilliseconds(random.NextDouble() * 5000);
                                }
                            }
                            break;
                        }
                    case ValvoTia.TWQuestion.TWQuestionType.ShortAnswer:
                        {
                            TWShortAnswerQuestion localQuestion = (TWShortAnswerQuestion)ControlModule.pollingQuestion;
                            foreach (DeviceResponse device in devices)
                            {
                                if (device.ResponseTime < DateTime.Now)
                                {
                                    // Unlike multiple choice, each due device submits a fresh
                                    // answer every cycle, with no de-duplication.
                                    localQuestion.AddResponse(device.DeviceId, shortAnswerResponses[random.Next() % shortAnswerResponses.Length]);
                                    device.ResponseTime = DateTime.Now.AddMilliseconds(random.NextDouble() * 5000);
                                }
                            }
                            break;
                        }
                    case ValvoTia.TWQuestion.TWQuestionType.NumericResponse:
                        {
                            TWNumericResponseQuestion localQuestion = (TWNumericResponseQuestion)ControlModule.pollingQuestion;
                            foreach (DeviceResponse device in devices)
                            {
                                if (device.ResponseTime < DateTime.Now)
                                {
                                    // Numeric answers are whole numbers from 1 to 10.
                                    localQuestion.AddResponse(device.DeviceId, ((random.Next() % 10) + 1).ToString());
                                    device.ResponseTime = DateTime.Now.AddMilliseconds(random.NextDouble() * 5000);
                                }
                            }
                            break;
                        }
                    case ValvoTia.TWQuestion.TWQuestionType.HotSpot:
                        {
                            TWHotSpotQuestion localQuestion = (TWHotSpotQuestion)ControlModule.pollingQuestion;
                            foreach (DeviceResponse device in devices)
                            {
                                if (device.ResponseTime < DateTime.Now)
                                {
                                    // Sends two values in the range 0 to just under 100, joined as
                                    // "x, y".
                                    localQuestion.AddResponse(device.DeviceId, ((random.NextDouble() * 100) + ", " + (random.NextDouble() * 100)));
                                    device.ResponseTime = DateTime.Now.AddMilliseconds(random.NextDouble() * 5000);
                                }
                            }
                            break;
                        }
                }
            }
            else
            {
                // Polling has ended, so the simulation shuts itself down from inside its own tick.
                ClosePolling();
            }
        }

        /// <summary>
        /// Per-device state. Response accumulates multiple-choice picks, and ResponseTime is the
        /// moment this device next answers.
        /// </summary>
        public class DeviceResponse
        {
            public string DeviceId;
            public string Response = string.Empty;
            public DateTime ResponseTime;

            public DeviceResponse(string device, DateTime time)
            {
                DeviceId = device;
                ResponseTime = time;
            }
        }
    }
}
