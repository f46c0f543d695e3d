Imports System.Threading
Imports System.Reflection

''' <summary>
''' Derives from MarshalByRefObject, so remote callers get a reference to this instance, and every
''' call runs where the instance was created, together with the wsp, mi and asm state it keeps.
''' Build must be called first, because every member except ElapsedTime goes through wsp.
''' </summary>
<Serializable()> _
Public Class RWSProxy
    Inherits MarshalByRefObject
    Implements solrero.IWebProxy.IWSProxy

    ''' <summary>
    ''' Created by Build from a description location; the properties below read and write its
    ''' address, timeout, error text and SOAP messages directly, with no copy kept here.
    ''' </summary>
    Private wsp As solrero.Tools.WebServices.clsWebServiceProxy
    ''' <summary>
    ''' Kept between reads of ProxyAssembly, so each read refills the same Name and Methods rather
    ''' than building a new value.
    ''' </summary>
    Private asm As New solrero.IWebProxy.sAsm
    ''' <summary>
    ''' Filled by ProxyAssembly with every public instance method the client type declares, the
    ''' Begin and End ones included, and searched by GetParameters; it stays unset until
    ''' ProxyAssembly has been read.
    ''' </summary>
    Private mi() As MethodInfo
    ''' <summary>
    ''' Time measured by the last InvokeCall, as returned by the timer's TimerStop.
    ''' </summary>
    Private mElapsedTime As Double

    ' AUTORESET EVENT
    Private Shared ProxyWait As AutoResetEvent = New AutoResetEvent(True)

    ' ================================================================================
    ' Ritorna le informazioni sull'Assembly generate dal Build
    ' ================================================================================
    Public ReadOnly Property ProxyAssembly() As solrero.IWebProxy.sAsm Implements solrero.IWebProxy.IWSProxy.ProxyAssembly
        Get
            Dim Tipo As Type
            Dim f As Integer
            Tipo = Nothing

            ' Cerca l'unica classe dell'Assembly che deriva da SoapHttpClientProtocol
            For Each Tipo In wsp.ProxyAssembly.GetTypes()
                ' Only a direct subclass of SoapHttpClientProtocolEx counts, and the first one
                ' found wins.
                If Tipo.BaseType Is GetType(solrero.Tools.WebServices.SoapHttpClientProtocolEx) Then
                    asm.Name = Tipo.Name
                    Exit For
                End If
            Next Tipo

            ' Legge i Metodi Pubblici dell'Assembly 
            mi = Tipo.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Public)

            f = 0
            Dim m As MethodInfo
            For Each m In mi
                ' Drops the asynchronous halves, so Add, BeginAdd and EndAdd yield just Add; any
                ' other method whose name starts with Begin or End is dropped too.
                If Not m.Name.StartsWith("Begin") And Not m.Name.StartsWith("End") Then
                    ' The array grows by one slot per kept name and ends with upper bound f minus
                    ' one, so it holds exactly the kept names in the order of mi.
                    ReDim Preserve asm.Methods(f)
                    asm.Methods(f) = m.Name
                    f += 1
                End If
            Next m

            Return asm
        End Get
    End Property

    ''' <summary>
    ''' MethodNum picks among overloads sharing MethodName, counting from one: with mi holding Foo,
    ''' Bar, Foo and MethodNum 2, the loop stops on the second Foo. It needs mi, so ProxyAssembly
    ''' must have been read first.
    ''' </summary>
    Public Function GetParameters(ByVal MethodName As String, ByVal MethodNum As Integer) As solrero.IWebProxy.ParmInfo Implements solrero.IWebProxy.IWSProxy.GetParameters
        Dim parm As New solrero.IWebProxy.ParmInfo
        Dim i As Integer
        Dim m As MethodInfo
        Dim p As ParameterInfo, Ps() As ParameterInfo

        i = 0
        ' Counts over the whole of mi, so methods left out of asm.Methods because of a Begin or
        ' End prefix can still be found here.
        For Each m In mi
            If m.Name = MethodName Then i += 1
            If i = MethodNum Then Exit For
        Next m

        ' If the loop runs out before reaching MethodNum, m is left on the last entry of mi, so
        ' error 24077 is raised then too, as when that entry's name differs from MethodName.
        If m.Name <> MethodName Or i <> MethodNum Then
            Err.Raise(24077, "Method Name inconsistency")
        Else
            Ps = m.GetParameters
            parm.Count = 0
            For Each p In Ps
                ' Name and ParameterType grow together, so entry k of each describes the same
                ' parameter and Count ends equal to their length; a method with no parameters
                ' gives Count 0 and both arrays unset.
                ReDim Preserve parm.Name(parm.Count)
                ReDim Preserve parm.ParameterType(parm.Count)
                parm.Name(parm.Count) = p.Name
                ' Full type name, such as System.Int32, or System.String[] for a string array.
                parm.ParameterType(parm.Count) = p.ParameterType.ToString()
                parm.Count += 1
            Next p
            Return parm
        End If

        Return Nothing

    End Function

    ' ================================================================================
    ' Ritorna l'AssemblyPath per il Build
    ' ================================================================================
    Public ReadOnly Property AssemblyPath() As String Implements solrero.IWebProxy.IWSProxy.AssemblyPath
        Get
            Return wsp.AssemblyPath
        End Get
    End Property

    ' ================================================================================
    ' Proprietà URL
    ' ================================================================================
    Public Property Url() As String Implements solrero.IWebProxy.IWSProxy.Url
        Get
            Return wsp.Url
        End Get
        Set(ByVal Value As String)
            ' Passed straight to wsp, so it applies to the next InvokeCall; before Build has run,
            ' wsp is Nothing and the assignment throws.
            wsp.Url = Value
        End Set
    End Property

    ' ================================================================================
    ' Proprietà TimeOut
    ' ================================================================================
    Public Property TimeOut() As Integer Implements solrero.IWebProxy.IWSProxy.TimeOut
        Get
            Return wsp.TimeOut
        End Get
        Set(ByVal Value As Integer)
            wsp.TimeOut = Value
        End Set
    End Property

    ' ================================================================================
    ' Proprietà SoapRequest (readonly)
    ' ================================================================================
    Public ReadOnly Property SoapRequest() As String Implements solrero.IWebProxy.IWSProxy.SoapRequest
        Get
            ' Read from wsp on every access; this class stores no copy.
            Return wsp.SoapRequest
        End Get
    End Property

    ' ================================================================================
    ' Proprietà SoapResponse (readonly)
    ' ================================================================================
    Public ReadOnly Property SoapResponse() As String Implements solrero.IWebProxy.IWSProxy.SoapResponse
        Get
            Return wsp.SoapResponse
        End Get
    End Property

    Public ReadOnly Property ElapsedTime() As Double Implements solrero.IWebProxy.IWSProxy.ElapsedTime
        Get
            ' Zero until the first InvokeCall, then the time of the most recent call in the
            ' timer's units.
            Return mElapsedTime
        End Get
    End Property

    ' ================================================================================
    ' Proprietà ErrorMsg
    ' ================================================================================
    Public Property ErrorMsg() As String Implements solrero.IWebProxy.IWSProxy.ErrorMsg
        Get
            Return wsp.ErrorMsg
        End Get
        Set(ByVal Value As String)
            wsp.ErrorMsg = Value
        End Set
    End Property


    Public Property typeName() As String Implements solrero.IWebProxy.IWSProxy.typeName
        Get
            Return wsp.typeName
        End Get
        Set(ByVal Value As String)
            wsp.typeName = Value
        End Set
    End Property

    Public Property methodName() As String Implements solrero.IWebProxy.IWSProxy.methodName
        Get
            Return wsp.methodName
        End Get
        Set(ByVal Value As String)
            wsp.methodName = Value
        End Set
    End Property

    ' ================================================================================
    ' Aggiunge un nuovo parametro
    ' ================================================================================
    Public Function AddParameter(ByVal param As Object) As Object Implements solrero.IWebProxy.IWSProxy.AddParameter
        ' Parameters build up in wsp in call order for the next InvokeCall until Clear empties
        ' them.
        wsp.AddParameter(param)
    End Function

    ' ================================================================================
    ' Svuota la lista dei parametri
    ' ================================================================================
    Public Function Clear() As Object Implements solrero.IWebProxy.IWSProxy.Clear
        wsp.Clear()
    End Function

    ' ******************************************************************************** '
    ' *******************************        Build       ***************************** '
    ' ******************************************************************************** '
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub Build(wsdlLocation as String, RefreshCache as Boolean) implements solrero.IWebProxy.IWSProxy.Build
        ' Each call replaces the previous wsp, so Url, TimeOut and parameters must be set again
        ' and ProxyAssembly read again to refresh mi; RefreshCache is passed through unchanged.
        wsp = New solrero.Tools.WebServices.clsWebServiceProxy(wsdlLocation, RefreshCache)
    End Sub

    ' ******************************************************************************** '
    ' *********************        InvokeCall        ***************************** '
    ' ******************************************************************************** '
    Public Function InvokeCall() As Object Implements solrero.IWebProxy.IWSProxy.InvokeCall
        Dim rvalue As Object
        Dim wspTimer As New solrero.Timers.StdTimer
        ' Started just before the call, so the measured time covers only wsp.InvokeCall and not
        ' the type check below.
        wspTimer.TimerStart()

        ' Serializzazione (WSProxy è MarshalByRef)
        rvalue = wsp.InvokeCall
        ' Stored even when the result is Nothing; if InvokeCall throws, this line is skipped and
        ' the previous time is kept.
        mElapsedTime = wspTimer.TimerStop

        If rvalue Is Nothing Then
            ' A null result is reported as the string Nothing rather than as a null reference.
            Return "Nothing"
        Else
            ' Matches on the exact full type name, so only these eleven types are returned as
            ' objects; a UInt32 result comes back as the string System.UInt32, and a DataSet as
            ' System.Data.DataSet.
            Select Case rvalue.GetType.ToString
                Case "System.String", "System.Int32", "System.Byte", _
                     "System.Char", "System.DateTime", "System.Double", _
                     "System.Decimal", "System.Int64", "System.Int16", _
                     "System.Single", "System.Boolean"
                    Return rvalue
                Case Else
                    Return rvalue.GetType.ToString
            End Select
        End If

    End Function

End Class
