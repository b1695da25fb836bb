Imports System.IO
Imports System.Xml
Imports Calrevel.Loyalty.Client

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The assembly attribute runs tests one at a time, so the ServiceTests case that sets the
''' process-wide CALREVEL_ROOT cannot affect a test beside it.
''' </summary>
Public Class LoyaltyRequestTests

    Private Const BALANCE_REQUEST As String = "<CalrevelLoyaltyMsg><MsgID>7</MsgID><MsgType>balance</MsgType></CalrevelLoyaltyMsg>"

    ''' <summary>
    ''' Finds a Param under any DataItem by its Name attribute; when none matches, SelectSingleNode
    ''' gives Nothing and InnerText throws, failing the test.
    ''' </summary>
    Friend Shared Function Param(ByVal response As String, ByVal name As String) As String
        Dim oDoc As New XmlDocument()
        oDoc.LoadXml(response)
        Return oDoc.SelectSingleNode("CalrevelLoyaltyMsg/DataItem/Param[@Name='" & name & "']").InnerText
    End Function

    <Fact>
    Public Sub DemoModeAnswersFromTheDemoFileOrWithCode10()
        Dim response As String = Nothing
        ' DEMOMODE is taken as y or Y, and the answer for the lowercase type balance must equal
        ' DemoLoyaltyResponses/BALANCE.xml.
        Assert.Equal(0, New LoyaltyRequest("").Request("|DEMOMODE=y|", BALANCE_REQUEST, response))
        Assert.Equal(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DemoLoyaltyResponses", "BALANCE.xml")), response)

        ' A type with no demo file still returns 0, but the answer is a CONNECTORERROR message
        ' with ResponseCode 10.
        Assert.Equal(0, New LoyaltyRequest("").Request("|DEMOMODE=Y|", BALANCE_REQUEST.Replace("balance", "NO&amp;SUCH"), response))
        Assert.Contains("<MsgType>CONNECTORERROR</MsgType>", response)
        Assert.Equal("10", Param(response, "ResponseCode"))
    End Sub

    <Theory>
    <InlineData("|SERVICEURL=http://127.0.0.1:1/|serviceurl=http://127.0.0.1:2/|", -5001)>
    <InlineData("|LOGLEVEL=0|", -5002)>
    <InlineData("|SERVICEURL=CalrevelLoyalty.asmx|", -5003)>
    Public Sub SettingsFailuresGiveTheirCodeAndConnectorError(ByVal settings As String, ByVal code As Integer)
        Dim response As String = Nothing
        ' The code comes back both as the return value and as ResponseCode in the answer; every
        ' -5002 case in these tests has no SERVICEURL.
        Assert.Equal(code, New LoyaltyRequest("").Request(settings, BALANCE_REQUEST, response))
        Assert.Contains("<MsgType>CONNECTORERROR</MsgType>", response)
        Assert.Equal(code.ToString(), Param(response, "ResponseCode"))
    End Sub

    <Fact>
    Public Sub InvokeThrowsTheCodeAsErrorNumber()
        ' Invoke takes its settings from the constructor and throws the code instead of returning
        ' it.
        Dim oConnector As ILoyaltyConnector = New LoyaltyRequest("|DEMOMODE=N|")
        Dim ex As LoyaltyConnectorException = Assert.Throws(Of LoyaltyConnectorException)(Function() oConnector.Invoke(BALANCE_REQUEST))
        Assert.Equal(-5002, ex.ErrorNumber)
    End Sub

End Class
