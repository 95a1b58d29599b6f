/*
 * Shows and edits question settings for the slides held in a TWSelectedSlides selection. SetSlide
 * swaps the selection and re-subscribes to its Update event, so every reported change redraws the
 * panel through UpdatePanel. UpdatePanel calls UpdateMultichoice, UpdateShortAnswer,
 * UpdateNumericResponse and UpdateHotSpot, which show or collapse sections depending on which
 * slide types are present and whether a single slide of a type is selected. Control handlers write
 * each edit straight back to the selection or to its single slide. Numeric minimum and maximum
 * edits are only marked pending while typing, and are written on focus loss or on the next numeric
 * refresh.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using QualeNo.Slides;
using QualeNo.Utilities;
using ValvoTia;
using NLog;
namespace QualeNo.UserInterface
{
  public partial class TWTaskPaneWPF : UserControl
  {
    /// <summary>
    /// Used only to log failures while scanning for a results slide in UpdateShortAnswer.
    /// </summary>
    private static Logger logger = LogManager.GetCurrentClassLogger();

    /// <summary>
    /// Selection being edited, set only through SetSlide. When it is null, or its allSlides list is
    /// empty, UpdatePanel shows the no-selection label instead of the settings.
    /// </summary>
    TWSelectedSlides currentSlides = null;
    /// <summary>
    /// Set by the maximum and minimum value-changed handlers. Cleared by SetSlide, by the matching
    /// LostFocus handler, or by UpdateNumericResponse once a value is written.
    /// UpdateNumericResponse clears both flags after writing either one, so when both are pending,
    /// only the minimum is written in that pass.
    /// </summary>
    private bool hasPendingMaxChange = false;
    private bool hasPendingMinChange = false;

    /// <summary>
    /// Checkboxes for answer positions 0 to 9, in that order. A box's index in this list is the
    /// answer index passed to IsCorrect and SetCorrect, so at most ten answers get boxes.
    /// </summary>
    private List<CheckBox> chkAnswers = new List<CheckBox>();

    public TWTaskPaneWPF()
    {
      InitializeComponent();
      // Order matters here, because ChkAnswer_CheckedChanged finds the answer index from a box's
      // position in this list.
      chkAnswers.Add(chkCorrect_0);
      chkAnswers.Add(chkCorrect_1);
      chkAnswers.Add(chkCorrect_2);
      chkAnswers.Add(chkCorrect_3);
      chkAnswers.Add(chkCorrect_4);
      chkAnswers.Add(chkCorrect_5);
      chkAnswers.Add(chkCorrect_6);
      chkAnswers.Add(chkCorrect_7);
      chkAnswers.Add(chkCorrect_8);
      chkAnswers.Add(chkCorrect_9);
      foreach (CheckBox cb in chkAnswers)
      {
        // Checked and Unchecked share one handler, which reads IsChecked for the new state. These
        // events also fire when UpdateMultichoice sets IsChecked to a different value, so the
        // handler then saves that state back to the slide.
        cb.Checked += new RoutedEventHandler(ChkAnswer_CheckedChanged);
        cb.Unchecked += new RoutedEventHandler(ChkAnswer_CheckedChanged);
      }

      // The numeric input behaviour raises a routed OnValueChangedEvent. The points, correct-value
      // and countdown handlers read the parsed value from e.OriginalSource rather than from the
      // text.
      txtPoints.AddHandler(BelriDex.UserInterface.Behaviors.TextBoxNumericInputBehavior.OnValueChangedEvent, new RoutedEventHandler(txtPoints_ValueChanged));
      txtCorrectValue.AddHandler(BelriDex.UserInterface.Behaviors.TextBoxNumericInputBehavior.OnValueChangedEvent, new RoutedEventHandler(txtCorrectValue_ValueChanged));
      txtMinimum.AddHandler(BelriDex.UserInterface.Behaviors.TextBoxNumericInputBehavior.OnValueChangedEvent, new RoutedEventHandler(txtMinimum_ValueChanged));
      txtMaximum.AddHandler(BelriDex.UserInterface.Behaviors.TextBoxNumericInputBehavior.OnValueChangedEvent, new RoutedEventHandler(txtMaximum_ValueChanged));
      txtCountdownSeconds.AddHandler(BelriDex.UserInterface.Behaviors.TextBoxNumericInputBehavior.OnValueChangedEvent, new RoutedEventHandler(txtCountdownSeconds_ValueChanged));

    }

    /// <summary>
    /// Unhooks Update from the previous selection before replacing it, so the old selection no
    /// longer redraws this panel. Pending minimum and maximum edits are dropped because they
    /// belonged to the previous numeric slide. Passing null leads to the no-selection view.
    /// </summary>
    internal void SetSlide(TWSelectedSlides slides)
    {
      if (currentSlides != null)
      {
        currentSlides.Update -= CurrentSlides_Update;
      }
      this.hasPendingMinChange = false;
      this.hasPendingMaxChange = false;
      this.currentSlides = slides;
      if (currentSlides != null)
      {
        currentSlides.Update += CurrentSlides_Update;
      }
      UpdatePanel();
    }

    private void CurrentSlides_Update(object sender, EventArgs e)
    {
      UpdatePanel();
    }

    /// <summary>
    /// Appends a slide count to a section heading. A count of 1 appends OneSlide; above 1 it
    /// appends XSlides, formatted with an empty first argument and the count second; 0 or less
    /// returns the heading unchanged. For example, a count of 3 gives the heading, a space, and
    /// XSlides filled with "" and "3".
    /// </summary>
    private string SectionTitle(string mainTitle, int slideCount)
    {
      string result = mainTitle;
      if (slideCount == 1)
      {
        result += " " + Translations.OneSlide;
      }
      else if (slideCount > 1)
      {
        result += " " + string.Format(Translations.XSlides, string.Empty, slideCount.ToString());
      }
      return result;
    }

    /// <summary>
    /// Rebuilds every control from currentSlides. Type headings appear only when the selection
    /// mixes slide types; the numeric-response and hot-spot headings also need at least one such
    /// slide. The per-type helpers run before the chart section, and that section can override
    /// visibility they set, such as pnlChartLabels and pnlChartValue.
    /// </summary>
    public void UpdatePanel()
    {
      // An empty selection is handled the same way as no selection.
      if (currentSlides == null || currentSlides.allSlides.Count == 0)
      {
        lblTitle.Text = Translations.QuestionSettings_NotApplicable;
        pnlQuestion.Visibility = Visibility.Collapsed;
        lblTitle.Visibility = Visibility.Collapsed;
        lblNoSelection.Visibility = Visibility.Visible;
        return;
      }
      lblTitle.Text = currentSlides.Title;
      lblTitle.Visibility = Visibility.Visible;
      lblNoSelection.Visibility = Visibility.Collapsed;

      lblScoringSettings.Visibility = (currentSlides.MultipleSlideTypes) ? Visibility.Visible : Visibility.Collapsed;
      lblScoringSettings.Text = SectionTitle(Translations.ScoringSettings, currentSlides.pollingSlides.Count);
      chkAnonymous.IsChecked = currentSlides.Anonymous;
      // Scoring options show only for an explicit false. An indeterminate (null) anonymous value
      // hides them, just as true does.
      pnlInnerScoring.Visibility = (chkAnonymous.IsChecked == false) ? Visibility.Visible : Visibility.Collapsed;
      lblMultipleChoice.Visibility = (currentSlides.MultipleSlideTypes) ? Visibility.Visible : Visibility.Collapsed;
      lblMultipleChoice.Text = SectionTitle(Translations.MultipleChoice, currentSlides.multipleChoiceSlides.Count);
      lblShortAnswer.Visibility = (currentSlides.MultipleSlideTypes) ? Visibility.Visible : Visibility.Collapsed;
      lblShortAnswer.Text = SectionTitle(Translations.ShortAnswer, currentSlides.shortAnswerSlides.Count);
      lblWordCloud.Visibility = (currentSlides.MultipleSlideTypes) ? Visibility.Visible : Visibility.Collapsed;
      lblWordCloud.Text = SectionTitle(Translations.Wordcloud, currentSlides.wordCloudSlides.Count);
      lblNumericResponse.Visibility = (currentSlides.MultipleSlideTypes && currentSlides.numericResponseSlides.Count > 0) ? Visibility.Visible : Visibility.Collapsed;
      lblNumericResponse.Text = SectionTitle(Translations.NumericResponse, currentSlides.numericResponseSlides.Count);
      lblHotSpot.Visibility = (currentSlides.MultipleSlideTypes && currentSlides.hotSpotSlides.Count > 0) ? Visibility.Visible : Visibility.Collapsed;
      lblHotSpot.Text = SectionTitle(Translations.HotSpot, currentSlides.hotSpotSlides.Count);

      lblOtherSettings.Visibility = (currentSlides.MultipleSlideTypes) ? Visibility.Visible : Visibility.Collapsed;

      pnlQuestion.Visibility = Visibility.Visible;

      chkUseCountdown.IsChecked = currentSlides.UseCountdownTimer;
      chkAutoStartCountdown.IsChecked = currentSlides.AutoStartCountdown;
      // The countdown panel is enabled when the box is checked or indeterminate; only an explicit
      // false disables it.
      pnlCountdown.IsEnabled = chkUseCountdown.IsChecked != false;
      txtPoints.Text = currentSlides.CorrectPoints.ToString();
      txtCountdownSeconds.Text = currentSlides.CountdownTime.ToString();

      // These are defaults reset on each redraw; the helpers and the chart section below may
      // change them again.
      pnlChartValue.Visibility = Visibility.Visible;
      btnAddChart.Visibility = Visibility.Collapsed;
      pnlOptions.Visibility = Visibility.Visible;
      btnResultSlide.Visibility = Visibility.Collapsed;

      UpdateMultichoice();
      UpdateShortAnswer();
      UpdateNumericResponse();
      UpdateHotSpot();

      // A single polling slide without a chart hides all chart options. A lone hot-spot slide
      // still offers the results display choice, while any other single slide shows the button to
      // insert a chart instead.
      if (currentSlides.pollingSlides.Count == 1 && currentSlides.pollingSlides[0].chart == null)
      {
        pnlChartLabels.Visibility = Visibility.Collapsed;
        pnlChartValue.Visibility = Visibility.Collapsed;
        pnlChartType.Visibility = Visibility.Collapsed;
        pnlChartColors.Visibility = Visibility.Collapsed;
        btnSetColors.Visibility = Visibility.Collapsed;
        if (currentSlides.SoloHotSpotSlide != null)
        {
          pnlShowResults.Visibility = Visibility.Visible;
          btnAddChart.Visibility = Visibility.Collapsed;
        }
        else
        {
          pnlShowResults.Visibility = Visibility.Collapsed;
          btnAddChart.Visibility = Visibility.Visible;
        }
        // Maps CHARTONLY, TEXTONLY and CHARTANDTEXT to items 0, 1 and 2, mirroring
        // cboShowResults_SelectionChanged; null clears the selection with -1.
        switch (currentSlides.ResultDisplay)
        {
          case TWResultDisplay.CHARTONLY:
            cboShowResults.SelectedIndex = 0;
            break;
          case TWResultDisplay.TEXTONLY:
            cboShowResults.SelectedIndex = 1;
            break;
          case TWResultDisplay.CHARTANDTEXT:
            cboShowResults.SelectedIndex = 2;
            break;
          case null:
            cboShowResults.SelectedIndex = -1;
            break;
        }
      }
      else
      {   // more than 1 question -OR- questions that can't make a chart
        // When every polling slide is a word cloud or a hot spot, the counts match. For example, 3
        // polling slides made up of 2 word clouds and 1 hot spot give 3 == 2 + 1, so the value and
        // color choices are hidden.
        if (currentSlides.pollingSlides.Count == currentSlides.wordCloudSlides.Count + currentSlides.hotSpotSlides.Count)
        {
          // only word clouds and hot spots so chart Value not relevant
          pnlChartValue.Visibility = Visibility.Collapsed;
          pnlChartColors.Visibility = Visibility.Collapsed;
        }
        else
        {
          pnlChartValue.Visibility = Visibility.Visible;
          pnlChartColors.Visibility = Visibility.Visible;
          // A null ChartValue gives -1, PERCENT gives item 1, and any other value gives item 0,
          // which cboChartValue_SelectionChanged maps back to COUNT.
          if (!currentSlides.ChartValue.HasValue)
          {
            cboChartValue.SelectedIndex = -1;
          }
          else
          {
            if (currentSlides.ChartValue == ChartValueFormat.PERCENT)
            {
              cboChartValue.SelectedIndex = 1;
            }
            else
            {
              cboChartValue.SelectedIndex = 0;
            }
          }
        }
        // LOW_CONTRAST is item 1 and COLOR_BLIND item 2. Any other value is item 0, which is
        // written back as SCHEME, and null gives -1.
        if (!currentSlides.ChartColors.HasValue)
        {
          cboChartColors.SelectedIndex = -1;
        }
        else
        {
          if (currentSlides.ChartColors == TWColorType.LOW_CONTRAST)
          {
            cboChartColors.SelectedIndex = 1;
          }
          else if (currentSlides.ChartColors == TWColorType.COLOR_BLIND)
          {
            cboChartColors.SelectedIndex = 2;
          }
          else
          {
            cboChartColors.SelectedIndex = 0;
          }
        }
        // The set-colors button appears only when the selection reports defined colors;
        // cboChartColors_SelectionChanged repeats the same test.
        btnSetColors.Visibility = (currentSlides.HasDefinedColors) ? Visibility.Visible : Visibility.Collapsed;
        pnlShowResults.Visibility = Visibility.Visible;
        switch (currentSlides.ResultDisplay)
        {
          case TWResultDisplay.CHARTONLY:
            cboShowResults.SelectedIndex = 0;
            break;
          case TWResultDisplay.TEXTONLY:
            cboShowResults.SelectedIndex = 1;
            break;
          case TWResultDisplay.CHARTANDTEXT:
            cboShowResults.SelectedIndex = 2;
            break;
          case null:
            cboShowResults.SelectedIndex = -1;
            break;
        }
      }

      pnlQuestion.Visibility = Visibility.Visible;
    }

    /// <summary>
    /// Does its work only when at least one multiple-choice slide is selected; otherwise it just
    /// collapses the labels and multiple-choice panels.
    /// </summary>
    private void UpdateMultichoice()
    {
      if (currentSlides.multipleChoiceSlides.Count > 0)
      {
        chkShowCorrectAnswer.Visibility = Visibility.Visible;
        chkShowCorrectAnswer.IsChecked = currentSlides.UseCorrectAnswerIndicators;
        chkMultipleResponse.IsChecked = currentSlides.IsMultipleResponse;
        // VERTICAL, RESPONSESONLY, DOUGHNUT, HORIZONTAL and PIE map to items 0 to 4, the same
        // order cboChartType_SelectionChanged uses. A null or unlisted type shows the literal text
        // "Mixed" with no selected item.
        if (currentSlides.ChartType.HasValue)
        {
          switch (currentSlides.ChartType)
          {
            case TWChartType.VERTICAL:
              cboChartType.SelectedIndex = 0;
              break;
            case TWChartType.RESPONSESONLY:
              cboChartType.SelectedIndex = 1;
              break;
            case TWChartType.DOUGHNUT:
              cboChartType.SelectedIndex = 2;
              break;
            case TWChartType.HORIZONTAL:
              cboChartType.SelectedIndex = 3;
              break;
            case TWChartType.PIE:
              cboChartType.SelectedIndex = 4;
              break;
            default:
              cboChartType.SelectedIndex = -1;
              cboChartType.Text = "Mixed";
              break;
          }
        }
        else
        {
          cboChartType.SelectedIndex = -1;
          cboChartType.Text = "Mixed";
        }
        // True selects item 0, false selects item 1 and null clears the choice, matching
        // cboChartLabels_SelectionChanged.
        if (!currentSlides.UseBulletsOnChart.HasValue)
        {
          cboChartLabels.SelectedIndex = -1;
        }
        else
        {
          if (currentSlides.UseBulletsOnChart == true)
          {
            cboChartLabels.SelectedIndex = 0;
          }
          else
          {
            cboChartLabels.SelectedIndex = 1;
          }
        }
        // Answer boxes and the result-slide button apply only to a single multiple-choice slide.
        // Boxes past the question's answer count are collapsed, so a question with 4 answers shows
        // boxes 0 to 3.
        if (currentSlides.SoloMultipleChoiceSlide != null)
        {
          pnlAnswers.Visibility = Visibility.Visible;
          lblScoring.Visibility = Visibility.Visible;
          for (int i = 0; i < chkAnswers.Count; i++)
          {
            if (i < currentSlides.SoloMultipleChoiceSlide.MCQuestion.answers.answer.Count)
            {
              chkAnswers[i].Visibility = Visibility.Visible;
              chkAnswers[i].IsChecked = currentSlides.SoloMultipleChoiceSlide.IsCorrect(i);
            }
            else
            {
              chkAnswers[i].Visibility = Visibility.Collapsed;
            }
          }
          btnResultSlide.Visibility = Visibility.Visible;
          // The label toggles between adding and removing to match btnResultSlide_Click, which
          // deletes an existing result slide or prompts to insert one.
          if (currentSlides.SoloMultipleChoiceSlide.ResultSlide == null)
          {
            btnResultSlide.Content = Translations.AddResultSlide;
          }
          else
          {
            btnResultSlide.Content = Translations.RemoteResultSlide;
          }
        }
        else
        {
          pnlAnswers.Visibility = Visibility.Collapsed;
        }
        pnlChartLabels.Visibility = (currentSlides.HasChartLabels) ? Visibility.Visible : Visibility.Collapsed;
        pnlChartType.Visibility = Visibility.Visible;
        pnlMultipleChoice.Visibility = Visibility.Visible;
      }
      else
      {
        pnlChartLabels.Visibility = Visibility.Collapsed;
        pnlMultipleChoice.Visibility = Visibility.Collapsed;
      }
    }

    /// <summary>
    /// Shows the short-answer panel first, then collapses it at the end only when there are no
    /// short-answer slides and no single short-answer or word-cloud slide. The word cloud panel
    /// depends only on whether any word-cloud slides are present.
    /// </summary>
    private void UpdateShortAnswer()
    {
      pnlShortAnswer.Visibility = Visibility.Visible;

      if (currentSlides.shortAnswerSlides.Count > 0)
      {
        chkCaseSensitive.Visibility = Visibility.Visible;
        chkCaseSensitive.IsChecked = currentSlides.CaseSensitive;
      }
      else
      {
        chkCaseSensitive.Visibility = Visibility.Collapsed;
      }
      if (currentSlides.wordCloudSlides.Count > 0)
      {
        pnlWordCloud.Visibility = Visibility.Visible;
        chkWordCloudCaseSensitive.Visibility = Visibility.Visible;
        chkWordCloudCaseSensitive.IsChecked = currentSlides.WordCloudCaseSensitive;
      }
      else
      {
        pnlWordCloud.Visibility = Visibility.Collapsed;
        chkWordCloudCaseSensitive.Visibility = Visibility.Collapsed;
      }

      // Keyword editing needs a single slide. A lone short-answer slide is used first; otherwise a
      // lone word-cloud slide goes into the same ShortAnswerSlide variable.
      ShortAnswerSlide soloSAslide = currentSlides.SoloShortAnswerSlide;
      if (soloSAslide == null) { soloSAslide = currentSlides.SoloWordCloudSlide; }
      if (soloSAslide != null)
      {
        pnlKeywords.Visibility = Visibility.Visible;
        // Keywords are joined with a semicolon and a line break. Setting Text raises
        // txtKeywords_TextChanged, which splits on semicolons and trims, so the line breaks are
        // dropped when the keywords are read back.
        txtKeywords.Text = string.Join(";\r\n", soloSAslide.Keywords.ToArray());
        try
        {
          // Runs over the presentation's slides from 1 to Count, loading each as a results slide,
          // and stops at the first one that uses this question's ID. Any exception is logged and
          // the panel update carries on.
          for (int i = 1; i <= soloSAslide.PPSlide.Parent.Slides.Count; i++)
          {
            QualeNo.Slides.ResultsSlide testRS = QualeNo.Slides.ResultsSlide.LoadSlide(soloSAslide.PPSlide.Parent.Slides[i]);
            if (testRS != null)
            {
              if (testRS.Uses(soloSAslide.LorvoniaQuestionID))
              {
                break;
              }
            }
          }
        }
        catch (Exception e)
        {
          logger.Error(e, "Attempting to show ResultsSlide results");
        }
        // Chart value is hidden when the short-answer and word-cloud counts are equal.
        // UpdatePanel's chart section runs afterwards and sets pnlChartValue again.
        pnlChartValue.Visibility = (currentSlides.shortAnswerSlides.Count == currentSlides.wordCloudSlides.Count)
            ? Visibility.Collapsed : Visibility.Visible;
      }
      else
      {
        pnlKeywords.Visibility = Visibility.Collapsed;
      }
      if (chkCaseSensitive.Visibility == Visibility.Collapsed && soloSAslide == null)
      {
        pnlShortAnswer.Visibility = Visibility.Collapsed;
      }
    }

    /// <summary>
    /// Before redisplaying, writes a pending minimum or maximum from the text boxes into the single
    /// numeric-response slide. If a setter throws, the exception is swallowed and the flags stay
    /// set, so a later call or focus loss tries again.
    /// </summary>
    private void UpdateNumericResponse()
    {

      if (currentSlides.SoloNumericResponseSlide != null)
      {
        try
        {
          if (hasPendingMinChange)
          {
            currentSlides.SoloNumericResponseSlide.MinValue = DoubleOrNull(txtMinimum.Text);
            hasPendingMinChange = false;
            hasPendingMaxChange = false;
          }
          if (hasPendingMaxChange)
          {
            currentSlides.SoloNumericResponseSlide.MaxValue = DoubleOrNull(txtMaximum.Text);
            hasPendingMaxChange = false;
            hasPendingMinChange = false;
          }
        }
        catch (Exception)
        {
          // too soon to record the value - we're in process of typing - ignore.
        }
        // RANGE selects item 1 and refills the minimum and maximum boxes from the slide; any other
        // method selects item 0 and refills the single-value box. Changing SelectedIndex raises
        // cboNumericScoring_SelectionChanged, which sets the same method and calls this method
        // again.
        if (currentSlides.SoloNumericResponseSlide.ScoringMethod == NumericResponseSlide.NumericScoringMethod.RANGE)
        {
          cboNumericScoring.SelectedIndex = 1;      // range
          txtMinimum.Text = currentSlides.SoloNumericResponseSlide.MinValue.ToString();
          txtMaximum.Text = currentSlides.SoloNumericResponseSlide.MaxValue.ToString();
        }
        else
        {
          cboNumericScoring.SelectedIndex = 0;      // value
          txtCorrectValue.Text = currentSlides.SoloNumericResponseSlide.AcceptableValue.ToString();
        }
        bool isRange = (currentSlides.SoloNumericResponseSlide.ScoringMethod == NumericResponseSlide.NumericScoringMethod.RANGE);
        pnlRange.Visibility = isRange ? Visibility.Visible : Visibility.Collapsed;
        txtCorrectValue.Visibility = !isRange ? Visibility.Visible : Visibility.Collapsed;
        pnlNumericResponse.Visibility = Visibility.Visible;
      }
      else
      {
        pnlNumericResponse.Visibility = Visibility.Collapsed;
      }

    }
    /// <summary>
    /// With a single hot-spot slide, the insert and clear buttons appear and the hot-spot heading
    /// is hidden. With several, the buttons hide and the heading shows, overriding what UpdatePanel
    /// gave lblHotSpot.
    /// </summary>
    private void UpdateHotSpot()
    {
      if (currentSlides.hotSpotSlides.Count > 0)
      {
        pnlHotSpot.Visibility = Visibility.Visible;
        if (currentSlides.SoloHotSpotSlide != null)
        {
          btnClearSpots.Visibility = Visibility.Visible;
          btnInsertSpot.Visibility = Visibility.Visible;
          lblHotSpot.Visibility = Visibility.Collapsed;
        }
        else
        {
          btnClearSpots.Visibility = Visibility.Collapsed;
          btnInsertSpot.Visibility = Visibility.Collapsed;
          lblHotSpot.Visibility = Visibility.Visible;
        }
      }
      else
      {
        pnlHotSpot.Visibility = Visibility.Collapsed;
      }
    }


    /// <summary>
    /// Writes the tri-state value straight to the selection. Here scoring stays visible for
    /// unchecked or indeterminate and hides only when checked.
    /// </summary>
    private void chkAnonymous_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.Anonymous = chkAnonymous.IsChecked;
      pnlInnerScoring.Visibility = (chkAnonymous.IsChecked != true) ? Visibility.Visible : Visibility.Collapsed;
    }

    private void chkMultipleResponse_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.IsMultipleResponse = chkMultipleResponse.IsChecked;
    }

    private void chkShowCorrectAnswer_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.UseCorrectAnswerIndicators = chkShowCorrectAnswer.IsChecked;
    }

    private void chkShowCorrectAreas_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.ShowCorrectAreas = chkShowCorrectAreas.IsChecked;
    }

    /// <summary>
    /// Stores the tri-state value and uses the same rule as UpdatePanel: only an explicit false
    /// disables the countdown panel.
    /// </summary>
    private void chkUseCountdown_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.UseCountdownTimer = chkUseCountdown.IsChecked;
      pnlCountdown.IsEnabled = chkUseCountdown.IsChecked != false;
    }

    private void chkAutoStartCountdown_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.AutoStartCountdown = chkAutoStartCountdown.IsChecked;
    }

    /// <summary>
    /// The sender's position in chkAnswers gives the answer index, and a null IsChecked counts as
    /// not correct. The slide is saved after each change, which requires SoloMultipleChoiceSlide to
    /// be non-null.
    /// </summary>
    private void ChkAnswer_CheckedChanged(object sender, RoutedEventArgs e)
    {
      int index = chkAnswers.IndexOf((CheckBox)sender);
      currentSlides.SoloMultipleChoiceSlide.SetCorrect(index, ((CheckBox)sender).IsChecked ?? false);
      currentSlides.SoloMultipleChoiceSlide.Save();
    }

    private void chkCaseSensitive_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.CaseSensitive = chkCaseSensitive.IsChecked;
    }

    private void chkWordCloudCaseSensitive_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.WordCloudCaseSensitive = chkWordCloudCaseSensitive.IsChecked;
    }

    /// <summary>
    /// Maps items 0 to 4 back to chart types, then redraws the panel. Index -1, as set for mixed
    /// types, writes nothing and skips the redraw.
    /// </summary>
    private void cboChartType_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      switch (cboChartType.SelectedIndex)
      {
        case 0: currentSlides.ChartType = TWChartType.VERTICAL; break;
        case 1: currentSlides.ChartType = TWChartType.RESPONSESONLY; break;
        case 2: currentSlides.ChartType = TWChartType.DOUGHNUT; break;
        case 3: currentSlides.ChartType = TWChartType.HORIZONTAL; break;
        case 4: currentSlides.ChartType = TWChartType.PIE; break;
      }
      if (cboChartType.SelectedIndex != -1)
      {
        UpdatePanel();
      }
    }

    /// <summary>
    /// Index -1 leaves UseBulletsOnChart unchanged.
    /// </summary>
    private void cboChartLabels_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      switch (cboChartLabels.SelectedIndex)
      {
        case 0: currentSlides.UseBulletsOnChart = true; break;
        case 1: currentSlides.UseBulletsOnChart = false; break;
      }
    }

    /// <summary>
    /// Each branch writes the scoring method and then refreshes the numeric section, so pnlRange or
    /// the single-value box swaps in; -1 does nothing. Requires a single numeric-response slide.
    /// </summary>
    private void cboNumericScoring_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      switch (cboNumericScoring.SelectedIndex)
      {
        case 0:
          currentSlides.SoloNumericResponseSlide.ScoringMethod = NumericResponseSlide.NumericScoringMethod.VALUE;
          UpdateNumericResponse();
          break;
        case 1:
          currentSlides.SoloNumericResponseSlide.ScoringMethod = NumericResponseSlide.NumericScoringMethod.RANGE;
          UpdateNumericResponse();
          break;
      }
    }

    /// <summary>
    /// Index -1 leaves ChartValue unchanged.
    /// </summary>
    private void cboChartValue_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      switch (cboChartValue.SelectedIndex)
      {
        case 0: currentSlides.ChartValue = ChartValueFormat.COUNT; break;
        case 1: currentSlides.ChartValue = ChartValueFormat.PERCENT; break;
      }
    }

    /// <summary>
    /// The set-colors button is re-evaluated after each scheme change without a full redraw; -1
    /// writes no scheme.
    /// </summary>
    private void cboChartColors_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      switch (cboChartColors.SelectedIndex)
      {
        case 0: currentSlides.ChartColors = TWColorType.SCHEME; break;
        case 1: currentSlides.ChartColors = TWColorType.LOW_CONTRAST; break;
        case 2: currentSlides.ChartColors = TWColorType.COLOR_BLIND; break;
      }
      btnSetColors.Visibility = (currentSlides.HasDefinedColors) ? Visibility.Visible : Visibility.Collapsed;
    }

    /// <summary>
    /// Index -1 and any other unlisted index leave ResultDisplay unchanged.
    /// </summary>
    private void cboShowResults_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
      switch (cboShowResults.SelectedIndex)
      {
        case 0: currentSlides.ResultDisplay = TWResultDisplay.CHARTONLY; break;
        case 1: currentSlides.ResultDisplay = TWResultDisplay.TEXTONLY; break;
        case 2: currentSlides.ResultDisplay = TWResultDisplay.CHARTANDTEXT; break;
        default: break;
      }
    }
    /// <summary>
    /// UpdateHotSpot shows this button only for a single hot-spot slide, which this handler
    /// dereferences.
    /// </summary>
    private void btnInsertSpot_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.SoloHotSpotSlide.AddIndicator();
    }
    /// <summary>
    /// Shown under the same single hot-spot condition as the insert button.
    /// </summary>
    private void btnClearSpots_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.SoloHotSpotSlide.ClearIndicators();
    }
    /// <summary>
    /// Redraws afterwards because UpdatePanel's chart test depends on whether the single polling
    /// slide has a chart.
    /// </summary>
    private void btnAddChart_Click(object sender, RoutedEventArgs e)
    {
      currentSlides.InsertChart();
      UpdatePanel();
    }
    /// <summary>
    /// The dialog starts from the current defined colors. The selection is updated only when
    /// ShowDialog returns true; cancelling leaves DefinedColors unchanged.
    /// </summary>
    private void btnSetColors_Click(object sender, RoutedEventArgs e)
    {
      Dialogs.DefinedColorsWindow dcw = new Dialogs.DefinedColorsWindow(currentSlides.DefinedColors);
      if (dcw.ShowDialog() == true)
      {
        currentSlides.DefinedColors = dcw.Colors;
      }
    }
    /// <summary>
    /// Toggles the result slide. Deleting an existing one refreshes only the multiple-choice part,
    /// while inserting goes through a prompt and redraws the whole panel only when the prompt
    /// returns true.
    /// </summary>
    private void btnResultSlide_Click(object sender, RoutedEventArgs e)
    {
      if (currentSlides.SoloMultipleChoiceSlide != null)
      {
        if (currentSlides.SoloMultipleChoiceSlide.ResultSlide != null)  // we know one already exists
        {
          currentSlides.SoloMultipleChoiceSlide.ResultSlide.PPSlide.Delete();
          UpdateMultichoice();
        }
        else
        {
          if (Dialogs.InsertResultSlideWindow.Prompt(currentSlides.SoloMultipleChoiceSlide))
          {
            UpdatePanel();
          }
        }
      }
    }

    /// <summary>
    /// Splits on semicolons, trims each piece and drops blank ones, so "a; ;b\r\n" becomes a and b.
    /// The short-answer slide takes priority over the word-cloud slide, matching UpdateShortAnswer.
    /// This also runs when UpdateShortAnswer fills the box.
    /// </summary>
    private void txtKeywords_TextChanged(object sender, TextChangedEventArgs e)
    {
      if (currentSlides.SoloShortAnswerSlide != null)
      {
        List<string> keywords = new List<string>();
        foreach (string k in txtKeywords.Text.Split(new char[] { ';' }))
        {
          string trimmed = k.Trim();
          if (!string.IsNullOrWhiteSpace(trimmed))
          {
            keywords.Add(trimmed);
          }
        }
        currentSlides.SoloShortAnswerSlide.Keywords = keywords;
      }
      else if (currentSlides.SoloWordCloudSlide != null)
      {
        List<string> keywords = new List<string>();
        foreach (string k in txtKeywords.Text.Split(new char[] { ';' }))
        {
          string trimmed = k.Trim();
          if (!string.IsNullOrWhiteSpace(trimmed))
          {
            keywords.Add(trimmed);
          }
        }
        currentSlides.SoloWordCloudSlide.Keywords = keywords;
      }
    }
    /// <summary>
    /// The parsed value arrives as OriginalSource and is cast to double? and stored, null included.
    /// </summary>
    private void txtPoints_ValueChanged(object sender, RoutedEventArgs e)
    {
      double? correctPoints = (double?)e.OriginalSource;
      currentSlides.CorrectPoints = correctPoints;
    }
    /// <summary>
    /// Anything other than a boxed double is stored as null; the numeric section is then refreshed.
    /// Requires a single numeric-response slide.
    /// </summary>
    private void txtCorrectValue_ValueChanged(object sender, RoutedEventArgs e)
    {
      double? acceptableValue = (e.OriginalSource is double) ? (double?)e.OriginalSource : null;
      currentSlides.SoloNumericResponseSlide.AcceptableValue = acceptableValue;
      UpdateNumericResponse();
    }
    /// <summary>
    /// A null value becomes 0 seconds, and the int cast truncates toward zero, so 12.7 becomes 12.
    /// </summary>
    private void txtCountdownSeconds_ValueChanged(object sender, RoutedEventArgs e)
    {
      int time = (int)((double?)e.OriginalSource).GetValueOrDefault();
      currentSlides.CountdownTime = time;
    }
    /// <summary>
    /// Uses double.TryParse with the current culture, so text that doesn't parse gives null instead
    /// of an exception.
    /// </summary>
    private double? DoubleOrNull(string text)
    {
      double value;
      if (double.TryParse(text, out value))
      {
        return value;
      }
      return null;
    }

    /// <summary>
    /// Leaving the box commits the typed minimum and refreshes. The flag is then cleared so the
    /// next refresh doesn't write the value again.
    /// </summary>
    private void txtMinimum_LostFocus(object sender, RoutedEventArgs e)
    {
      if (currentSlides.SoloNumericResponseSlide != null)
      {
        currentSlides.SoloNumericResponseSlide.MinValue = DoubleOrNull(txtMinimum.Text);
        UpdateNumericResponse();
        this.hasPendingMinChange = false;
      }
    }
    /// <summary>
    /// Same commit-on-focus-loss step as the minimum, for the maximum value.
    /// </summary>
    private void txtMaximum_LostFocus(object sender, RoutedEventArgs e)
    {
      if (currentSlides.SoloNumericResponseSlide != null)
      {
        currentSlides.SoloNumericResponseSlide.MaxValue = DoubleOrNull(txtMaximum.Text);
        UpdateNumericResponse();
        this.hasPendingMaxChange = false;
      }
    }

    /// <summary>
    /// Typing only marks the value pending. It is written on focus loss or by the next
    /// UpdateNumericResponse, which may run before typing finishes.
    /// </summary>
    private void txtMinimum_ValueChanged(object sender, RoutedEventArgs e)
    {
      this.hasPendingMinChange = true;
    }
    /// <summary>
    /// Marks the maximum pending, with the same deferred write as the minimum.
    /// </summary>
    private void txtMaximum_ValueChanged(object sender, RoutedEventArgs e)
    {
      this.hasPendingMaxChange = true;
    }
  }
}
