' A stand-in for the loyalty web service, which can't be had here. It answers the four SOAP 1.1
' operations of WSCalrevelLoyalty.CalrevelLoyalty (document/literal wrapped, namespace
' http://tempuri.org/) with System.Net.HttpListener on the loopback prefix it is given, for the
' example and the tests. Run: mono LoyaltyService.exe http://127.0.0.1:8080/
Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports Calrevel.Common

Namespace Stubs

Public Class LoyaltyService

    Private Shared ReadOnly SOAP As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly TEMPURI As XNamespace = "http://tempuri.org/"
    Private ReadOnly _listener As New HttpListener()

    Public Shared Sub Main(ByVal args() As String)
        Dim oService As New LoyaltyService(args(0))
        Console.WriteLine("Loyalty service stand-in listening on " & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(ByVal prefix As String)
        _listener.Prefixes.Add(prefix)
        _listener.Start()
        Dim oThread As New Thread(AddressOf Serve)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim oContext As HttpListenerContext
            Try
                oContext = _listener.GetContext()
            Catch ex As Exception
                Return ' stopped
            End Try
            Dim oBody As XElement
            Try
                Dim oRequest As XElement
                Using oReader As New StreamReader(oContext.Request.InputStream)
                    oRequest = XElement.Parse(oReader.ReadToEnd()).Element(SOAP + "Body").Elements().First()
                End Using
                Dim sOperation As String = oRequest.Name.LocalName
                oBody = New XElement(TEMPURI + (sOperation & "Response"), New XElement(TEMPURI + (sOperation & "Result"), Answer(sOperation, oRequest.Element(TEMPURI + "XMLMsgIn")?.Value)))
            Catch ex As Exception
                oContext.Response.StatusCode = 500
                oBody = <soap:Fault xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><faultcode>soap:Server</faultcode><faultstring><%= ex.Message %></faultstring></soap:Fault>
            End Try
            oContext.Response.ContentType = "text/xml; charset=utf-8"
            Try
                Using oWriter As New StreamWriter(oContext.Response.OutputStream)
                    oWriter.Write(New XElement(SOAP + "Envelope", New XElement(SOAP + "Body", oBody)).ToString())
                End Using
            Catch ex As IOException
                ' the caller has gone (a cancelled call): drop the answer and serve the next one
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' InvokePulse answers the time; the others answer a CalrevelLoyaltyMsg with the request's
    ''' MsgID and MsgType and the operation's name as ResponseDesc. A message that is not XML or
    ''' has no MsgType throws, and the caller gets a SOAP fault.
    ''' </summary>
    Private Shared Function Answer(ByVal operation As String, ByVal message As String) As String
        If operation = "InvokePulse" Then Return DateTime.Now.ToString("yyyyMMddHHmmss")
        Dim util As New Utility
        Dim bCompressed As Boolean = (operation = "InvokeLoyaltyCompressed")
        If bCompressed Then message = util.DecompressString(message)
        Dim oMessage As XElement = XElement.Parse(message)
        If oMessage.<MsgType>.Value Is Nothing Then Throw New ArgumentException("MsgType missing")
        Dim sAnswer As String = (<CalrevelLoyaltyMsg>
                                     <MsgID><%= oMessage.<MsgID>.Value %></MsgID>
                                     <MsgType><%= oMessage.<MsgType>.Value %></MsgType>
                                     <MsgTime><%= DateTime.Now.ToString("yyyyMMddHHmmss") %></MsgTime>
                                     <MsgResponseReq>N</MsgResponseReq>
                                     <DataItem DataItemType="MsgParamList">
                                         <Param Name="ResponseCode">0</Param>
                                         <Param Name="ResponseDesc"><%= operation %></Param>
                                     </DataItem>
                                 </CalrevelLoyaltyMsg>).ToString()
        If bCompressed Then Return util.CompressString(sAnswer)
        Return sAnswer
    End Function

End Class

End Namespace
