Imports System.IO
Imports System.Net
Imports System.Text
Imports log4net.Appender
Imports Xunit.Abstractions
Imports Xunit.Sdk

<Assembly: TestFramework("R_Web.API.Tests.WebTestFramework", "RWebAPI.Tests")>

' R_TokenManager reads its key from the domain's settings (the example's Web.config) once: before any test,
' as System.Web's configuration, which takes over once a test uses System.Web, doesn't hold them.
Public Class WebTestFramework
    Inherits XunitTestFramework

    Public Sub New(poSink As IMessageSink)
        MyBase.New(poSink)
        ' RunClassConstructor forces R_TokenManager's static constructor now instead of at its
        ' first use.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(R_TokenManager).TypeHandle)
    End Sub
End Class

' A small HTTP server on 127.0.0.1 for the client tests: records one request, answers as set.
Public Class TestServer
    Implements IDisposable

    Private ReadOnly _Listener As New HttpListener
    Public ReadOnly Url As String
    Public ReplyStatus As Integer = 200
    Public ReplyBody As String = ""
    ''' <summary>
    ''' Written by the listener thread for each request and read by the test after its client call
    ''' returns; each request overwrites them.
    ''' </summary>
    Public Method, PathAndQuery, ContentType, Body As String
    Public Headers As Specialized.NameValueCollection

    Public Sub New()
        ' Binding port 0 lets the system choose a free port; the probe is stopped so HttpListener
        ' can take that port.
        Dim loProbe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        loProbe.Start()
        Url = $"http://127.0.0.1:{CType(loProbe.LocalEndpoint, IPEndPoint).Port}/"
        loProbe.Stop()
        _Listener.Prefixes.Add(Url)
        _Listener.Start()
        _Listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(poResult As IAsyncResult)
        Dim loContext As HttpListenerContext
        Try
            ' EndGetContext throws once Dispose closes the listener; returning there ends the
            ' accept loop.
            loContext = _Listener.EndGetContext(poResult)
        Catch ex As Exception
            Return
        End Try
        ' Re-arms before handling, so a following request is accepted while this one is answered.
        _Listener.BeginGetContext(AddressOf Answer, Nothing)
        With loContext.Request
            Method = .HttpMethod
            PathAndQuery = .Url.PathAndQuery
            ContentType = .ContentType
            Headers = .Headers
            ' The body is always read as UTF-8.
            Body = New StreamReader(.InputStream, Encoding.UTF8).ReadToEnd()
        End With
        Dim laReply = Encoding.UTF8.GetBytes(ReplyBody)
        ' Status is set before the body is written, as the first write sends the headers.
        loContext.Response.StatusCode = ReplyStatus
        loContext.Response.OutputStream.Write(laReply, 0, laReply.Length)
        loContext.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Close()
    End Sub
End Class

' The API log as log4net hands it on, read through a MemoryAppender.
Public Module ApiLog
    ''' <summary>
    ''' Lazy makes BasicConfigurator add the memory appender once per run, however many tests call
    ''' Start.
    ''' </summary>
    Private ReadOnly _Appender As New Lazy(Of MemoryAppender)(
        Function()
            Dim loAppender As New MemoryAppender
            log4net.Config.BasicConfigurator.Configure(loAppender)
            Return loAppender
        End Function)

    Public Sub Start()
        Dim loAppender = _Appender.Value
    End Sub

    Public Function Entry(pcFunction As String) As log4net.Core.LoggingEvent
        ' SingleOrDefault gives Nothing when no event matches and throws on two, so each test logs
        ' under its own API function name.
        Return _Appender.Value.GetEvents().SingleOrDefault(Function(x) x.LoggerName = "BravoVex.API.Authorization.APILogger" AndAlso
                                                             CStr(x.LookupProperty("API_Function")) = pcFunction)
    End Function
End Module
