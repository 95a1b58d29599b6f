/*
 * Ties a poll question to a PowerPoint slide and keeps the slide's question model, optional chart,
 * countdown timer and ranking table in step with the named shapes and tags on that slide. The
 * static CreateSlide and LoadSlide pick a subclass factory from the slide type, then attach the
 * polling object, chart and stored flags. During a slideshow, HandleOnNext follows the click
 * animations to open or close polling and to start or stop the countdown. Closing collects, stores
 * and charts the results. In the editor, HandleWindowSelectionChange records the last selected
 * shapes in ControlModule.LastSelection. When the selection moves away, the slide is validated and
 * changed question text is saved into tags through Save.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using NLog;
using QualeNo.SlideObjects;
using QualeNo.SlideObjects.CountdownTimer;
using QualeNo.SlideObjects.RankingTables;
using QualeNo.TaskPane;
using QualeNo.TWCharts;
using QualeNo.Utilities;
using ValvoTia;
using ValvoTia.Utilities;
using ValvoTia.Results;
using BelviTroAddin.Utilities.Analytics;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;
using NorlaLio;

namespace QualeNo
{
	abstract class PollingSlide : TWASlide, IChartSlide, IResultSource
	{
		/// <summary>
		/// Save writes the question model's XML under this tag; the shape names below are the names
		/// FindShape searches for on the slide.
		/// </summary>
		public static string QUESTION_DATA_TAG = "TPQuestionXML";
		internal const string QUESTION_SHAPE = "TPQuestion";
		internal const string ANSWERS_SHAPE = "TPAnswers";
		internal const string RESULTS_SHAPE = "TPChart";
		internal const string RESULTS_INDEX_TAG = "TWResultsIndex";

		/// <summary>
		/// LoadSlide reads this tag as a boolean string, and Save writes it back; when liveCharting
		/// is true, ResultDisplay reports DURING_POLLING instead of AFTER_POLLING.
		/// </summary>
		public static string LIVE_CHARTING_TAG = "LiveCharting";
		internal bool liveCharting = false;

		/// <summary>
		/// Null means no real results yet; RefreshResults then draws DefaultResults instead.
		/// </summary>
		public TWResults lastResults;

		/// <summary>
		/// Null when no chart was added or its shape was deleted (InternalBaseValidate clears it);
		/// chart-related setters and result drawing do nothing while it is null.
		/// </summary>
		internal TWChart chart;

		/// <summary>
		/// Cache read through the Countdown property, which reloads it or drops it when its shape
		/// has gone.
		/// </summary>
		internal TWCountdown countdown;

		protected static new NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

		public abstract TWAPollingType PollingType { get; }

		internal abstract TWQuestionModel Question { get; }

		/// <summary>
		/// The question is cast to the model type that matches slideType, so a mismatched model
		/// throws InvalidCastException. Any slide type without a case here leaves slide null, so
		/// nothing is created or selected and null is returned.
		/// </summary>
		public static TWASlide CreateSlide(Slides.TPSlideType slideType, TWQuestionModel question)
		{
			PollingSlide slide = null;

			switch (slideType)
			{
				case Slides.TPSlideType.MultiChoiceSlide:
					slide = MultipleChoiceSlide.CreateSlide((TWMultipleChoiceQuestionModel)question);
					break;
				case Slides.TPSlideType.ShortAnswerSlide:
					slide = ShortAnswerSlide.CreateSlide((TWShortAnswerQuestionModel)question);
					break;
				case Slides.TPSlideType.WordCloudSlideV2:
					slide = WordCloudSlide.CreateSlide((TWShortAnswerQuestionModel)question);
					break;
				case Slides.TPSlideType.NumericSlide:
					slide = NumericResponseSlide.CreateSlide((TWNumericResponseQuestionModel)question);
					break;
				case Slides.TPSlideType.HotSpot:
					slide = HotSpotSlide.CreateSlide((TWHotSpotQuestionModel)question);
					break;
			}

			if (slide != null)
			{
				// The polling object is created before PostCreateSlide adds the chart and
				// countdown.
				TWPolling.Create(slide);

				slide.PostCreateSlide();
			}

			if (slide != null)
			{
				// SlideShowWindows is a 1-based collection; with a show running the first window
				// jumps to the new slide, otherwise the slide is selected in the editing window.
				if (ControlModule.powerPointApp.SlideShowWindows.Count > 0)
				{
					ControlModule.powerPointApp.SlideShowWindows[1].View.GotoSlide(slide.PPSlide.SlideIndex, MsoTriState.msoTrue);
				}
				else
				{
					slide.PPSlide.Select();
				}
			}


            return slide;
		}

		/// <summary>
		/// User settings decide whether a chart and a countdown are added; only the chart is kept
		/// in its field, and the countdown is picked up later by the Countdown property through
		/// CircleCountDown.Load.
		/// </summary>
		protected virtual void PostCreateSlide()
		{
			if (PelvoZo.UserSettings.ChartType != TWChartType.NONE)
			{
				chart = TWChart.AddChart(this, PelvoZo.UserSettings.ChartType);
			}
			if (PelvoZo.UserSettings.ShowCountdownTimer)
			{
				CircleCountDown.Create(this);
			}

			AnalyticsModule.SlideInserted(SlideType);
		}

		/// <summary>
		/// The type comes from the SLIDE_TYPE_TAG tag; a value that does not parse, or a type with
		/// no case, returns null. TrueFalse and YesNo slides load as MultipleChoiceSlide.
		/// </summary>
		public static PollingSlide LoadSlide(Slide slide)
		{
			PollingSlide pollingSlide = null;

			Slides.TPSlideType slideType;

			if (Enum.TryParse(slide.Tags[SLIDE_TYPE_TAG], out slideType))
			{
				switch (slideType)
				{
					case Slides.TPSlideType.MultiChoiceSlide:
					case Slides.TPSlideType.TrueFalse:
					case Slides.TPSlideType.YesNo:
						pollingSlide = MultipleChoiceSlide.LoadSlide(slide);
						break;
					case Slides.TPSlideType.ShortAnswerSlide:
						pollingSlide = ShortAnswerSlide.LoadSlide(slide);
						break;
					case Slides.TPSlideType.WordCloudSlideV2:
						pollingSlide = WordCloudSlide.LoadSlide(slide);
						break;
					case Slides.TPSlideType.NumericSlide:
						pollingSlide = NumericResponseSlide.LoadSlide(slide);
						break;
					case Slides.TPSlideType.HotSpot:
						pollingSlide = HotSpotSlide.LoadSlide(slide);
						break;
				}
			}

			if (pollingSlide != null)
			{
				// bool.TryParse sets its out value to false on failure, so a missing or malformed
				// tag leaves live charting off.
				bool.TryParse(slide.Tags[LIVE_CHARTING_TAG], out pollingSlide.liveCharting);

				pollingSlide.chart = TWChart.LoadChart(pollingSlide);
			}

			return pollingSlide;
		}
		
		/// <summary>
		/// Clearing _isDirty here stops InternalProcessLastSelectionData from saving again until
		/// something marks the slide dirty.
		/// </summary>
		public override void Save()
		{
			base.Save();
			_slide.Tags.Add(QUESTION_DATA_TAG, Question.SaveQuestionXML());
			_slide.Tags.Add(LIVE_CHARTING_TAG, liveCharting.ToString());
			_isDirty = false;
		}

		public override bool Dispose()
		{
			// The chart and countdown are only disposed and dropped when the base class reports
			// that disposal took place.
			var disposed = base.Dispose();
			if (disposed)
			{
				if (chart != null)
				{
					chart.Dispose();
					chart = null;
				}
				if (countdown != null)
				{
					countdown.Dispose();
					countdown = null;
				}
			}

			return disposed;
		}

		public override string LorvoniaQuestionID
		{
			get { return Question.guid.ToString(); }
			set
			{
				// Save is needed because the guid lives inside the question XML written to the
				// slide tags.
				Question.guid = value;
				Save();
			}
		}

		public virtual int LivePollingInterval
		{
			get { return 5000; }
		}

		public TWChartType ChartType
		{
			get
			{
				if (chart != null)
				{
					return chart.ChartType;
				}
				return TWChartType.NONE;
			}
		}

		/// <summary>
		/// Reads null when there is no chart, and a set is ignored then; a null value is stored as
		/// the enum default, after which results are cleared and redrawn in the new colours.
		/// </summary>
		public TWColorType? ChartColorType
		{
			get { return chart != null ? chart.ChartColorType : (TWColorType?)null; }
			set
			{
				if (chart != null)
				{
					chart.ChartColorType = value.GetValueOrDefault();
					ClearResults();
					RefreshResults();
				}
			}
		}

		public List<Color> ChartColors(TWResults results)
		{
			if (chart != null)
			{
				return chart.ChartColors(results);
			}
			else
			{
				// The default colours are copied into a new list, so callers can change the result
				// without altering the settings list.
				return new List<Color>(PelvoZo.UserSettings.DefaultChartColors);
			}
		}

		/// <summary>
		/// Reflects whether a countdown exists; true creates a circle countdown, false deletes the
		/// "TPCountdown" shape, and OnUpdate runs only when the value actually changes.
		/// </summary>
		public bool UseCountdownTimer
		{
			get { return Countdown != null; }
			set
			{
				if (UseCountdownTimer != value)
				{
					if (value)
					{
						CircleCountDown.Create(this);
					}
					else
					{
						TWSlideObject.Delete(this, "TPCountdown");
					}
					OnUpdate(null);
				}
			}
		}

		/// <summary>
		/// A live countdown's own time takes precedence over the stored question value; the setter
		/// updates both and saves only when the time differs.
		/// </summary>
		public int CountdownTime
		{
			get
			{
				if (Countdown != null)
				{
					return Countdown.countdownTime;
				}
				else
				{
					return Question.countdowntime;
				}
			}
			set
			{
				if (CountdownTime != value)
				{
					Question.countdowntime = value;
					if (Countdown != null)
					{
						Countdown.SetCountdownTime(value);
					}
					Save();
				}
			}
		}

		public double CorrectPoints
		{
			get { return Question.correctvalue; }
			set
			{
				if (Question.correctvalue != value)
				{
					Question.correctvalue = value;
					Save();
				}
			}
		}

		/// <summary>
		/// The question stores this flag in its own boolean form, converted with ToBoolean and
		/// ToLorvoniaBoolean.
		/// </summary>
		public bool Anonymous
		{
			get { return Question.anonymous.ToBoolean(); }
			set
			{
				if (Anonymous != value)
				{
					Question.anonymous = value.ToLorvoniaBoolean();
					Save();
				}
			}
		}

		/// <summary>
		/// When nothing is cached, each access tries CircleCountDown.Load. A cached visible
		/// countdown is dropped once its "TPCountdown" shape is missing, which is how deleting the
		/// shape is noticed. A SilentCountdown has no shape, so it skips that check.
		/// </summary>
		public TWCountdown Countdown
		{
			get
			{
				if (countdown == null)
				{
					countdown = CircleCountDown.Load(this);
				}
				else
				{
					if (!(countdown is SilentCountdown))
					{
						Shape countdownShape = FindShape("TPCountdown");
						if (countdownShape == null)
						{
							countdown = null;
						}
					}
				}

				return countdown;
			}
		}

		/// <summary>
		/// The silent countdown replaces whatever countdown was cached; ClearSilentCountdown only
		/// drops the reference.
		/// </summary>
		public TWCountdown AddSilentCountdown()
		{
			countdown = SilentCountdown.Create(this);
			return countdown;
		}

		public void ClearSilentCountdown()
		{
			countdown = null;
		}

		/// <summary>
		/// Two stored values map to three states. showresults false gives HIDE whatever
		/// liveCharting holds, and setting HIDE leaves liveCharting untouched. After a change the
		/// chart animations are rebuilt and the slide saved.
		/// </summary>
		public virtual TWResultDisplay ResultDisplay
		{
			get
			{
				if (!Question.showresults.ToBoolean())
				{
					return TWResultDisplay.HIDE;
				}
				else
				{
					if (liveCharting)
					{
						return TWResultDisplay.DURING_POLLING;
					}
					else
					{
						return TWResultDisplay.AFTER_POLLING;
					}
				}
			}
			set
			{
				if (ResultDisplay != value)
				{
					if (value == TWResultDisplay.HIDE)
					{
						Question.showresults = false.ToLorvoniaBoolean();
					}
					else
					{
						Question.showresults = true.ToLorvoniaBoolean();
						if (value == TWResultDisplay.DURING_POLLING)
						{
							liveCharting = true;
						}
						else
						{
							liveCharting = false;
						}
					}

					if (chart != null)
					{
						chart.SetAnimations();
					}
					Save();
				}
			}
		}

		/// <summary>
		/// Only PER_0_DEC counts as PERCENT, and every other data format reads as COUNT; without a
		/// chart the user setting is reported and a set is ignored.
		/// </summary>
		public ChartValueFormat ChartValue
		{
			get
			{
				if (chart == null)
				{
					return PelvoZo.UserSettings.ChartValueFormat;
				}
				else
				{
					if (chart.DataValueFormat == TWDataValueFormat.PER_0_DEC)
					{
						return ChartValueFormat.PERCENT;
					}
					else
					{
						return ChartValueFormat.COUNT;
					}
				}
			}
			set
			{
				if (chart != null)
				{
					if (ChartValue != value)
					{
						if (value == ChartValueFormat.PERCENT)
						{
							chart.DataValueFormat = TWDataValueFormat.PER_0_DEC;
						}
						else
						{
							chart.DataValueFormat = TWDataValueFormat.ABS_COUNT;
						}

						RefreshResults();
					}
				}
			}
		}

		public TWResults LastResults
		{
			get { return lastResults; }
			set { lastResults = value; }
		}

		public TWResults DisplayResults
		{
			// If lastResults is null and this slide is the one being shown, null is returned
			// rather than defaults; defaults appear only for slides not currently showing.
			get { return lastResults != null || ControlModule.CurrentShowSlide == this ? lastResults : DefaultResults; }
		}

		public virtual int ResultsIndex
		{
			get { return 0; }
            set {}
		}

		public virtual bool CanTransitionResults
		{
			get { return false; }
		}

		/// <summary>
		/// Scans every slide of the active presentation in order and returns the first results
		/// slide that uses this question's ID; any exception is logged and gives null.
		/// </summary>
		public Slides.ResultsSlide ResultSlide
		{
			get
			{
				try
				{
					for (int pos = 1; pos <= ControlModule.powerPointApp.ActivePresentation.Slides.Count; pos++)
					{
						var resultsSlide = Slides.ResultsSlide.LoadSlide(ControlModule.powerPointApp.ActivePresentation.Slides[pos]);
						if (resultsSlide != null && resultsSlide.Uses(LorvoniaQuestionID))
						{
							return resultsSlide;
						}
					}
				}
				catch (Exception exc)
				{
					logger.Error(exc, "Attempting to get ResultsSlide");
				}
				return null;
			}
		}

		public virtual bool ShowCorrectAnswers
		{
			get { return true; }
		}

		internal virtual TWChartType ValidateChartType(TWChartType chartType)
		{
			// In this base class every chart type except NONE becomes VERTICAL; subclasses may
			// override this.
			return chartType == TWChartType.NONE ? chartType : TWChartType.VERTICAL;
		}

		internal override void HandleNextSlide()
		{
			// Results stored for this slide are restored only while their set is active; otherwise
			// the defaults and the chart are cleared.
			var set = ResultStorage.FindResults(PPSlide.SlideID);
			if (set != null && set.isActive)
			{
				lastResults = set.results;
			}
			else
			{
				lastResults = null;
				if (chart != null)
				{
					DefaultResults.Clear();
					chart.Clear();
				}
			}

			if (Countdown != null)
			{
				// Resetting the countdown to its own time prepares the timer display for the slide
				// being entered.
				Countdown.SetCountdownTime(Countdown.countdownTime);
			}
		}

		internal override void HandleOnPrevious()
		{
			base.HandleOnPrevious();

			// Going back while this slide owns the running poll ends it and keeps the final
			// results, but unlike HandlePollingClosed it neither stores nor draws them.
			if (ControlModule.pollingSlide == this)
			{
				var question = ControlModule.EndPolling();
				LastResults = question.FinalResults.Trim(100);
				LastResults.FinalResults = true;
			}
		}

		internal override void HandleOnNext()
		{
			base.HandleOnNext();

			// Only the effects that start on the current click are examined, beginning with the
			// first effect for clickIndex.
			var clickIndex = ControlModule.powerPointApp.SlideShowWindows[1].View.GetClickIndex();
			if (ControlModule.powerPointApp.SlideShowWindows[1].View.State == PpSlideShowState.ppSlideShowPaused ||
				ControlModule.powerPointApp.SlideShowWindows[1].View.State == PpSlideShowState.ppSlideShowRunning)
			{
				var seq = ControlModule.powerPointApp.SlideShowWindows[1].View.Slide.TimeLine.MainSequence;
				var anim = seq.FindFirstAnimationForClick(clickIndex);
				while (anim != null)
				{
					if (anim.Shape != null)
					{
						switch (anim.Shape.Name)
						{
							case "TPPolling":
								if (anim.Exit != MsoTriState.msoFalse)
								{
									HandlePollingClosed();
								}
								else
								{
									// A poll whose results were already marked final is not
									// reopened when its entrance animation plays again.
									if (lastResults == null || !lastResults.FinalResults)
										HandlePollingOpened();
								}
								break;
							case "TPCountdown":
								if (anim.Exit != MsoTriState.msoFalse)
								{
									Countdown.EndTimer();
								}
								else
								{
									Countdown.StartTimer(CountdownTime);
								}
								break;
						}
					}

					// Effect indexes are 1-based, so a following effect exists only while Count
					// exceeds the current index. The walk continues only through effects triggered
					// with or after the previous one. For example, with effects 3 (on click), 4
					// (with previous) and 5 (on click), a walk starting at 3 handles 3 and 4 and
					// stops before 5.
					if (seq.Count > anim.Index)
					{
						if (seq[anim.Index + 1].Timing.TriggerType == MsoAnimTriggerType.msoAnimTriggerAfterPrevious ||
							seq[anim.Index + 1].Timing.TriggerType == MsoAnimTriggerType.msoAnimTriggerWithPrevious)
						{
							anim = seq[anim.Index + 1];
						}
						else
						{
							anim = null;
						}
					}
					else
					{
						anim = null;
					}
				}
			}
		}

		/// <summary>
		/// Rebuilds the polling object, chart, countdown and ranking table. The local countdown
		/// shadows the field, which is left as it was.
		/// </summary>
		public override void ConvertMacSlide()
		{
			TWPolling.Create(this);

			if (chart != null)
			{
				chart.Recreate();
				chart.SetAnimations();
				RefreshResults();
			}
			var countdown = CircleCountDown.Load(this);
			if (countdown != null)
			{
				countdown.Recreate();
			}
			var rankingTable = RankingTable.Load(this);
			if (rankingTable != null)
			{
				rankingTable.Recreate();
			}
		}
		
		public override void ProcessLastSelectionData(ControlModule.LastSelectionData sel, bool selectionChanged)
		{
			// ValidateSlide may demote the slide, and the selection is then not processed.
			if (ValidateSlide())
			{
				InternalProcessLastSelectionData(sel, selectionChanged);
			}
		}

		/// <summary>
		/// Saves when the question shape's text changed or the slide is dirty. It then redraws the
		/// chart or countdown if the single selected shape was resized. The recorded size is
		/// updated after each redraw, so only a further resize triggers another. Exceptions are
		/// logged, not thrown.
		/// </summary>
		public void InternalProcessLastSelectionData(ControlModule.LastSelectionData sel, bool selectionChanged)
		{
			try
			{
				if (sel != null)
				{
					bool questionChanged = false;
					if (sel.ShapeNames[0] == QUESTION_SHAPE)
					{
						questionChanged = HasQuestionChanged();
					}

					if (questionChanged || _isDirty)
					{
						Save();
					}
				}

				if (ControlModule.LastSelection != null && ControlModule.LastSelection.ShapeNames.Count == 1 &&
					ControlModule.LastSelection.ShapeNames[0] == RESULTS_SHAPE)
				{
					var shape = FindShape(RESULTS_SHAPE);
					if (ControlModule.LastSelection.ShapeSize != new PointF(shape.Width, shape.Height))
					{
						RefreshResults();
						ControlModule.LastSelection.ShapeSize = new PointF(shape.Width, shape.Height);
					}
				}
				if (ControlModule.LastSelection != null && ControlModule.LastSelection.ShapeNames.Count == 1 &&
					ControlModule.LastSelection.ShapeNames[0] == "TPCountdown")
				{
					var shape = FindShape("TPCountdown");
					if (ControlModule.LastSelection.ShapeSize != new PointF(shape.Width, shape.Height))
					{
						Countdown.Refresh();
						ControlModule.LastSelection.ShapeSize = new PointF(shape.Width, shape.Height);
					}
				}
			}
			catch (Exception exc)
			{
				logger.Error(exc, "During ProcessLastSelectionData");
			}
		}

		/// <summary>
		/// Checks run in this order: a missing chart shape drops the chart, and a missing question
		/// shape demotes the slide and returns false before the countdown is checked. The
		/// UseCountdownTimer assignments act only when they differ from whether Countdown currently
		/// finds a timer.
		/// </summary>
		protected bool InternalBaseValidate()
		{
			//Determine if the results shape has been deleted.
			Shape shape = FindShape(RESULTS_SHAPE);
			if (shape == null)
			{
				chart = null;
			}

			shape = FindShape(QUESTION_SHAPE);
			if (shape == null)
			{
				chart = null;
				DemoteSlide();
				return false;
			}

			//Determine if the countdown shape has been deleted.
			shape = FindShape("TPCountdown");
			if (shape == null)
			{
				countdown = null;
				UseCountdownTimer = false;
			}
			else
			{
				UseCountdownTimer = true;
			}

			return true;
		}

		public virtual bool ValidateSlide()
		{
			return InternalBaseValidate();
		}

		/// <summary>
		/// Before handling the new selection, unsaved data from a selection on another slide that
		/// is not disposed is processed. Position and size are recorded only when exactly one shape
		/// is selected.
		/// </summary>
		public override void HandleWindowSelectionChange(Selection sel)
		{
			// sel can be null if user selects the region outside the slide

			ControlModule.LastSelectionData newSelection = null;
			if (ControlModule.LastSelection != null && ControlModule.LastSelection.SelectedSlide != this &&
				ControlModule.LastSelection.SelectedSlide != null && !ControlModule.LastSelection.SelectedSlide.IsDisposed)
			{
				ControlModule.LastSelection.SelectedSlide.ProcessLastSelectionData(ControlModule.LastSelection, true);
				ControlModule.LastSelection = null;

			}

			if (sel != null)
			{
				// select by clicking on sth
				if (sel.Type == PpSelectionType.ppSelectionShapes || sel.Type == PpSelectionType.ppSelectionText)
				{
					newSelection = new ControlModule.LastSelectionData();
					newSelection.SelectedSlide = this;

					try
					{
						for (int i = 1; i <= sel.ShapeRange.Count; i++)
						{
							newSelection.ShapeNames.Add(sel.ShapeRange[i].Name);
							if (sel.ShapeRange.Count == 1)
							{
								newSelection.ShapeLocation = new PointF(sel.ShapeRange[i].Left, sel.ShapeRange[i].Top);
								newSelection.ShapeSize = new PointF(sel.ShapeRange[i].Width, sel.ShapeRange[i].Height);
							}
						}
					}
					catch (Exception)
					{
						// this exception happens if object in Selection was deleted already (group of 2 objects were deleted)
						newSelection = null;
					}
				}
			}

			if (newSelection == null)
			{
				// deselected - e.g. clicked on non-TW shape or slide background or selection changed to another slide (process previous slide's unsaved data)
				ProcessLastSelectionData(ControlModule.LastSelection, true);
				TaskPaneModule.SettingsPane.UpdatePanel();
				ControlModule.LastSelection = null;
			}
			else
			{
				// selection was 'unchanged' if clicked 2nd time on the same shape or something else was selected in multi-selection
				if (ControlModule.LastSelection != null)
				{
					// Names still selected are removed from the previous selection; whatever
					// remains was deselected. For example, previous {A, B} and new {B} leave {A},
					// which is then processed.
					foreach (var item in newSelection.ShapeNames)
					{
						if (ControlModule.LastSelection.ShapeNames.Contains(item))
						{
							ControlModule.LastSelection.ShapeNames.Remove(item);
						}
					}

					if (ControlModule.LastSelection.ShapeNames.Count > 0)
					{
						ProcessLastSelectionData(ControlModule.LastSelection, true);
						TaskPaneModule.SettingsPane.UpdatePanel();
					}
				}
			}

			if (newSelection != null && newSelection.ShapeNames.Count == 1)
			{
				if (newSelection.ShapeNames[0] == QUESTION_SHAPE)
				{
					var shape = FindShape(QUESTION_SHAPE);
					// A question shape still showing the placeholder text gets its text selected,
					// so typing replaces it.
					if (shape.TextFrame.TextRange.Text == Translations.EnterQuestionText)
					{
						shape.TextFrame.TextRange.Select();
					}
				}
				else if (newSelection.ShapeNames[0] == ANSWERS_SHAPE)
				{
					var shape = FindShape(ANSWERS_SHAPE);
					// The answers shape counts as untouched when nothing but whitespace remains
					// after every placeholder occurrence is removed.
					if (String.IsNullOrEmpty(shape.TextFrame.TextRange.Text.Replace(Translations.EnterAnswerText, "").Trim()))
					{
						shape.TextFrame.TextRange.Select();
					}
				}
			}

			ControlModule.LastSelection = newSelection;
		}

		internal override void HandleColorSchemeChanged()
		{
			base.HandleColorSchemeChanged();

			//If it has a countdown, recalcuate the countdown style
			if (Countdown != null)
			{
				// Setting the countdown time again recalculates the countdown style for the new
				// colours.
				Countdown.SetCountdownTime(CountdownTime);
			}

			RefreshResults();
		}

		/// <summary>
		/// Polling has begun, start background work to get polling results
		/// </summary>
		internal virtual void HandlePollingOpened()
		{
			// ClearResults also marks any stored result set inactive, so HandleNextSlide will not
			// restore earlier results for this slide.
			ControlModule.StartPolling(this, Question);
			ClearResults();
		}

		/// <summary>
		/// Close polling (if necessary) and then collect the results for this poll.
		/// </summary>
		internal virtual void HandlePollingClosed()
		{
			// Does nothing unless this slide owns the running poll. Results are stored only when
			// at least one response arrived, and the time taken to draw them and update linked
			// slides is reported to analytics.
			if (ControlModule.pollingSlide == this)
			{
				var question = ControlModule.EndPolling();
				LastResults = question.FinalResults.Trim(100);
				LastResults.FinalResults = true;

				if (LastResults.responseCount > 0)
				{
					ResultStorage.AddResult(PPSlide.SlideID, LastResults, question);
				}

                DateTime t = DateTime.Now;
				ShowResults(LastResults);
				UpdateLinkedSlides();
                TWAnalytics.SetChartGenerationTime((DateTime.Now - t).TotalMilliseconds);
			}
		}

		/// <summary>
		/// Clean up slides.
		/// </summary>
		internal void ClearResults()
		{
			// Each read of DefaultResults builds a fresh placeholder result, so this never shares
			// an object with earlier defaults.
			LastResults = DefaultResults;
			var set = ResultStorage.FindResults(PPSlide.SlideID);
			if (set != null)
			{
				set.isActive = false;
			}

			if (chart != null)
			{
				chart.Clear();

				// The ranking table is cleared only when a chart exists.
				var rankingTable = RankingTable.Load(this);
				if (rankingTable != null)
				{
					rankingTable.Clear();
				}
			}
		}


		/// <summary>
		/// Without a chart nothing is drawn, including the ranking table.
		/// </summary>
		protected virtual void InternalShowResults(TWResults results)
		{
			if (chart != null)
			{
				chart.ShowResults(results);

				var rankingTable = RankingTable.Load(this);
				if (rankingTable != null)
				{
					rankingTable.ShowResults(results);
				}
			}
		}

		internal void RefreshResults()
		{
			if (lastResults == null)
			{
				var response = DefaultResults;
				InternalShowResults(response);
			}
			else
			{
				InternalShowResults(lastResults);
			}
		}

		internal virtual void UpdateLinkedSlides()
		{

		}

		/// <summary>
		/// Enable the use of default results. This is for slides not yet presented.
		/// </summary>
		internal virtual TWResults DefaultResults
		{
			get
			{
				var question = TWBaseQuestion.CreateQuestion(Question);
				question.AddResponse("unknown", "1");
				var result = question.FinalResults;
				result.Defaults = true;
				return result;
			}
		}

		public virtual int PageSize
		{
			get { return 0; }
		}

		#region IResultSource Members

		ChartValueFormat IResultSource.ChartValue
		{
			get
			{
				return ChartValue;
			}
		}

		#endregion

		internal void ShowResults(TWResults results)
		{
			InternalShowResults(results);
		}

		/// <summary>
		/// Tabs become spaces before control characters are removed, because a tab is itself a
		/// control character and would otherwise join words. For example "What\tis\r" becomes "What
		/// is". The model is updated but not saved; the caller saves. A missing question shape
		/// gives false.
		/// </summary>
		public bool HasQuestionChanged()
		{
			bool hasChanged = false;

			Shape questionShape = FindShape(QUESTION_SHAPE);
			if (questionShape != null)
			{
                string question = questionShape.TextFrame.TextRange.Text;

                // NB: We never want tabs in our questions
                question = question.Replace("\t", " ");

                //Remove the control characters from the question text
                question = new string(question.Where(c => !char.IsControl(c)).ToArray());

                if (!string.Equals(question, Question.questiontext))
				{
					Question.questiontext = question;
					EasterEggs.CheckQuestionText(question);
					hasChanged = true;
				}
			}

			return hasChanged;
		}

		internal static void ClearEmptyParagraphs(TextRange textRange)
		{
			//Remove any empty paragraphs for each individual paragraph
			int count = 0;
			count = textRange.Count;
			// Paragraphs are visited from the last index down to 1, so deleting one does not shift
			// the indexes still to be visited.
			for (int index = count; index >= 1; index -= 1)
			{
				if (string.IsNullOrEmpty(textRange.Paragraphs(index, -1).Text.Replace("\r", "")))
				{
					textRange.Paragraphs(index, -1).Delete();
				}
				else if (string.IsNullOrEmpty(textRange.Paragraphs(index, -1).Text.Replace("\r\n", "")))
				{
					textRange.Paragraphs(index, -1).Delete();
				}
			}

			//Remove the trailing line feed or carrage return
			if (textRange.Text.EndsWith("\r"))
			{
				textRange.Characters(textRange.Length, 1).Delete();
			}
			else if (textRange.Text.EndsWith("\r\n"))
			{
				textRange.Characters(textRange.Length, 2).Delete();
			}

			//Remove ^m for the last paragraph
			if (textRange.Paragraphs(textRange.Count, -1).Text.Replace("\r", "") != textRange.Paragraphs(textRange.Count, -1).Text)
			{
				textRange.Paragraphs(textRange.Count, -1).Text = textRange.Paragraphs(textRange.Count, -1).Text.Replace("\r", "");
			}

			//Remove ^l for the last paragraph
			else if (textRange.Paragraphs(textRange.Count, -1).Text.Replace("\r\n", "") != textRange.Paragraphs(textRange.Count, -1).Text)
			{
				textRange.Paragraphs(textRange.Count, -1).Text = textRange.Paragraphs(textRange.Count, -1).Text.Replace("\r\n", "");
			}

			//Remove the paragraphs over a certain point by deleting from the point it was after
			if (textRange.Count > 10)
			{
				textRange.Paragraphs(11, textRange.Count - 10).Delete();
			}
		}
	}
}
