/*
 * Declares what a chart builder exposes: its source data set, group, output directory, file name
 * and size, plus BuildChart, whose bool result reports the outcome.
 */
using System.Data;

namespace solrero.Chart
{
	/// <summary>
	/// Public Interface for Chart
	/// </summary>
	public interface obnetoChart
	{
		DataSet DataSet { get; set;}
		string GroupName { get; set; }
		string ChartDirectory { get; set; }
		string ChartName {get;} 
		int ChartHeight { get; set; }
		int ChartWidth { get; set; }
			
		bool BuildChart();
	}
}
