/*
 * Does the host's part for the libraries, and no more:
 *   proxy <wsdl location> <operation> [values...]   builds the proxy in an AppDomain of its own,
 *       lists what it offers and calls the operation with the values
 */
using System;
using System.Globalization;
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
			Console.Error.WriteLine("usage: example proxy <wsdl location> <operation> [values...]");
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
