Imports Calrevel.Common
Imports System.Xml
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Net
Imports System.Collections
Imports Calrevel.Loyalty.Client
Imports Calrevel.Loyalty.Support

Namespace visLOYALVISTA

''' <summary>
''' Each Request call resets the per-call state first: log flags, response, compression flag,
''' settings, version and date.
''' </summary>
<RequiresInitialization()> _
Public Class LoyaltyRequest
    Implements ILoyaltyConnector

    Const APP_NAME As String = "visLOYALVISTA"

    ' Declarations
    Private msRequestData As String = ""
    Private msResponseData As String = ""
    ''' <summary>
    ''' Request returns these negative codes, and they also appear as ResponseCode in the
    ''' CONNECTORERROR XML. The demo file lookup uses a separate positive code, 10.
    ''' </summary>
    Private Enum RETURNCODE As Integer
        OK = 0
        ERR_PARSE_SETTINGS = -5001
        ERR_SETTINGS_MISSING = -5002
        ERR_SVC_CONNECT = -5003
        ERR_EXCEPTION = -5004
        ERR_RequestResponse = -5005
        ERR_SVC_EXCEPTION = -5006
        ERR_BAD_XML = -5007
        ERR_DEMO_RESPONSE_FILE_DNE = -5008
        ERR_COMPRESS_MESSAGE = -5009
    End Enum

    Private mSettings As Hashtable
    Private msRequestInitDate As String = ""
    ''' <summary>
    ''' 0 turns logging off. Above 0, error logs carry the request and response XML. At 2, every
    ''' request and successful response is also logged.
    ''' </summary>
    Private mnLogLevel As Integer = 0
    Private mbRequestLogged As Boolean = False
    Private mbResponseLogged As Boolean = False
    Private mbConfigDisabled As Boolean = False
    'new variables to support compression of the XML strings
    Private mbCompressXML As Boolean = False
    Private msVersion As String

    Private ReadOnly _rawSettingString As String

    ''' <summary>
    ''' Looks for &lt;root&gt;\DemoLoyaltyResponses\&lt;MSGTYPE&gt;.xml. If the request cannot be
    ''' read, it returns an empty string. If the file is missing, it returns a CONNECTORERROR with
    ''' code 10.
    ''' </summary>
    Private Function GetDemoResponse() As String
        ' ---------------------------------------------------------------------
        ' Parameters: NONE
        ' Purpose: Locates and loads a Demo File specified by the operation 
        '          requested in the parameter associated with this class
        ' Returns: The Demo response XML
        ' ---------------------------------------------------------------------
        Dim oRequestDoc As XmlDocument
        Dim oMsgTypeNode As XmlNode
        Dim sResponsePath As String
        Dim sMsgType As String
        Dim oStream As StreamReader = Nothing
        Dim sRTNString As String

        ' Default to an Error Response
        sRTNString = ""
        Try
            ' Load the request XMLDoc
            Try
                oRequestDoc = New XmlDocument
                ' With no resolver, external entities and DTDs referenced by the request are not
                ' fetched while it loads.
                oRequestDoc.XmlResolver = Nothing
                oRequestDoc.LoadXml(msRequestData)
            Catch ex As Exception
                ErrorMgr(RETURNCODE.ERR_BAD_XML, "Error Loading Request Document: " & ex.Message.ToString(), "LoyaltyRequest.GetDemoResponse")
                Return "" ' can't read request
            End Try
            ' Make sure the MsgType node is present and valid
            With oRequestDoc
                oMsgTypeNode = .SelectSingleNode("CalrevelLoyaltyMsg/MsgType")
                If (oMsgTypeNode Is Nothing) Then
                    ErrorMgr(RETURNCODE.ERR_BAD_XML, "Error: MsgType node missing. Demo Response cannot be generated", "LoyaltyRequest.GetDemoResponse")
                    Return "" ' can't determine msg type
                End If
            End With
            ' The type is uppercased, so MsgType "balance" maps to BALANCE.xml whatever case the
            ' request used.
            sMsgType = oMsgTypeNode.InnerText.ToUpper
            oRequestDoc = Nothing
            oMsgTypeNode = Nothing
            ' create the response path string
            sResponsePath = IO.Path.Combine(Config.GetCalrevelRootPath, "DemoLoyaltyResponses")
            sResponsePath = IO.Path.Combine(sResponsePath, sMsgType & ".xml")

            'Default error response if demo is not found
            sRTNString = ErrorResponse(10, "Could Not Locate Associated Demo  Response File using: " & sResponsePath)
            Try
                oStream = New StreamReader(sResponsePath)
            Catch ex As Exception
                ErrorMgr(RETURNCODE.ERR_DEMO_RESPONSE_FILE_DNE, "Error: The Demo Response File: " & sResponsePath & " Could Not be Loaded.  exception: " & ex.Message.ToString(), "LoyaltyRequest.GetDemoResponse")
                Return sRTNString
            End Try
            If (oStream Is Nothing) Then
                ErrorMgr(RETURNCODE.ERR_DEMO_RESPONSE_FILE_DNE, "Error: The Demo Response File: " & sResponsePath & " Could Not be Loaded.", "LoyaltyRequest.GetDemoResponse")
                Return sRTNString
            End If
            ' ReadToEnd finishes before the Finally block closes the stream.
            Return oStream.ReadToEnd()
        Catch ex As Exception
            ErrorMgr(RETURNCODE.ERR_EXCEPTION, "Unexpected Error: " & ex.Message.ToString(), "LoyaltyRequest.GetDemoResponse")
            Return "" ' unhandled error
        Finally
            If Not oStream Is Nothing Then
                oStream.Close()
                oStream = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' The first character is the delimiter, and every setting must end with it. For example,
    ''' "|LOGLEVEL=2|BATCH=Y|" gives LOGLEVEL="2" and BATCH="Y". Null or empty input succeeds with
    ''' an empty table.
    ''' </summary>
    Private Function GetSysSettings(ByVal Settings As String, ByRef Outcome As String) As Boolean
        Dim nPos As Integer = 0
        Dim sDelimiter As String = ""
        Dim sRemainder As String = ""
        Dim sCurrString As String = ""
        Dim nDelimPos As Integer = 0

        Try
            ' A fresh table each call keeps settings from a previous call from leaking into this
            ' one.
            mSettings = New Hashtable
            If (Settings Is Nothing) Then
                Return True ' nothing parsed
            ElseIf (Settings.Length = 0) Then
                Return True ' nothing to parse
            Else
                sDelimiter = Settings.Chars(0) ' get our delimiter
            End If
            sRemainder = Settings.Substring(1)
            Do
                ' Text after the last delimiter is ignored, so an unterminated final setting is
                ' dropped.
                nPos = sRemainder.IndexOf(sDelimiter)
                If (nPos < 0) Then
                    Exit Do ' last delimiter char retrieved
                Else
                    sCurrString = sRemainder.Substring(0, nPos)
                    ' A segment shorter than 2 characters ends parsing. Two adjacent delimiters
                    ' therefore drop every setting after them.
                    If (sCurrString.Length < 2) Then : Exit Do : End If ' last setting parsed
                    nDelimPos = sCurrString.IndexOf("=")
                    ' A segment with no "=" or an empty key is skipped. Only the first "=" splits,
                    ' so values may contain "=".
                    If (nDelimPos > 0) Then
                        ' Keys are uppercased, so "batch" and "BATCH" count as duplicates.
                        ' Hashtable.Add then throws, and the whole parse returns False with that
                        ' message.
                        mSettings.Add(sCurrString.Substring(0, nDelimPos).ToUpper, sCurrString.Substring(nDelimPos + 1))
                    End If
                    sRemainder = sRemainder.Substring(nPos + 1)
                    If (sRemainder.Length < 1) Then
                        Exit Do ' last char in parse string, all settings parsed
                    End If
                End If
            Loop
            Return True ' found and parsed
        Catch ex As Exception
            Outcome = ex.Message.ToString
            Return False
        End Try
    End Function

    Private Sub LogRequest()
        ' ---------------------------------------------------------------------
        ' Purpose: Consolidates all of the request data and submits it to the
        '          config.LogMessage class.
        ' Returns: NONE
        ' ---------------------------------------------------------------------
        Dim sbLog As New StringBuilder() ' Use a stringbuilder to consolidate the log string

        Try
            sbLog.Append("visLOYALVISTA v ")
            sbLog.Append(msVersion)
            sbLog.Append("  Request Log. Request Date: ")
            sbLog.Append(msRequestInitDate)

            sbLog.Append(Environment.NewLine)
            sbLog.Append("Request XML: " & msRequestData)

            Config.LogMessage(APP_NAME, sbLog.ToString, Nothing)
            mbRequestLogged = True
        Catch ex As Exception
            ' we're losing the msg
        End Try
    End Sub

    Private Sub LogResponse()
        ' ---------------------------------------------------------------------
        ' Purpose: Consolidates all of the response data and submits it to the
        '          config.LogMessage class.
        ' Returns: NONE
        ' ---------------------------------------------------------------------
        Dim sbLog As New StringBuilder ' Use a stringbuilder to consolidate the log string

        Try
            sbLog.Append("visLOYALVISTA v ")
            sbLog.Append(msVersion)
            sbLog.Append(" Response Log Date: ")
            sbLog.Append(msRequestInitDate)

            sbLog.Append(Environment.NewLine)
            sbLog.Append("Response XML: " & msResponseData)

            Config.LogMessage(APP_NAME, sbLog.ToString, Nothing)
            mbRequestLogged = True
        Catch ex As Exception
            ' we lose the msg.
        End Try
    End Sub

    ''' <summary>
    ''' This never throws. The request and response XML are appended at most once per Request call,
    ''' and the response only once it is non-empty.
    ''' </summary>
    Private Sub ErrorMgr(ByVal ErrNumber As Integer, ByVal ErrMsg As String, ByVal ErrSource As String)
        ' ---------------------------------------------------------------------
        ' Purpose: Consolidates all of the error data and submits it to the
        '          config.LogMessage class.
        ' Returns: NONE
        ' ---------------------------------------------------------------------
        Dim sbError As New StringBuilder ' StringBuilder to consolidate the error log string

        Try
            sbError.Append("visLOYALVISTA v ")
            sbError.Append(msVersion)
            sbError.Append(" Error Log Date: ")
            sbError.Append(msRequestInitDate)

            sbError.Append(Environment.NewLine)
            sbError.Append("Error Encountered in: ")
            sbError.Append(ErrSource)
            sbError.Append(Environment.NewLine)
            sbError.Append(". ErrorNo:")
            sbError.Append(ErrNumber)
            sbError.Append(": ")
            sbError.Append(ErrMsg)

            If (mnLogLevel > 0) Then    'Interim solution for logging, always log request/responses is
                'loglevel is >0 - this way we can debug on the machines handeling errors
                'once fully in production we this logic will go away and revert back to 
                'using loglevel to log all errors.
                If Not mbRequestLogged Then
                    sbError.Append(Environment.NewLine)
                    sbError.Append("Request XML: " & msRequestData)
                    mbRequestLogged = True
                End If
                If Not mbResponseLogged Then
                    If msResponseData.Length > 0 Then
                        sbError.Append(Environment.NewLine)
                        sbError.Append("Response XML: " & msResponseData)
                        mbResponseLogged = True
                    End If
                End If
            End If
            Config.LogMessage(APP_NAME, sbError.ToString, Nothing)
        Catch ex As Exception
            ' We lose the error message
        Finally
        End Try
    End Sub

    Private Function GetExeName() As String
        ' ---------------------------------------------------------------------
        ' Purpose: Returns the Technical Name of the EXE
        ' Returns: String
        ' ---------------------------------------------------------------------
        ' This is the file holding this class, so the logged version is this connector's, not the
        ' host executable's.
        Return System.Reflection.Assembly.GetExecutingAssembly().Location
    End Function

    Private Function GetExeVersion() As String
        ' ---------------------------------------------------------------------
        ' Purpose: Returns the File Version of the EXE
        ' Returns: String
        ' ---------------------------------------------------------------------
        Return System.Diagnostics.FileVersionInfo.GetVersionInfo(GetExeName).FileVersion
    End Function

    ''' <summary>
    ''' The MsgType CONNECTORERROR marks responses built here, as opposed to ones returned by the
    ''' service. MsgTime is 14-digit local time, for example 20240131235959.
    ''' </summary>
    Private Function ErrorResponse(ByVal ResponseCode As Integer, ByVal ResponseDesc As String) As String
        ' ---------------------------------------------------------------------
        ' Purpose: Sends a generalized error response to requesting system
        ' Returns: String
        ' ---------------------------------------------------------------------
        Dim sRTNStr As String

        sRTNStr = "<CalrevelLoyaltyMsg>" & _
                      "<MsgID>0</MsgID>" & _
                      "<MsgType>CONNECTORERROR</MsgType>" & _
                      "<MsgTime>" & DateTime.Now.ToString("yyyyMMddHHmmss") & "</MsgTime>" & _
                      "<MsgResponseReq>N</MsgResponseReq>" & _
                      "<DataItem DataItemType=""MsgParamList"">" & _
                      "<Param Name=""ResponseCode"">"
        sRTNStr &= ResponseCode
        sRTNStr += "</Param>" & _
                      "<Param Name=""ResponseDesc"">"
        sRTNStr += System.Security.SecurityElement.Escape(ResponseDesc)
        sRTNStr += "</Param>" & _
                      "</DataItem>" & _
                    "</CalrevelLoyaltyMsg>"
        Return sRTNStr
    End Function

    <Obsolete("Consider using constructor specifying connector settings.")> _
    Public Sub New()
    End Sub

    Public Sub New(ByVal connectorSettings As String)
        _rawSettingString = connectorSettings
    End Sub

    ''' <summary>
    ''' The return value is 0 on success, or a RETURNCODE otherwise. RequestResponse is always
    ''' assigned in Finally, and after a failure it normally holds CONNECTORERROR XML.
    ''' </summary>
    Public Function Request(ByVal SystemSettings As String, ByVal RequestData As String, ByRef RequestResponse As String) As Integer
        ' ---------------------------------------------------------------------
        ' Purpose: Processes and sends a web service request from the calling application
        '          and returns the appropriate response. 
        ' Returns: Success: Returns 0, Errors return a negative number
        ' ---------------------------------------------------------------------
        Dim sParseSettingMsg As String = ""
        Dim oLoyaltyService As New WSCalrevelLoyalty.CalrevelLoyalty
        Dim sRequestToSend As String = "" 'request data when compressing 
        Dim UseBatchMode As Boolean
        Dim sCompressedResponse As String = ""
        Dim util As New Utility
        Dim oProxy As WebProxy


        Try
            '  Clear the log flags
            mbRequestLogged = False
            mbResponseLogged = False
            ' Clear Response
            msResponseData = ""
            mbCompressXML = False

            msRequestData = RequestData        ' Store the Original Request XML 
            ' Version and date must be set before the first ErrorMgr call, because every log
            ' header uses them.
            msVersion = GetExeVersion()
            msRequestInitDate = DateTime.Now.ToString

            'Parse the parameter details into our settings hashtable.
            If (GetSysSettings(SystemSettings, sParseSettingMsg) = False) Then
                msResponseData = ErrorResponse(RETURNCODE.ERR_PARSE_SETTINGS, "Could Not Parse Settings")
                ErrorMgr(RETURNCODE.ERR_PARSE_SETTINGS, "Error Parsing System Settings: " & sParseSettingMsg, "LoyaltyRequest.Request")
                Return RETURNCODE.ERR_PARSE_SETTINGS
            End If

            'If the hashtable does not contain a LogLevel setting or it is not a valid integer
            ' then set the LogLevel to 0 and turn logging off.
            If (mSettings.ContainsKey("LOGLEVEL") = False) Then
                mnLogLevel = 0
            ElseIf (IsNumeric(mSettings.Item("LOGLEVEL"))) Then
                ' Only exactly 2 enables request and response logging.
                mnLogLevel = mSettings.Item("LOGLEVEL")
                If (mnLogLevel = 2) Then
                    LogRequest()
                End If
            Else
                mnLogLevel = 0 ' Invalid Loglevel Setting defaults to OFF
            End If

            ' BATCH must be an uppercase "Y" and takes precedence: XMLCOMPRESSION is not read when
            ' batch is on. XMLCOMPRESSION and DEMOMODE also accept a lowercase "y".
            If (mSettings.ContainsKey("BATCH") AndAlso (mSettings.Item("BATCH").ToString = "Y")) Then
                UseBatchMode = True
            ElseIf (mSettings.ContainsKey("XMLCOMPRESSION") AndAlso (UCase(CStr(mSettings.Item("XMLCOMPRESSION"))) = "Y")) Then
                mbCompressXML = True
            End If

            ' Proxy errors are only logged. The request still goes ahead with the service object's
            ' existing proxy.
            Try


                'If we have specified a proxy setting then always ignore the system proxy setting
                If mSettings.ContainsKey("DISABLEPROXY") AndAlso (mSettings.Item("DISABLEPROXY").ToString = "Y") Then
                    ' DISABLEPROXY takes precedence over PROXYURL. A Nothing proxy sends the
                    ' request directly.
                    oLoyaltyService.Proxy = Nothing
                ElseIf mSettings.ContainsKey("PROXYURL") Then
                    ' The True argument bypasses the proxy for local addresses.
                    oProxy = New WebProxy(mSettings.Item("PROXYURL").ToString, True)
                    'If we have specified user credentials then add these to the proxy                                                                                                                       
                    If (mSettings.ContainsKey("PROXYWINAUTH") AndAlso (mSettings.Item("PROXYWINAUTH").ToString = "Y")) Then
                        ' Code 0 here writes an informational entry through the error log.
                        Me.ErrorMgr(0, "using win auth", "Request")
                        oProxy.Credentials = CredentialCache.DefaultNetworkCredentials
                    ElseIf mSettings.ContainsKey("PROXYUSERNAME") Then
                        ' PROXYPASSWORD must accompany PROXYUSERNAME. Without it, ToString throws,
                        ' and this proxy is never assigned.
                        oProxy.Credentials = New System.Net.NetworkCredential(mSettings.Item("PROXYUSERNAME").ToString, mSettings.Item("PROXYPASSWORD").ToString)
                    End If
                    oLoyaltyService.Proxy = oProxy
                End If


            Catch ex As Exception
                ErrorMgr(RETURNCODE.ERR_EXCEPTION, "Error creating proxy for web request. " & vbNewLine & ex.Message.ToString(), "LoyaltyRequest.Request")
            End Try

            ' This is checked before SERVICEURL, so demo mode needs no service settings. It
            ' returns OK even when the demo lookup fails.
            If mSettings.ContainsKey("DEMOMODE") AndAlso (UCase(CStr(mSettings.Item("DEMOMODE"))) = "Y") Then
                ' ------------------------------------------------------------
                ' System is configured in DEMOMODE, do not send the Request
                ' to the Service, just return the Demo XML for testing.
                ' -------------------------------------------------------------
                msResponseData = GetDemoResponse()
                Return RETURNCODE.OK
            End If
            ' ------------------------------------------------------------
            ' Validate the Service Settings
            ' -------------------------------------------------------------
            If (mSettings.ContainsKey("SERVICEURL") = False) Then
                ' Warn the Client that the appropriate settings are missing
                msResponseData = ErrorResponse(RETURNCODE.ERR_SETTINGS_MISSING, "SERVICEURL Setting Missing")
                ErrorMgr(RETURNCODE.ERR_SETTINGS_MISSING, "SERVICEURL Setting Missing", "LoyaltyRequest.Request")
                Return RETURNCODE.ERR_SETTINGS_MISSING
            End If

            Try
                ' A failure here is reported to the caller as ERR_SVC_CONNECT but logged as
                ' ERR_EXCEPTION.
                oLoyaltyService.Url = mSettings.Item("SERVICEURL")
            Catch ex As Exception
                ' Error Connecting to the Web Service URL
                msResponseData = ErrorResponse(RETURNCODE.ERR_SVC_CONNECT, "Error Connecting to Service URL: " & ex.Message.ToString())
                ErrorMgr(RETURNCODE.ERR_EXCEPTION, ex.Message.ToString, "LoyaltyRequest.Request")
                Return RETURNCODE.ERR_SVC_CONNECT
            End Try

            'If a service timeout is set, assign it to the calrevel loyalty service object.
            If (mSettings.ContainsKey("SERVICETIMEOUTSECS") = True) Then oLoyaltyService.Timeout = (CInt(mSettings.Item("SERVICETIMEOUTSECS")) * 1000)

            ' If compression gives nothing, the request falls back to an uncompressed send instead
            ' of failing.
            If mbCompressXML Then
                sRequestToSend = util.CompressString(msRequestData)
                If String.IsNullOrEmpty(sRequestToSend) Then
                    mbCompressXML = False
                    ErrorMgr(RETURNCODE.ERR_COMPRESS_MESSAGE, "Error compressing Loyalty message.  Send uncompressed.", "LoyaltyRequest.Request")
                End If
            End If
            ' ------------------------------------------------------------
            ' Send the requested response to the application
            ' -------------------------------------------------------------
            If (UseBatchMode = True) Then
                ' Batch mode always sends the original uncompressed XML.
                msResponseData = oLoyaltyService.InvokeBatchLoyalty(msRequestData)
            Else
                If mbCompressXML Then
                    'If we're using compression, we'll pass that request in compressed form, then uncompress 
                    'before the request data is passed back to the consuming system.
                    sCompressedResponse = oLoyaltyService.InvokeLoyaltyCompressed(sRequestToSend)
                    msResponseData = util.DecompressString(sCompressedResponse)
                    ' An empty decompressed result counts as failure, and the response is not
                    ' logged.
                    If String.IsNullOrEmpty(msResponseData) Then
                        msResponseData = ErrorResponse(RETURNCODE.ERR_COMPRESS_MESSAGE, "Error decompressing Loyalty message.")
                        ErrorMgr(RETURNCODE.ERR_COMPRESS_MESSAGE, "Error decompressing Loyalty message. ", "LoyaltyRequest.Request")
                        Return RETURNCODE.ERR_COMPRESS_MESSAGE
                    End If
                Else
                    'if compression of the XML is not turned on, then just pass it along as usual.
                    msResponseData = oLoyaltyService.InvokeLoyalty(msRequestData)
                End If
            End If

            ' Only responses that reach this point are logged at level 2. Error paths rely on
            ' ErrorMgr instead.
            If (mnLogLevel = 2) Then LogResponse()
            Return RETURNCODE.OK
        Catch ex As System.Net.WebException
            msResponseData = ErrorResponse(RETURNCODE.ERR_SVC_EXCEPTION, "Web Service Exception: " & ex.Message.ToString())
            ErrorMgr(RETURNCODE.ERR_SVC_EXCEPTION, ex.Message.ToString, "LoyaltyRequest.Request")

            Return RETURNCODE.ERR_SVC_EXCEPTION

        Catch ex As System.Web.Services.Protocols.SoapException
            msResponseData = ErrorResponse(RETURNCODE.ERR_SVC_EXCEPTION, "Web Service Exception: " & ex.Message.ToString())
            ErrorMgr(RETURNCODE.ERR_SVC_EXCEPTION, ex.Message.ToString, "LoyaltyRequest.Request")

            Return RETURNCODE.ERR_SVC_EXCEPTION

        Catch ex As Exception
            ' Unexpected error has occured
            msResponseData = ErrorResponse(RETURNCODE.ERR_EXCEPTION, "Unexpected Exception: " & ex.Message.ToString())
            ErrorMgr(RETURNCODE.ERR_EXCEPTION, ex.Message.ToString, "LoyaltyRequest.Request")
            Return RETURNCODE.ERR_EXCEPTION

        Finally
            ' ------------------------------------------------------------
            ' Clean up and return the response data
            ' -------------------------------------------------------------
            oLoyaltyService = Nothing
            ' This runs on every exit path, including early returns, so the caller always receives
            ' msResponseData.
            RequestResponse = msResponseData
        End Try
    End Function

    ''' <summary>
    ''' On any nonzero code this throws, and the CONNECTORERROR XML is discarded. Demo mode returns
    ''' OK, so its error XML still comes back as a normal response.
    ''' </summary>
    Public Function Invoke(ByVal requestXml As String) As String Implements ILoyaltyConnector.Invoke
        Dim response As String = Nothing
        Dim result As Integer = Me.Request(_rawSettingString, requestXml, response)
        If result <> RETURNCODE.OK Then
            Throw New LoyaltyConnectorException(result, "See logs for further details.")
        End If
        Return response
    End Function

End Class

End Namespace
