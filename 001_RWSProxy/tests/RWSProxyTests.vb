''' <summary>
''' Starts the SOAP service stand-in (stubs/SoapService, built with the solution) on a free loopback
''' port for the tests, and stops it after.
''' </summary>
Public Class SoapServiceFixture
    Implements IDisposable

    Public ReadOnly Wsdl As String
    Private ReadOnly Service As Process

    Public Sub New()
        ' Port 0 lets the system pick a free loopback port; the listener is stopped at once so the
        ' service can bind that same port.
        Dim Listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()

        ' The tests run in tests/bin/<configuration>/net48, and the service was built in the same configuration.
        Dim Bin As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        ' With the trailing separator trimmed, Bin is the net48 folder. Five .. steps lead from it
        ' up through the configuration, bin, tests and 001_RWSProxy folders to the folder that
        ' holds stubs, and Bin.Parent.Name gives the configuration, such as Debug.
        Dim Dll As String = Path.Combine(Bin.FullName, "../../../../../stubs/SoapService/bin", Bin.Parent.Name, "net10.0/SoapService.dll")
        Dim Start As New ProcessStartInfo("dotnet", """" & Dll & """ --urls http://127.0.0.1:" & Port)
        Start.UseShellExecute = False
        ' The double underscore maps to Logging:LogLevel:Default, so the service logs only
        ' warnings and worse.
        Start.EnvironmentVariables("Logging__LogLevel__Default") = "Warning"
        Service = Process.Start(Start)

        Wsdl = "http://127.0.0.1:" & Port & "/Calculator.asmx?wsdl"
        ' Polls up to 150 times, 200 ms apart, about 30 seconds in all, and returns as soon as the
        ' WSDL downloads; only a WebException counts as not ready yet.
        For i As Integer = 1 To 150
            Try
                Using Web As New WebClient
                    Web.DownloadString(Wsdl)
                End Using
                Exit Sub
            Catch ex As WebException
                Threading.Thread.Sleep(200)
            End Try
        Next
        ' The process is killed before throwing, because no fixture object will exist for xUnit to
        ' dispose.
        Dispose()
        Throw New TimeoutException("The SOAP service stand-in did not answer at " & Wsdl)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Service.HasExited Then Service.Kill()
    End Sub
End Class

''' <summary>
''' xUnit makes one SoapServiceFixture for the class but a new RWSProxyTests for each test, so each
''' test rebuilds the proxy against the same running service.
''' </summary>
Public Class RWSProxyTests
    Implements IClassFixture(Of SoapServiceFixture)

    Private ReadOnly Wsdl As String
    Private ReadOnly Proxy As solrero.IWebProxy.IWSProxy = New Global.RWSProxy.RWSProxy

    Public Sub New(Service As SoapServiceFixture)
        Wsdl = Service.Wsdl
        Proxy.Build(Wsdl, False)
    End Sub

    Private Function CallOperation(Name As String, ParamArray Values() As Object) As Object
        ' typeName is set to ProxyAssembly.Name (Calculator, as BuildListsTheOperations checks),
        ' and Clear drops the previous call's parameters before the new ones are added in order.
        Proxy.typeName = Proxy.ProxyAssembly.Name
        Proxy.methodName = Name
        Proxy.Clear()
        For Each Value As Object In Values
            Proxy.AddParameter(Value)
        Next
        Return Proxy.InvokeCall()
    End Function

    <Fact>
    Public Sub BuildListsTheOperations()
        Dim Asm As solrero.IWebProxy.sAsm = Proxy.ProxyAssembly
        Assert.Equal("Calculator", Asm.Name)
        Assert.Equal({"Add", "Divide", "Greet", "Split"}, Asm.Methods.OrderBy(Function(m) m))
        Assert.True(File.Exists(Proxy.AssemblyPath))
    End Sub

    <Fact>
    Public Sub GetParametersGivesNamesAndTypesOrError24077()
        Dim Asm As solrero.IWebProxy.sAsm = Proxy.ProxyAssembly
        Dim Parm As solrero.IWebProxy.ParmInfo = Proxy.GetParameters("Divide", 1)
        Assert.Equal(2, Parm.Count)
        Assert.Equal({"a", "b"}, Parm.Name)
        Assert.Equal({"System.Double", "System.Double"}, Parm.ParameterType)

        Dim Number As Integer = 0
        Try
            ' Multiply is not an operation of the service, so GetParameters must raise error
            ' 24077.
            Proxy.GetParameters("Multiply", 1)
        Catch
            Number = Err.Number
        End Try
        Assert.Equal(24077, Number)
    End Sub

    <Fact>
    Public Sub InvokeCallReturnsTheResultWithTheSoapTextAndTime()
        Assert.Equal(42, CallOperation("Add", 19, 23))
        Assert.Contains(">19</", Proxy.SoapRequest)
        Assert.Contains(">23</", Proxy.SoapRequest)
        Assert.Contains(">42</", Proxy.SoapResponse)
        Assert.True(Proxy.ElapsedTime > 0)
        Assert.Equal("Hello, Ada", CallOperation("Greet", "Ada"))
    End Sub

    <Fact>
    Public Sub AnArrayResultComesBackAsItsTypeName()
        ' An array result comes back as its type name, not as the array, while SoapResponse still
        ' holds the elements.
        Assert.Equal("System.String[]", CallOperation("Split", "a b c"))
        Assert.Contains(">c</", Proxy.SoapResponse)
    End Sub

    <Fact>
    Public Sub AFailingCallRaisesAndKeepsTheServiceMessage()
        ' Dividing by 0.0 makes the service fault; the call throws, but ErrorMsg and SoapResponse
        ' keep the fault.
        Assert.ThrowsAny(Of Exception)(Sub() CallOperation("Divide", 1.0, 0.0))
        Assert.Contains("Cannot divide 1 by zero", Proxy.ErrorMsg)
        Assert.Contains("Fault", Proxy.SoapResponse)
    End Sub

    <Fact>
    Public Sub BuildReusesTheCachedDllUnlessRefreshed()
        Dim Cached As String = Proxy.AssemblyPath
        Dim Again As New Global.RWSProxy.RWSProxy
        Again.Build(Wsdl, False)
        Assert.Equal(Cached, Again.AssemblyPath)
        Again.Build(Wsdl, True)
        Assert.NotEqual(Cached, Again.AssemblyPath)
        Assert.True(File.Exists(Again.AssemblyPath))
    End Sub
End Class
