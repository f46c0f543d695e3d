/*
 * Does the host's part for the libraries, and no more:
 *   proxy <wsdl location> <operation> [values...]   builds the proxy in an AppDomain of its own,
 *       lists what it offers and calls the operation with the values
 *   chart <path of a Chart.dll> <csv file> [height width]   builds the chart of that part from the
 *       CSV file (a header line with the column names, then one line a row)
 */
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using solrero.Chart;
using solrero.IWebProxy;
using solrero.WebResult;

namespace example
{
	class Program
	{
		static int Main(string[] args)
		{
			if (args.Length >= 3 && args[0] == "proxy")
				return Proxy(args);
			if (args.Length >= 3 && args[0] == "chart")
				return Chart(args);
			Console.Error.WriteLine("usage: example proxy <wsdl location> <operation> [values...]");
			Console.Error.WriteLine("       example chart <path of a Chart.dll> <csv file> [height width]");
			return 2;
		}

		static int Proxy(string[] args)
		{
			// RWSProxy is a remote object: it lives in its own AppDomain and is used through IWSProxy.
			AppDomain domain = AppDomain.CreateDomain("RWSProxy");
			IWSProxy proxy = (IWSProxy)domain.CreateInstanceAndUnwrap("RWSProxy", "RWSProxy.RWSProxy");
			proxy.Build(args[1], false);
			sAsm asm = proxy.ProxyAssembly;
			Console.WriteLine("Client class: " + asm.Name);
			Console.WriteLine("Operations: " + string.Join(", ", asm.Methods));

			ParmInfo parm = proxy.GetParameters(args[2], 1);
			proxy.typeName = asm.Name;
			proxy.methodName = args[2];
			proxy.Clear();
			for (int i = 0; i < parm.Count; i++)
			{
				Console.WriteLine("Parameter " + parm.Name[i] + ": " + parm.ParameterType[i]);
				string value = i + 3 < args.Length ? args[i + 3] : null;
				proxy.AddParameter(value == null ? null : Convert.ChangeType(value, Type.GetType(parm.ParameterType[i]), CultureInfo.InvariantCulture));
			}
			try
			{
				object result = proxy.InvokeCall();
				new PrintResult().GetResult(result, proxy.SoapRequest, proxy.SoapResponse);
				Console.WriteLine("Elapsed time: " + proxy.ElapsedTime + " ms");
				return 0;
			}
			catch (Exception)
			{
				Console.WriteLine("Error: " + proxy.ErrorMsg);
				return 1;
			}
		}

		static int Chart(string[] args)
		{
			string dll = Path.GetFullPath(args[1]);
			Type type = Assembly.LoadFrom(dll).GetTypes().First(t => typeof(obnetoChart).IsAssignableFrom(t));
			obnetoChart chart = (obnetoChart)Activator.CreateInstance(type);

			DataTable table = new DataTable();
			string[] lines = File.ReadAllLines(args[2]).Where(l => l.Trim() != "").ToArray();
			foreach (string name in lines[0].Split(','))
				table.Columns.Add(name.Trim());
			foreach (string line in lines.Skip(1))
				table.Rows.Add(line.Split(',').Select(v => v.Trim()).ToArray());
			chart.DataSet = new DataSet();
			chart.DataSet.Tables.Add(table);

			chart.ChartDirectory = Path.GetDirectoryName(dll) + Path.DirectorySeparatorChar;
			chart.GroupName = Path.GetFileNameWithoutExtension(args[2]);
			chart.ChartHeight = args.Length >= 5 ? int.Parse(args[3]) : 400;
			chart.ChartWidth = args.Length >= 5 ? int.Parse(args[4]) : 600;
			Console.WriteLine("BuildChart: " + chart.BuildChart());
			Console.WriteLine("ChartName: " + chart.ChartName);
			Console.WriteLine("ChartHeight: " + chart.ChartHeight);
			return 0;
		}
	}

	// The host's ResultInterface: prints the result and the SOAP text out and in.
	class PrintResult : ResultInterface
	{
		public bool GetResult(object szResult, string szSOAPOut, string szSOAPIn)
		{
			Console.WriteLine("Result: " + szResult);
			Console.WriteLine("SOAP out: " + szSOAPOut);
			Console.WriteLine("SOAP in: " + szSOAPIn);
			return true;
		}
	}
}
