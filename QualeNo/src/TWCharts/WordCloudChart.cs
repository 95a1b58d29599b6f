using System;
using System.Collections.Generic;
using System.Drawing;
using Font = System.Drawing.Font;
using System.Linq;

using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

using ValvoTia;
using ValvoTia.TWQuestion;
using ValvoTia.TWQuestion.Models;

using QualeNo.SlideObjects;
using QualeNo.Utilities;

namespace QualeNo.TWCharts
{
  class WordCloudChart : TWChart
  {
    private class WordCount : IComparable<WordCount>
    {
      public String Text;
      public int Count;
      public Boolean IsCorrect;

      public WordCount(String word, int wordcount = 1, Boolean isCorrect = false)
      {
        Text = word;
        Count = wordcount;
        IsCorrect = isCorrect;
      }

      public static WordCount Read(String data) 
      {
        WordCount wordCount = null;

        var linedata = data.Split(new char[] { ':' }, 2);
        if (linedata.Length == 2)
        {
          int wordCountNum;
          if (int.TryParse(linedata[0], out wordCountNum))
            wordCount = new WordCount(linedata[1], wordCountNum, false);
        }
        return wordCount;
      }

      public override string ToString()
      {
        return Count + ":" + Text;
      }

      public int CompareTo(WordCount other)
      {
        if (this.Count > other.Count)
          return -1;
        else if (this.Count < other.Count)
          return 1;
        else
          return 0;
      }
    }

    static SortedList<String, String> _stopwords = new SortedList<String, String>();

    public override TWChartType ChartType
    {
      get { return TWChartType.WORDCLOUD; }
    }

    private List<Color> _colors = new List<System.Drawing.Color>(new Color[] { Color.Blue, Color.Red, Color.Green });
    private const Double WORDBORDER_PERCENT = -0.2;

    public int MaxWords = 100;
    public int MaxFontSize = 96;
    public int MinFontSize = 6;

    private Boolean hasCorrect;

    public Color BackgroundColor = Color.Transparent;

    private WordCloudChart(TWASlide myParent, Shape chart)
      : base()
    {
      this.parent = myParent;
      this.myShape = chart;
    }

    public static WordCloudChart CreateChart(PollingSlide pollingSlide, Shape chartShape) 
    {
      chartShape.Tags.Add(TWChart.TWChartTypeTag, TWChartType.WORDCLOUD.ToString());
      float newLeft = ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideWidth * 0.10f;
      float newWidth = ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideWidth * 0.80f;
      float newHeight = ControlModule.powerPointApp.ActivePresentation.PageSetup.SlideHeight * 0.75f;
      float newTop = TWChart.DEFAULT_CHART_TOP;

      chartShape.Left = newLeft;
      chartShape.Width = newWidth;
      chartShape.Top = newTop;
      chartShape.Height = newHeight;
      chartShape.Line.Visible = MsoTriState.msoFalse;
      chartShape.ZOrder(MsoZOrderCmd.msoSendToBack);

      return new WordCloudChart(pollingSlide, chartShape);
    }

    public static WordCloudChart LoadChart(TWASlide myParent, Shape chartShape) 
    {
      return new WordCloudChart(myParent, chartShape);
    }

    protected List<Color> GetSchemeColors()
    {
      List<Color> colorSet = new List<Color>();
      colorSet.Add(Color.FromArgb(PPConvience.FixColor(myShape.Parent.ThemeColorScheme.Colors(MsoThemeColorSchemeIndex.msoThemeAccent1).RGB)));
      colorSet.Add(Color.FromArgb(PPConvience.FixColor(myShape.Parent.ThemeColorScheme.Colors(MsoThemeColorSchemeIndex.msoThemeAccent2).RGB)));
      colorSet.Add(Color.FromArgb(PPConvience.FixColor(myShape.Parent.ThemeColorScheme.Colors(MsoThemeColorSchemeIndex.msoThemeAccent3).RGB)));
      colorSet.Add(Color.FromArgb(PPConvience.FixColor(myShape.Parent.ThemeColorScheme.Colors(MsoThemeColorSchemeIndex.msoThemeAccent4).RGB)));
      colorSet.Add(Color.FromArgb(PPConvience.FixColor(myShape.Parent.ThemeColorScheme.Colors(MsoThemeColorSchemeIndex.msoThemeAccent5).RGB)));
      colorSet.Add(Color.FromArgb(PPConvience.FixColor(myShape.Parent.ThemeColorScheme.Colors(MsoThemeColorSchemeIndex.msoThemeAccent6).RGB)));
      return colorSet;
    }

    static void SetStopWords(String[] words)
    {
      _stopwords.Clear();
      foreach (String word in words)
      {
        String cleanWord = word.Trim().ToLower();
        if (!String.IsNullOrEmpty(cleanWord) && !_stopwords.ContainsKey(cleanWord))
        {
          _stopwords.Add(cleanWord, cleanWord);
        }
      }
    }

    static List<WordCount> GenerateWordCounts(List<String> data)
    {
      SortedList<String, WordCount> wordsRaw = new SortedList<String, WordCount>();
      foreach (String line in data)
      {
        char[] origLine = line.ToCharArray();
        for (int i = 0; i <= origLine.Length - 1; i++)
        {
          if (!Char.IsLetterOrDigit(origLine[i]))
          {
            origLine[i] = ' ';
          }
        }
        string rectLine = new string(origLine);

        String[] words = rectLine.Split(new String[] { " " }, StringSplitOptions.RemoveEmptyEntries);
        foreach (String word in words)
        {
          if (!_stopwords.ContainsKey(word.ToLower()))
          {
            if (wordsRaw.ContainsKey(word.ToLower()))
            {
              wordsRaw[word.ToLower()].Count++;
            }
            else
            {
              if (word.Length > 40)
                wordsRaw.Add(word.ToLower(), new WordCount(word.Substring(0, 38) + "...", 1));
              else
                wordsRaw.Add(word.ToLower(), new WordCount(word, 1));
            }
          }
        }
      }

      return new List<WordCount>(wordsRaw.Values);
    }

    private Image GenerateWordCloudFromResults(TWResults results)
    {
      List<WordCount> words = new List<WordCount>();
      foreach (TWResults.TWResult data in results.results)
      {
        if (data.name.Length > 40)
          words.Add(new WordCount(data.name.Substring(0, 38) + "...", data.count, data.isCorrect));
        else
          words.Add(new WordCount(data.name, data.count, data.isCorrect));
      }

      return GenerateWordCloud(words, (int)(this.myShape.Width * 1.5), (int)(this.myShape.Height * 1.5));
    }

    private double DetermineBestFit(List<WordCount> words, Image image, Graphics graphics)
    {
      int totalCount = 0;
      WordCount largestCount = null;
      WordCount longestWord = null;
      int MAX_WORDS_COUNTED = 0;
      int newMaxWordCount = 0;

      if (words.Count == 0)
        return MaxFontSize;

      //Make sure we count ONLY the top word(s), and make sure when counting them we collect the longest word within a few counts of winning to take that for our larget word measurement
      //Also get a total count of all words contributing
      foreach (WordCount wordcount in words)
      {
        if (wordcount.Count < newMaxWordCount)
          break;

        if (MAX_WORDS_COUNTED == MaxWords)
          newMaxWordCount = wordcount.Count;

        if (largestCount == null)
        {
          largestCount = wordcount;
          longestWord = wordcount;
        }
        else if (wordcount.Count > (int)(largestCount.Count * 0.80) && longestWord.Text.Length < wordcount.Text.Length)
        {
          longestWord = wordcount;
        }
        MAX_WORDS_COUNTED++;
        totalCount += wordcount.Count;
      }

      if (totalCount == 0)
        totalCount = 1;

      while (words.Count > MAX_WORDS_COUNTED)
        words.RemoveAt(MAX_WORDS_COUNTED);

      SizeF baseSize = graphics.MeasureString(longestWord.Text, new Font("Segoe UI", MaxFontSize));
      baseSize.Width += (float)WORDBORDER_PERCENT * MaxFontSize;
      baseSize.Height += (float)WORDBORDER_PERCENT * MaxFontSize;

      Double wtilerY = 0.2, wtilerX = 0.25; //Represent how on average the words are packed vertically and horizontally within the string themselves
      Double countWeight = (Double)largestCount.Count / (Double)totalCount * 0.8f; //Represent the portion the most likely word to fill the entire area should occupy
      Double widthbox = 0.75;

      //how does the width of the long string compare to the size of our cloud? the narrower our string gets, the larger relative width it becomes
      if (baseSize.Width / image.Width / wtilerX > widthbox)
      {
        widthbox = baseSize.Width / image.Width / wtilerX;
      }

      //how does the height of the long string compare to the height of our cloud? the shorter our string gets, the larger the relative height it becomes
      if (baseSize.Height / image.Height / wtilerY > widthbox)
      {
        widthbox = baseSize.Height / image.Height / wtilerY;
      }

      //How much volume area does our longest string take in our cloud area? Compare it to the countWeight to see if we need to make the font a little smaller so we fill the space
      if (baseSize.Width * baseSize.Height / (image.Width * image.Height) / countWeight > widthbox)
      {
        widthbox = baseSize.Width * baseSize.Height / (image.Width * image.Height) / countWeight;
      }

      return MaxFontSize / widthbox;
    }

    private Image GenerateWordCloud(List<WordCount> words, int _width, int _height)
    {
      int newMaxWordCount = 0;

      Random rand = new Random(0);

      words.Sort();
      
      //We need to scale the placement of words due to our image being wider than it is tall. Each word is positioned from center out. without scale, the wider the word cloud, the more content we have in the top/bottom.
      Double ratio = (Double)_width / (Double)_height;
      Double ratiostep = 1;

      Bitmap image = new Bitmap(_width, _height);

      //the distance from the center of the cloud to the corner of it, so we know how far we can search for a space to place a word in.
      Double maxDist = Math.Sqrt(Math.Pow(_width / 2, 2) + Math.Pow(_height / 2, 2));

      Graphics graphics = Graphics.FromImage(image);

      //Set a starting point for drawing. We will check the size of all the words and try to find the smallest font that we can display the words in
      Double MAX_FONT_SIZE = MaxFontSize;
      MAX_FONT_SIZE = DetermineBestFit(words, image, graphics);

      //If it is too small, just clear out the image and bail
      if (MAX_FONT_SIZE < 4)
      {
        graphics.Clear(BackgroundColor);
        graphics.Flush();
        return image;
      }

      //Don't let our minimum font size be bigger than half of the maximum font size!
      if (MAX_FONT_SIZE < MinFontSize * 2)
      {
        MinFontSize = (int)MAX_FONT_SIZE / 2;

        if (MinFontSize < 4)
          MinFontSize = 4;
      }
      
      Double conversionFactor = 0;
      if (words.Count == 0)
        conversionFactor = MAX_FONT_SIZE - MinFontSize;
      else
        conversionFactor = (MAX_FONT_SIZE - MinFontSize) / words[0].Count;

      //reusables
      Color fillerColor = new Color();
      double size = 0.0;
      Font font = null;
      SizeF fontSize = new SizeF();
      Rectangle rect = new Rectangle();

      //a list to hold where all the words are.
      List<Rectangle> placedWords = new List<Rectangle>();

      graphics.Clear(BackgroundColor);
      graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;

      Rectangle bounds = new Rectangle(0, 0, _width, _height);
      int length = 0;
      
      Rectangle overallBounds = new Rectangle(_width / 2, _height / 2, 0, 0);

      foreach (WordCount cnt in words)
      {
        if (length == MaxWords)
          newMaxWordCount = cnt.Count;

        if (cnt.Count < newMaxWordCount)
          break;

        size = MinFontSize + cnt.Count * conversionFactor; //size the text
        font = new Font("Segoe UI", (float)size);
        fontSize = graphics.MeasureString(cnt.Text, font);  //Measure the size of the text based on that font
        fontSize.Width += (float)(WORDBORDER_PERCENT * size);
        fontSize.Height += (float)(WORDBORDER_PERCENT * size);

        rect = new Rectangle((int)(_width - fontSize.Width) / 2, (int)(_height - fontSize.Height) / 2, (int)fontSize.Width, (int)fontSize.Height);
        bool conflicted = false;
        double sign = Convert.ToDouble(((length % 2 == 0) ? (+ratiostep) : (-ratiostep)));
        double dist = 0.0;
        double angle = rand.NextDouble() * 10;
        bool placed = true;

        //Find a spot on the spiral path that doesnt conflict with words already placed
        do
        {
          conflicted = false;
          foreach (Rectangle rect2 in placedWords)
          {
            conflicted = rect2.IntersectsWith(rect);
            if (conflicted)
            {
              dist += ratiostep;
              angle = angle + sign;
              double newX = _width / 2 + ratio * (dist * Math.Cos(angle)) - (fontSize.Width / 2);
              double newY = _height/2 + dist * Math.Sin(angle) - (fontSize.Height / 2);
              rect = new Rectangle((int)newX, (int)newY, (int)fontSize.Width, (int)fontSize.Height);
              break;
            }
          }
          if (!conflicted && (!bounds.Contains(rect)))
          {
            conflicted = true;
            dist+=ratiostep;
            angle +=sign;
            double newX =  _width/2 + ratio * (dist * Math.Cos(angle)) -  fontSize.Width / 2;
            double newY =  _height/2 + dist * Math.Sin(angle) -  fontSize.Height/2;
            rect = new Rectangle((int)newX, (int)newY, (int)fontSize.Width, (int)fontSize.Height);
            if (dist > maxDist)
              placed = false;
          }
        } while (conflicted && placed);

        if (!placed)
          break;

        placedWords.Add(rect);
        length++;
        overallBounds = Rectangle.Union(overallBounds, rect);
      }

      if (placedWords.Count > 0)
      {
        //center the result, if needed
        double scalar =1;
        int offsetX = 0, offsetY =0;
        
        if (overallBounds.X < (_width - (overallBounds.Width + overallBounds.X)))
        {
          overallBounds.Width = _width - overallBounds.X * 2;
        }
        else
        {
          overallBounds.X = _width - (overallBounds.Width + overallBounds.X);
          overallBounds.Width = _width - overallBounds.X * 2;
        }

        if (overallBounds.Y < (_height - (overallBounds.Height + overallBounds.Y)))
        {
          overallBounds.Height = _height - overallBounds.Y * 2;
        }
        else
        {
          overallBounds.Y = _height - (overallBounds.Height + overallBounds.Y);
          overallBounds.Height = _height - overallBounds.Y * 2;
        }

        if ((overallBounds.Width / _width) < 0.9 && (overallBounds.Height / _height) < 0.9)
        {
          scalar = (_width * 0.9 / overallBounds.Width);
          if ((_height * 0.9 / overallBounds.Height) < scalar)
            scalar = (_height * 0.9 / overallBounds.Height);

          offsetX = (int)(_width * ((scalar - 1) / 2));
          offsetY = (int)(_height * ((scalar - 1) / 2));
        }

        //Set up the colors for each word, and draw them one at a time to the image object
        length = 0;
        for (; length <= placedWords.Count - 1; length++)
        {
          if (this._colorType == TWColorType.CORRECTINCORRECT)
          {
            if (words[length].IsCorrect)
              fillerColor = Color.Green;
            else if (hasCorrect)
              fillerColor = Color.Red;
            else
              fillerColor = Color.Blue;
          }
          else
          {
            fillerColor = _colors[length % (_colors.Count)];
          }

          //Resize the font based on which word we are on
          size = (MinFontSize + words[length].Count * conversionFactor) * scalar;
          font = new Font("Segoe UI", (float)size);
          
          //Place all the words with their scaled positions
          Point pos = new Point((int)(placedWords[length].X * scalar - offsetX), (int)(placedWords[length].Y * scalar - offsetY));
          graphics.DrawString(words[length].Text, font, new SolidBrush(fillerColor), pos.X, pos.Y, StringFormat.GenericTypographic);
        }
      }
      graphics.Flush();

      return image;
    }

    public override void ShowResults(ValvoTia.TWQuestion.Models.TWResults results)
    {
      switch (_colorType)
      {
        case TWColorType.SCHEME:
          _colors = GetSchemeColors();
          break;
        case TWColorType.DEFINED:
          _colors = _definedColors.GetRange(0, 10);
          break;
        case TWColorType.CORRECTINCORRECT:
          hasCorrect = results.hasCorrect;
          _colors = GetSchemeColors();
          break;
      }

      var test = GenerateWordCloudFromResults(results);
      String imageFile = TWSlideObject.WriteImageToFile(test);

      base.myShape.Fill.UserPicture(imageFile);
      System.IO.File.Delete(imageFile);
    }
  }
}
