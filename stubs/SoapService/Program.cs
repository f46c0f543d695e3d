/*
 * Stand-in for the SOAP web service that the proxy calls: a small calculator served by SoapCore,
 * with its description at /Calculator.asmx?wsdl, computing every answer from its input.
 * Start: dotnet run --project stubs/SoapService -- --urls http://127.0.0.1:5080
 */
using System.ServiceModel;
using SoapCore;

var builder = WebApplication.CreateBuilder(args);
builder.Services.AddSoapCore();
builder.Services.AddSingleton<Calculator>();
var app = builder.Build();
((IApplicationBuilder)app).UseSoapEndpoint<Calculator>("/Calculator.asmx", new SoapEncoderOptions(), SoapSerializer.XmlSerializer);
app.Run();

[ServiceContract]
public class Calculator
{
	[OperationContract]
	public int Add(int a, int b) => a + b;

	[OperationContract]
	public string Greet(string name) => "Hello, " + name;

	[OperationContract]
	public string[] Split(string text) => text.Split(' ');

	[OperationContract]
	public double Divide(double a, double b) => b == 0 ? throw new FaultException("Cannot divide " + a + " by zero") : a / b;
}
