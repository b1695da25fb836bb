Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Calrevel.Loyalty.Client
Imports WSCalrevelLoyalty

''' <summary>
''' The calls that reach the loyalty web service, against the stand-in in stubs/ on a free loopback
''' port.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    Private Const REQUEST As String = "<CalrevelLoyaltyMsg><MsgID>42</MsgID><MsgType>EARN</MsgType></CalrevelLoyaltyMsg>"
    Private ReadOnly _service As Stubs.LoyaltyService
    Private ReadOnly _url As String

    ''' <summary>
    ''' Binding port 0 lets the system pick an unused loopback port, which is released again when
    ''' the probe stops.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim oProbe As New TcpListener(IPAddress.Loopback, 0)
        oProbe.Start()
        FreePort = CType(oProbe.LocalEndpoint, IPEndPoint).Port
        oProbe.Stop()
    End Function

    Public Sub New()
        Dim sPrefix As String = "http://127.0.0.1:" & FreePort() & "/"
        _service = New Stubs.LoyaltyService(sPrefix)
        _url = sPrefix & "CalrevelLoyalty.asmx"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _service.Stop()
    End Sub

    ''' <summary>
    ''' settings must begin with | to close the URL field: "|" gives |SERVICEURL=&lt;url&gt;|.
    ''' </summary>
    Private Function Send(ByVal settings As String, ByVal message As String, ByRef response As String) As Integer
        Return New LoyaltyRequest("").Request("|SERVICEURL=" & _url & settings, message, response)
    End Function

    <Theory>
    <InlineData("|", "InvokeLoyalty")>
    <InlineData("|XMLCOMPRESSION=y|", "InvokeLoyaltyCompressed")>
    <InlineData("|XMLCOMPRESSION=Y|BATCH=Y|", "InvokeBatchLoyalty")>
    Public Sub SendGoesToTheOperationOfItsSettings(ByVal settings As String, ByVal operation As String)
        ' One instance: a compressed send before must leave the next send to its own settings.
        Dim oRequest As New LoyaltyRequest("")
        Dim response As String = Nothing
        Assert.Equal(0, oRequest.Request("|SERVICEURL=" & _url & "|XMLCOMPRESSION=Y|", REQUEST, response))
        Assert.Equal(0, oRequest.Request("|SERVICEURL=" & _url & settings, REQUEST, response))
        Assert.Equal(operation, LoyaltyRequestTests.Param(response, "ResponseDesc"))
        Assert.Contains("<MsgID>42</MsgID>", response)
        Assert.Contains("<MsgType>EARN</MsgType>", response)
    End Sub

    <Fact>
    Public Sub FaultsAndUnreachableServiceGive5006()
        Dim response As String = Nothing
        Assert.Equal(-5006, Send("|", "<NoType/>", response))
        Assert.Equal("-5006", LoyaltyRequestTests.Param(response, "ResponseCode"))

        ' Nothing listens on a freshly freed port, so the connection fails and gives the same
        ' -5006 as the fault.
        Assert.Equal(-5006, New LoyaltyRequest("").Request("|SERVICEURL=http://127.0.0.1:" & FreePort() & "/CalrevelLoyalty.asmx|", REQUEST, response))
        Assert.Equal("-5006", LoyaltyRequestTests.Param(response, "ResponseCode"))
    End Sub

    <Fact>
    Public Sub LoggingWritesRequestsResponsesAndErrorEntriesUnderTheRoot()
        ' A fresh temporary folder becomes the log root, since the root is read from CALREVEL_ROOT
        ' on each log write.
        Dim sRoot As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Environment.SetEnvironmentVariable("CALREVEL_ROOT", sRoot)
        Try
            Dim response As String = Nothing
            Assert.Equal(0, Send("|LOGLEVEL=2|", REQUEST, response))
            Dim sLog As String = File.ReadAllText(Path.Combine(sRoot, "visLOYALVISTA.log"))
            Assert.Contains("Request XML: " & REQUEST, sLog)
            Assert.Contains("Response XML: " & response, sLog)

            ' Deleting the log leaves only the failing call's entries for the checks below.
            File.Delete(Path.Combine(sRoot, "visLOYALVISTA.log"))
            ' With LOGLEVEL=1 and no SERVICEURL the call fails with -5002, logging an error entry
            ' with both XMLs but no Request Log entry.
            Assert.Equal(-5002, New LoyaltyRequest("").Request("|LOGLEVEL=1|", REQUEST, response))
            sLog = File.ReadAllText(Path.Combine(sRoot, "visLOYALVISTA.log"))
            Assert.DoesNotContain("Request Log", sLog)
            Assert.Contains("ErrorNo:-5002", sLog)
            Assert.Contains("Request XML: " & REQUEST, sLog)
            Assert.Contains("Response XML: " & response, sLog)
        Finally
            ' Setting the variable to Nothing removes it, so later logging uses the program's
            ' folder again.
            Environment.SetEnvironmentVariable("CALREVEL_ROOT", Nothing)
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Theory>
    <InlineData("|DISABLEPROXY=Y|PROXYURL=http://127.0.0.1:1/|SERVICETIMEOUTSECS=30|")>
    <InlineData("|PROXYURL=http://127.0.0.1:1/|PROXYWINAUTH=Y|")>
    <InlineData("|PROXYURL=http://127.0.0.1:1/|PROXYUSERNAME=user|")>
    Public Sub ConnectionSettingsStillReachTheLoopbackService(ByVal settings As String)
        Dim response As String = Nothing
        Assert.Equal(0, Send(settings, REQUEST, response))
        Assert.Equal("InvokeLoyalty", LoyaltyRequestTests.Param(response, "ResponseDesc"))
    End Sub

    <Fact>
    Public Sub InvokeReturnsTheServiceAnswer()
        Dim oConnector As ILoyaltyConnector = New LoyaltyRequest("|SERVICEURL=" & _url & "|")
        Assert.Equal("InvokeLoyalty", LoyaltyRequestTests.Param(oConnector.Invoke(REQUEST), "ResponseDesc"))
    End Sub

    <Fact>
    Public Sub ClientPulseAndAsyncFormsAnswer()
        ' The generated SOAP client is used directly, without LoyaltyRequest, to check its pulse
        ' and asynchronous forms.
        Dim oClient As New CalrevelLoyalty()
        oClient.Url = _url
        Assert.Matches("^\d{14}$", oClient.InvokePulse())
        Assert.Equal("InvokeLoyalty", LoyaltyRequestTests.Param(oClient.EndInvokeLoyalty(oClient.BeginInvokeLoyalty(REQUEST, Nothing, Nothing)), "ResponseDesc"))

        ' The handler keeps the event arguments and signals; waits are bounded at 10 seconds so a
        ' lost completion fails the test instead of hanging it.
        Dim oDone As New ManualResetEvent(False)
        Dim oArgs As InvokeLoyaltyCompletedEventArgs = Nothing
        AddHandler oClient.InvokeLoyaltyCompleted, Sub(sender, e)
                                                       oArgs = e
                                                       oDone.Set()
                                                   End Sub
        oClient.InvokeLoyaltyAsync(REQUEST, "first")
        Assert.True(oDone.WaitOne(10000))
        Assert.Equal("first", oArgs.UserState)
        Assert.Equal("InvokeLoyalty", LoyaltyRequestTests.Param(oArgs.Result, "ResponseDesc"))

        ' The event is still set from the first call, so it is reset before waiting on the second.
        oDone.Reset()
        oClient.InvokeLoyaltyAsync(REQUEST, "second")
        ' Cancelling by the same user state still raises InvokeLoyaltyCompleted, with Cancelled
        ' set.
        oClient.CancelAsync("second")
        Assert.True(oDone.WaitOne(10000))
        Assert.True(oArgs.Cancelled)
    End Sub

End Class
