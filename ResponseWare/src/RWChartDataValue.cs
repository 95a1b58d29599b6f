/*
 * One chart value: either a count or a percent, chosen by PercentBased, plus a color list and a
 * label. The factories build the color as [R, G, B] and leave the unused number at zero.
 */
using System.Collections.Generic;

public class RWChartDataValue
{
	private int _count;
	private double _percent;
	private List<int> _color;
	private string _label;
	private bool _percentBased;

	public int Count
	{
		get { return _count; }
	}

	public double Percent
	{
		get { return _percent; }
	}

	public bool PercentBased
	{
		get { return _percentBased; }
	}

	public List<int> Color
	{
		get { return _color; }
	}

	public string Label
	{
		get { return _label; }
	}

	/// <summary>
	/// Only the factories use this, and both replace the list it creates.
	/// </summary>
	private RWChartDataValue()
	{
		_color = new List<int>();
	}

	/// <summary>
	/// Stores the caller's color list itself, not a copy, so later changes to that list show
	/// through Color.
	/// </summary>
	public RWChartDataValue(int count, List<int> color, string label)
	{
		_count = count;
		_color = color;
		_label = label;
		_percentBased = false;
	}

	public static RWChartDataValue MakeCount(int count, int colorR, int colorG, int colorB, string label)
	{
		var d = new RWChartDataValue();
		d._count = count;
		d._color = new List<int>();
		d._color.Add(colorR);
		d._color.Add(colorG);
		d._color.Add(colorB);
		d._label = label;
		d._percentBased = false;
		return d;
	}

	public static RWChartDataValue MakePercent(double percent, int colorR, int colorG, int colorB, string label)
	{
		var d = new RWChartDataValue();
		d._percent = percent;
		d._color = new List<int>();
		d._color.Add(colorR);
		d._color.Add(colorG);
		d._color.Add(colorB);
		d._label = label;
		d._percentBased = true;
		return d;
	}
}
