/*
 * Builds a client for a SOAP web service at run time from its service description (WSDL), read
 * from a URL or a file: the generated client derives from SoapHttpClientProtocolEx, is compiled to
 * a dll in a cache folder and loaded; a dll already cached for the same location is reused unless
 * a refresh is asked. InvokeCall then calls one operation of the client with the parameters added
 * since Clear, keeping the SOAP text exchanged and, when the call fails, what went wrong.
 */
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Collections;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Security.Cryptography;
using System.Text;
using System.Web.Services.Description;
using Microsoft.CSharp;

namespace solrero.Tools.WebServices
{
	public class clsWebServiceProxy
	{
		private readonly ArrayList mParameters = new ArrayList();

		public Assembly ProxyAssembly { get; private set; }
		public string AssemblyPath { get; private set; }
		public string Url { get; set; }
		public int TimeOut { get; set; }				// seconds
		public string SoapRequest { get; private set; }
		public string SoapResponse { get; private set; }
		public string ErrorMsg { get; set; }
		public string typeName { get; set; }
		public string methodName { get; set; }

		public clsWebServiceProxy(string wsdlLocation, bool refreshCache)
		{
			string cache = Path.Combine(Path.GetTempPath(), "solrero.WSProxy");
			Directory.CreateDirectory(cache);
			string key;
			using (MD5 md5 = MD5.Create())
				key = BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(wsdlLocation))).Replace("-", "");

			// Each build gets a dll of its own, so a refresh never overwrites one already loaded.
			AssemblyPath = Directory.GetFiles(cache, key + ".*.dll").OrderBy(f => f).LastOrDefault();
			if (refreshCache || AssemblyPath == null)
			{
				AssemblyPath = Path.Combine(cache, key + "." + DateTime.UtcNow.Ticks + ".dll");
				Compile(wsdlLocation, AssemblyPath);
			}
			ProxyAssembly = Assembly.LoadFrom(AssemblyPath);

			// The client's constructor holds the address and timeout that the description gives.
			Type client = ProxyAssembly.GetTypes().First(t => t.BaseType == typeof(SoapHttpClientProtocolEx));
			SoapHttpClientProtocolEx proxy = (SoapHttpClientProtocolEx)Activator.CreateInstance(client);
			Url = proxy.Url;
			TimeOut = proxy.Timeout / 1000;
		}

		private static void Compile(string wsdlLocation, string path)
		{
			ServiceDescription description;
			using (WebClient web = new WebClient())
			using (Stream stream = web.OpenRead(wsdlLocation))
				description = ServiceDescription.Read(stream);

			ServiceDescriptionImporter importer = new ServiceDescriptionImporter();
			importer.AddServiceDescription(description, null, null);
			importer.CodeGenerationOptions = System.Xml.Serialization.CodeGenerationOptions.GenerateOldAsync;
			CodeNamespace space = new CodeNamespace();
			CodeCompileUnit unit = new CodeCompileUnit();
			unit.Namespaces.Add(space);
			ServiceDescriptionImportWarnings warnings = importer.Import(space, unit);
			if ((warnings & ServiceDescriptionImportWarnings.NoCodeGenerated) != 0)
				throw new InvalidOperationException("No client could be generated from " + wsdlLocation + ": " + warnings);

			foreach (CodeTypeDeclaration type in space.Types)
				if (type.BaseTypes.Count > 0 && type.BaseTypes[0].BaseType == typeof(System.Web.Services.Protocols.SoapHttpClientProtocol).FullName)
					type.BaseTypes[0] = new CodeTypeReference(typeof(SoapHttpClientProtocolEx));

			CompilerParameters options = new CompilerParameters(new[] { "System.dll", "System.Xml.dll", "System.Web.Services.dll", typeof(SoapHttpClientProtocolEx).Assembly.Location }, path);
			CompilerResults results = new CSharpCodeProvider().CompileAssemblyFromDom(options, unit);
			if (results.Errors.HasErrors)
				throw new InvalidOperationException("The client for " + wsdlLocation + " does not compile: " + results.Errors[0]);
		}

		public void AddParameter(object param)
		{
			mParameters.Add(param);
		}

		public void Clear()
		{
			mParameters.Clear();
		}

		public object InvokeCall()
		{
			ErrorMsg = null;
			SoapHttpClientProtocolEx proxy = (SoapHttpClientProtocolEx)ProxyAssembly.CreateInstance(typeName, false);
			if (proxy == null)
				throw new ArgumentException(ErrorMsg = "No client class " + typeName + " in " + AssemblyPath);
			proxy.Url = Url;
			proxy.Timeout = TimeOut * 1000;
			try
			{
				return proxy.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod, null, proxy, mParameters.ToArray());
			}
			catch (TargetInvocationException e)
			{
				ErrorMsg = e.InnerException.Message;
				ExceptionDispatchInfo.Capture(e.InnerException).Throw();
				throw;
			}
			catch (Exception e)
			{
				ErrorMsg = e.Message;
				throw;
			}
			finally
			{
				SoapRequest = proxy.SoapRequest;
				SoapResponse = proxy.SoapResponse;
			}
		}
	}
}
