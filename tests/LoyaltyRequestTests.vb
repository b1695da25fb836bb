Imports System.IO
Imports System.Xml
Imports Calrevel.Loyalty.Client

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LoyaltyRequestTests

    Private Const BALANCE_REQUEST As String = "<CalrevelLoyaltyMsg><MsgID>7</MsgID><MsgType>balance</MsgType></CalrevelLoyaltyMsg>"

    Friend Shared Function Param(ByVal response As String, ByVal name As String) As String
        Dim oDoc As New XmlDocument()
        oDoc.LoadXml(response)
        Return oDoc.SelectSingleNode("CalrevelLoyaltyMsg/DataItem/Param[@Name='" & name & "']").InnerText
    End Function

    <Fact>
    Public Sub DemoModeAnswersFromTheDemoFileOrWithCode10()
        Dim response As String = Nothing
        Assert.Equal(0, New LoyaltyRequest("").Request("|DEMOMODE=y|", BALANCE_REQUEST, response))
        Assert.Equal(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DemoLoyaltyResponses", "BALANCE.xml")), response)

        Assert.Equal(0, New LoyaltyRequest("").Request("|DEMOMODE=Y|", BALANCE_REQUEST.Replace("balance", "NOSUCHTYPE"), response))
        Assert.Contains("<MsgType>CONNECTORERROR</MsgType>", response)
        Assert.Equal("10", Param(response, "ResponseCode"))
    End Sub

    <Theory>
    <InlineData("|SERVICEURL=http://127.0.0.1:1/|serviceurl=http://127.0.0.1:2/|", -5001)>
    <InlineData("|LOGLEVEL=0|", -5002)>
    <InlineData("|SERVICEURL=CalrevelLoyalty.asmx|", -5003)>
    Public Sub SettingsFailuresGiveTheirCodeAndConnectorError(ByVal settings As String, ByVal code As Integer)
        Dim response As String = Nothing
        Assert.Equal(code, New LoyaltyRequest("").Request(settings, BALANCE_REQUEST, response))
        Assert.Contains("<MsgType>CONNECTORERROR</MsgType>", response)
        Assert.Equal(code.ToString(), Param(response, "ResponseCode"))
    End Sub

    <Fact>
    Public Sub LoggingWritesRequestsAndErrorEntriesUnderTheRoot()
        Dim sRoot As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Environment.SetEnvironmentVariable("CALREVEL_ROOT", sRoot)
        Try
            Dim response As String = Nothing
            Assert.Equal(0, New LoyaltyRequest("").Request("|LOGLEVEL=2|DEMOMODE=Y|", BALANCE_REQUEST, response))
            Dim sLog As String = File.ReadAllText(Path.Combine(sRoot, "visLOYALVISTA.log"))
            Assert.Contains("Request Log", sLog)
            Assert.Contains("Request XML: " & BALANCE_REQUEST, sLog)

            File.Delete(Path.Combine(sRoot, "visLOYALVISTA.log"))
            Assert.Equal(-5002, New LoyaltyRequest("").Request("|LOGLEVEL=1|", BALANCE_REQUEST, response))
            sLog = File.ReadAllText(Path.Combine(sRoot, "visLOYALVISTA.log"))
            Assert.DoesNotContain("Request Log", sLog)
            Assert.Contains("ErrorNo:-5002", sLog)
            Assert.Contains("Request XML: " & BALANCE_REQUEST, sLog)
            Assert.Contains("Response XML: " & response, sLog)
        Finally
            Environment.SetEnvironmentVariable("CALREVEL_ROOT", Nothing)
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub InvokeThrowsTheCodeAsErrorNumber()
        Dim oConnector As ILoyaltyConnector = New LoyaltyRequest("|DEMOMODE=N|")
        Dim ex As LoyaltyConnectorException = Assert.Throws(Of LoyaltyConnectorException)(Function() oConnector.Invoke(BALANCE_REQUEST))
        Assert.Equal(-5002, ex.ErrorNumber)
    End Sub

End Class
