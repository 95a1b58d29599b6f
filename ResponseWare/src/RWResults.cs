using System.Collections.Generic;

public class RWResults
{
	/// <summary>
	/// Gets and sets the values for the results
	/// </summary>
	public List<RWChartDataValue> Values { get; set; }

	/// <summary>
	/// Gets the number of data values
	/// </summary>
	public int ValueCount => Values.Count;

    /// <summary>
	/// Creates the results object
	/// </summary>
	public RWResults()
	{
		Values = new List<RWChartDataValue>();
	}
}
