/*
 * Declares the contract for a web-service proxy built from a service description, along with
 * serializable types that describe the proxy assembly and a method's parameters. The interface
 * pairs a build step with properties for the call target, the timeout, the elapsed time and the
 * exact SOAP text exchanged. It also has methods that add parameters, clear them and invoke the
 * call.
 */
using System;

namespace solrero.IWebProxy
{
	#region Structures
	[System.Serializable]
	public class sAsm
	{
		public string Name;
		public string[] Methods;
	}
	[System.Serializable]
	public class ParmInfo
	{
		public int Count;
		public string[] Name;
		public string[] ParameterType;
	}
	#endregion
	
	public interface IWSProxy
	{
		void Build(String wsdl, bool bRefresh);

		#region Properties
		sAsm ProxyAssembly { get;}				// Proxy Assembly structure: Assembly name, methods available
		string AssemblyPath { get;}				// Full path to the proxy assembly dll
		string Url{get;set;}					// Server url
		int TimeOut{get;set;}					// Timeout duration in seconds
		string SoapRequest { get;}				// Exact text sent
		string SoapResponse { get;}				// Exact text received
		string ErrorMsg{get;set;}				// Descriptive Error Message
		double ElapsedTime{get;}				// Measure of Execution time for Call
		string typeName{get;set;}
		string methodName{get;set;}
		#endregion

		#region Helper 
		ParmInfo GetParameters(string MethodName, Int32 MethodNum); 
		#endregion

		#region executer rountines
		object AddParameter(object param);
		object Clear();
		object InvokeCall();
		#endregion

	}

}
