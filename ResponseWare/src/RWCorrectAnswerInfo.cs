/*
 * Describes a question's correct answer as a list of answers, a string range, both, or a set of
 * rectangles. Each constructor fills one combination and leaves the rest null.
 */
using System.Collections.Generic;
using ResponseWare;

public class RWCorrectAnswerInfo
{
    private List<string> _correctAnswerList;
    private List<RWCorrectAnswerRectangle> _correctAnswerRectangles;
    private string _rangeMin;
    private string _rangeMax;

    public List<RWCorrectAnswerRectangle> CorrectAnswerRectangles => _correctAnswerRectangles;
    public List<string> CorrectAnswerList => _correctAnswerList;
    public string RangeMin => _rangeMin;
    public string RangeMax => _rangeMax;

    public RWCorrectAnswerInfo(string correctAnswer)
	{
		_correctAnswerList = new List<string>();
		_correctAnswerList.Add(correctAnswer);
		_rangeMax = null;
		_rangeMin = null;
	}
	/// <summary>
	/// List constructors keep the caller's list reference, so changes to it are seen through
	/// CorrectAnswerList.
	/// </summary>
	public RWCorrectAnswerInfo(List<string> correctAnswerList)
	{
		_correctAnswerList = correctAnswerList;
		_rangeMax = null;
		_rangeMin = null;
	}
	/// <summary>
	/// Range bounds stay strings and are not parsed or checked against each other.
	/// </summary>
	public RWCorrectAnswerInfo(string rangeMin, string rangeMax)
	{
		_rangeMin = rangeMin;
		_rangeMax = rangeMax;
		_correctAnswerList = null;
	}
	public RWCorrectAnswerInfo(string correctAnswer, string rangeMin, string rangeMax)
	{
		_correctAnswerList = new List<string>();
		_correctAnswerList.Add(correctAnswer);
		_rangeMax = rangeMax;
		_rangeMin = rangeMin;
	}
	public RWCorrectAnswerInfo(List<string> correctAnswerList, string rangeMin, string rangeMax)
	{
		_correctAnswerList = correctAnswerList;
		_rangeMin = rangeMin;
		_rangeMax = rangeMax;
	}

	/// <summary>
	/// Only rectangles are set; the answer list and range bounds keep their default null.
	/// </summary>
	public RWCorrectAnswerInfo(List<RWCorrectAnswerRectangle> rectangles)
	{
		_correctAnswerRectangles = rectangles;
	}
}
