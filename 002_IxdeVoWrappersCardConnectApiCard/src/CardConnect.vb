' Wraps a payment gateway's REST API: authorization, capture, void, refund, inquiry, BIN lookup,
' settlement, funding and stored-profile calls, plus credential and reachability checks. Every
' call goes through CreateRequest, which builds one HttpWebRequest against the base address with
' Basic credentials and stores it in shared Request and Response fields. Each call then writes a
' JSON body or switches to GET, logs the request and raw reply to Trace, and wraps the reply in a
' response object. Failures never throw to the caller; they come back as declined responses or
' Nothing, with the text kept in Error. Most lookup and profile calls retry in a loop when the
' server answers 429.
#Region " Imports "

Imports System.Net
Imports Newtonsoft.Json
Imports System.Threading
Imports IxdeVo.Wrappers.CardConnectApi

#End Region

Public Class CardConnect

#Region " Variable Defs "

    Public Property Trace As Trace
    Public Property TraceID As Guid
    Get
        Return Trace.TraceID
    End Get
    Set(value As Guid)
        Trace.TraceID = value
    End Set
    End Property
    
    ''' <summary>
    ''' Shared by every call, so an instance handles one request at a time; CreateRequest closes the
    ''' previous Response before it replaces Request.
    ''' </summary>
    Private Request As HttpWebRequest
    Private Response As HttpWebResponse
#End Region

    ''' <summary>
    ''' Base address used by the parameterless constructor; the other constructor replaces it, which
    ''' a ReadOnly field allows only inside a constructor.
    ''' </summary>
    Private ReadOnly _uri As String = "https://boltgw-uat.cardconnect.com/cardconnect/rest"
    ''' <summary>
    ''' Extra name/value pairs sent with Authorize as one JSON string under "userfields"; Authorize
    ''' can also write "invoiceid" into it, and that entry stays for later calls on the same
    ''' instance.
    ''' </summary>
    Private ReadOnly _userFields As Dictionary(Of String, String)
    Public ReadOnly Property UserFields As Dictionary(Of String, String)
    Get
        Return _userFields
    End Get
    End Property
    ''' <summary>
    ''' When true, Authorize, Capture, Void, Refund and Reverse return a built response from
    ''' BypassResponse and make no network call; the lookup, profile and settlement calls ignore it.
    ''' </summary>
    Private _bypass As Boolean
    Public Property Bypass As Boolean
    Get
        Return _bypass
    End Get
    Set(value As Boolean)
        _bypass = value
    End Set
    End Property
    ''' <summary>
    ''' Read only by BypassResponse: the exact value "Decline" gives a declined result, and any
    ''' other value, Nothing included, gives an approval.
    ''' </summary>
    Private _BypassStatus As String
    Public Property BypassStatus As String
    Get
        Return _BypassStatus
    End Get
    Set(value As String)
        _BypassStatus = value
    End Set
    End Property
    ''' <summary>
    ''' Drops one trailing slash so that CreateRequest, which adds its own "/", does not build a
    ''' double slash before the command.
    ''' </summary>
    Public Sub New(uri As String)

        If uri.EndsWith("/") Then uri = Left(uri, uri.Length - 1)
        _uri = uri
        ' ServicePointManager is process-wide, so this forces TLS 1.2 for every HttpWebRequest in
        ' the process, not only this instance's.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        _userFields = New Dictionary(Of String, String)
        Trace = New Trace
    End Sub


    ''' <summary>
    ''' Written only on failure paths and never cleared, so after a later success it still holds the
    ''' message of the most recent failure.
    ''' </summary>
    Private _errorMsg As String
    Public ReadOnly Property [Error] As String
    Get
        Return _errorMsg
    End Get
    End Property


    ''' <summary>
    ''' Write-only setter used by the error paths to set the text that the public Error property
    ''' returns.
    ''' </summary>
    Private WriteOnly Property SetErrorMsg As String
    Set(value As String)
        _errorMsg = value
    End Set
    End Property

    ''' <summary>
    ''' Keeps the field's initial base address; like the other constructor it creates the Trace and
    ''' UserFields instances that every call needs.
    ''' </summary>
    Public Sub New()
        Trace = New Trace
        
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        _userFields = New Dictionary(Of String, String)
    End Sub

    Property Verify As Boolean
    Property MerchantId As String
    Property UserName As String
    Property Password As String

    ''' <summary>
    ''' Builds the request for one command path as a PUT with a JSON content type; GET and DELETE
    ''' callers change Method afterwards, and an empty command targets the base address plus "/".
    ''' </summary>
    Sub CreateRequest(command As String)
        ' Closing the last response releases its connection before a new request is made on the
        ' same instance.
        Response?.Close()
        Request = HttpWebRequest.Create(String.Concat(_uri, "/", command))
        Request.Method = "PUT"
        Request.ContentType = "application/json"
        ' Credentials are encoded as "UserName:Password" with the system default encoding and then
        ' Base64, the HTTP Basic scheme, and are sent on every call.
        Request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Text.Encoding.Default.GetBytes(UserName & ":" & Password)))
    End Sub
    ''' <summary>
    ''' Builds a gateway-shaped reply without a network call; respstat "A" marks approval and "C" a
    ''' decline, which is what Reverse checks for.
    ''' </summary>
    Private Function BypassResponse(account As String, amount As String) As CardConnectResponse
        Dim result = New CardConnectResponse("")
        Select Case BypassStatus
            Case "Decline"
                result.respstat = "C"
                result.authcode = ""
                result.respcode = "99"
                result.resptext = "Declined(Bypass)"
                ' The retref is "BYP" plus 14 digits of local time to the second, so two bypass
                ' calls within the same second get the same retref.
                result.retref = "BYP" & Now.ToString("yyyyMMddHHmmss")
                result.respproc = "Bypass"
                result.amount = amount
                result.account = account
            Case Else
                result.respstat = "A"
                result.authcode = "999999"
                result.respcode = "0"
                result.resptext = "Approved(Bypass)"
                result.retref = "BYP" & Now.ToString("yyyyMMddHHmmss")
                result.respproc = "Bypass"
                result.amount = amount
                result.account = account
        End Select
        Trace.AddEntry("Bypass", result.ToString)
        Return result
    End Function
    ''' <summary>
    ''' Card overload with no bank routing number; it passes Nothing so the "bankaba" field is left
    ''' out.
    ''' </summary>
    Public Function Authorize(Account As String, expiry As String, amount As String, currency As String, otherParams As Dictionary(Of String, String)) As CardConnectResponse
        Return Authorize(Account, Nothing, expiry, amount, currency, otherParams)
    End Function
    ''' <summary>
    ''' Sends an authorization. The body holds merchid, account, expiry and amount, then optional
    ''' bankaba, currency, userfields and the caller's extra pairs; the reply is returned as parsed.
    ''' Reverse also calls this with a negated amount to issue a credit against a stored token.
    ''' </summary>
    Public Function Authorize(Account As String, ABA As String, expiry As String, amount As String, currency As String, otherParams As Dictionary(Of String, String)) As CardConnectResponse
        Try
            ' Bypass is checked first, so neither MerchantId nor the credentials matter in that
            ' mode.
            If Bypass Then Return BypassResponse(Account, amount)
            CreateRequest("auth")
            Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"account", Account},
                    {"expiry", expiry},
                    {"amount", amount}
                }
            ' The routing number is sent only when it has visible characters.
            If Not String.IsNullOrWhiteSpace(ABA) Then cardData.Add("bankaba", ABA)
            cardData.Add("currency", currency)
            ' The invoice id is copied into the instance-level UserFields, so it is also sent with
            ' later Authorize calls unless the caller replaces it.
            If otherParams IsNot Nothing AndAlso otherParams.ContainsKey("invoiceid") Then UserFields("invoiceid") = otherParams.Item("invoiceid")
            ' The whole dictionary is sent as one JSON string value, not as a nested object.
            If UserFields.Count > 0 Then cardData.Add("userfields", JsonConvert.SerializeObject(UserFields))
            If otherParams IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In otherParams
                    ' Keys already set above win: an extra pair named "amount" or "account" is
                    ' skipped, not overwritten.
                    If Not cardData.ContainsKey(kvp.Key) Then
                        cardData.Add(kvp.Key, kvp.Value)
                        ' A "profile" pair adds a stored-credential marker: value "y" in any case
                        ' adds cofpermission "y", and any other value adds cof "c".
                        If kvp.Key.ToLower = "profile" AndAlso kvp.Value.ToLower = "y" Then
                            cardData.Add("cofpermission", "y")
                        ElseIf kvp.Key.ToLower = "profile" Then
                            cardData.Add("cof", "c")
                        End If
                    End If
                Next
            End If
            ' The body must be fully written and the stream closed before GetResponse sends the
            ' request.
            Using sw = New IO.StreamWriter(Request.GetRequestStream())
                sw.Write(JsonConvert.SerializeObject(cardData))
            End Using
            ' The log gets a masked copy made by TraceData, while the unmasked body went to the
            ' server.
            Trace.AddEntry("Authorize-Request", TraceData(cardData))
            Response = Request.GetResponse()
            Dim sr = New IO.StreamReader(Response.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Trace.AddEntry("Authorize-Response", line)

            Dim resp = New CardConnectResponse(line)
            ' When the reply has no last four digits but has a token, they come from the token's
            ' end; a token ending in "4321" gives lastfour "4321".
            If String.IsNullOrWhiteSpace(resp.lastfour) AndAlso Not String.IsNullOrWhiteSpace(resp.token) Then resp.lastfour = resp.token.Substring(resp.token.Length - 4)

            Return resp
        Catch webEx As WebException
            Dim result = WebErrorHandler(webEx)
            Trace.AddEntry("Authorize-Resp", result.ToString)
            Return result
        Catch ex As Exception
            Dim result = ErrorHandler(ex)
            Trace.AddEntry("Authorize-Resp", result.ToString)
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Returns a JSON log copy of a request body with card data masked. An account of ten
    ''' characters "1234567890" becomes "******7890", and one of four characters or fewer is fully
    ''' starred; expiry, bankaba and cvv2 are fully starred, and key matching ignores case.
    ''' </summary>
    Private Function TraceData(data As Dictionary(Of String, String)) As String
        Dim copy = New Dictionary(Of String, String)(data)
        For Each key In data.Keys
            Dim value = data(key)
            ' Nothing values stay as they are in the copy, since measuring their length would
            ' throw.
            If value Is Nothing Then Continue For
            Select Case key.ToLower
                Case "account"
                    copy(key) = If(value.Length > 4, New String("*"c, value.Length - 4) & value.Substring(value.Length - 4), New String("*"c, value.Length))
                Case "expiry", "bankaba", "cvv2"
                    copy(key) = New String("*"c, value.Length)
            End Select
        Next
        Return JsonConvert.SerializeObject(copy)
    End Function

    ''' <summary>
    ''' Records the message in Error, logs the full exception, and returns a declined response whose
    ''' text is the message, so callers check respstat instead of catching.
    ''' </summary>
    Private Function ErrorHandler(ex As Exception) As CardConnectResponse
        SetErrorMsg = ex.Message
        Trace.AddEntry("Error", ex.ToString())

        Return New CardConnectResponse("") With {
                .respstat = "C",
                .resptext = ex.Message
            }
    End Function

    ''' <summary>
    ''' Logs the error body of a failed call and closes the error response; when the exception
    ''' carries no response, nothing is logged.
    ''' </summary>
    Private Sub TraceWebError(command As String, ex As WebException)
        If ex.Response IsNot Nothing Then
            Dim sr = New IO.StreamReader(ex.Response?.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Trace.AddEntry(command, ex.ToString & vbNewLine & line)
            ' 429 is the server's "too many requests" status, logged here only as a debug line.
            Debug.WriteLine(IIf(CType(ex.Response, HttpWebResponse)?.StatusCode = CType(429, HttpStatusCode), "API Throttling", "Web Exception" & ex.ToString))
            ex.Response.Close()
        End If
    End Sub
    ''' <summary>
    ''' Turns a failed HTTP call into a declined response. Known statuses get a fixed text and any
    ''' other status uses its status description; then the detail in parentheses comes from the
    ''' body's errorMessage when it parses, otherwise from the exception message. For example, a 401
    ''' whose body is not JSON gives "Unauthorized (" plus the exception message plus ")".
    ''' </summary>
    Private Function WebErrorHandler(ex As System.Net.WebException) As CardConnectResponse
        Dim result = New CardConnectResponse("")
        If ex.Response IsNot Nothing Then
            Debug.WriteLine(IIf(CType(ex.Response, HttpWebResponse)?.StatusCode = CType(429, HttpStatusCode), "API Throttling", "Web Exception" & ex.ToString))

            Dim sr = New IO.StreamReader(ex.Response?.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Trace.AddEntry("Error", $"{If(IsNothing(ex?.Message), "Error", ex?.Message)}-{line}")
            ' Every branch sets respstat "C", so every handled web error reads as a decline.
            Select Case CType(ex.Response, HttpWebResponse).StatusCode
                Case HttpStatusCode.BadRequest
                    result.respstat = "C"
                    result.resptext = "Bad Request"
                Case HttpStatusCode.Unauthorized
                    result.respstat = "C"
                    result.resptext = "Unauthorized"
                Case HttpStatusCode.Forbidden
                    result.respstat = "C"
                    result.resptext = "Invalid Terminal ID"
                Case HttpStatusCode.InternalServerError
                    result.respstat = "C"
                    result.resptext = "Bolt Client or Server Error"
                Case Else
                    result.respstat = "C"
                    result.resptext = CType(ex.Response, HttpWebResponse).StatusDescription
            End Select
            ex.Response.Close()
            Dim err As CardConnectError = Nothing
            ' An unparsable body is ignored on purpose and leaves err as Nothing, which selects
            ' the exception-message branch below.
            Try
                err = JsonConvert.DeserializeObject(Of CardConnectError)(line)
            Catch
            End Try
            If err Is Nothing Then
                SetErrorMsg = ex.Message
                result.resptext += " (" & ex.Message & ")"
            Else
                SetErrorMsg = err.errorMessage
                result.resptext += " (" & err.errorMessage & ")"
            End If
        Else
            ' No response at all means the server was never reached, for example a name or
            ' connection failure; that case is reported as "Bad URL".
            result.respstat = "C"
            result.resptext = "Bad URL"
            SetErrorMsg = ex.Message
            result.resptext += " (" & ex.Message & ")"
        End If
        Return result
    End Function
    ''' <summary>
    ''' Captures an earlier authorization by retref; the extra pairs are added to the body without a
    ''' duplicate check, so a key such as "amount" makes Add throw, and the general catch returns
    ''' that as a declined response.
    ''' </summary>
    Public Function Capture(retref As String, amount As String, otherParams As Dictionary(Of String, String)) As CardConnectResponse
        Try
            If Bypass Then Return BypassResponse("", "")
            CreateRequest("capture")
            Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"retref", retref},
                    {"amount", amount}
            }
            If otherParams IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In otherParams
                    cardData.Add(kvp.Key, kvp.Value)
                Next
            End If
            Using sw = New IO.StreamWriter(Request.GetRequestStream())
                sw.Write(JsonConvert.SerializeObject(cardData))
                Trace.AddEntry("Capture-Request", TraceData(cardData))
            End Using
            Response = Request.GetResponse()
            Dim sr = New IO.StreamReader(Response.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Dim resp = New CardConnectResponse(line)
            Trace.AddEntry("Capture-Resp", line)
            Return resp
        Catch webEx As WebException
            Dim result = WebErrorHandler(webEx)
            Trace.AddEntry("Capture-Resp", result.ToString)
            Return result
        Catch ex As Exception
            Dim result = ErrorHandler(ex)
            Trace.AddEntry("Capture-Resp", result.ToString)
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Undoes a transaction by asking its state first: if the server still allows a void it voids,
    ''' else if it allows a refund it refunds, and otherwise it authorizes the negated amount
    ''' against the stored token.
    ''' </summary>
    Public Function Reverse(retref As String, amount As String, otherParams As Dictionary(Of String, String)) As CardConnectResponse
        Try
            If Bypass Then Return BypassResponse("", "")
            Dim inqResp = Inquire(retref)
            ' A declined inquiry, including a web error turned into a response, is handed back
            ' unchanged so the caller sees why the lookup failed.
            If inqResp Is Nothing OrElse inqResp.respstat = "C" Then Return inqResp
            If inqResp.voidable = "Y" Then
                Return Void(retref, otherParams)
            ElseIf inqResp.refundable = "Y" Then
                Return Refund(retref, amount, otherParams)
            Else
                ' The amount must be a whole-number string for Integer.Parse: "125" becomes
                ' "-125", and with amount Nothing the inquired amount is negated. A value such as
                ' "1.25" throws and ends in the catch below.
                Return Authorize(inqResp.token, inqResp.expiry, (Integer.Parse(If(IsNothing(amount), inqResp.amount, amount)) * -1).ToString, inqResp.currency, otherParams)
            End If
        Catch ex As Exception
            Dim result = ErrorHandler(ex)
            Trace.AddEntry("Capture-Resp", result.ToString)
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Voids by retref; like Capture, extra pairs are added without a duplicate check.
    ''' </summary>
    Public Function Void(retref As String, otherParams As Dictionary(Of String, String)) As CardConnectResponse
        Try
            If Bypass Then Return BypassResponse("", "")
            CreateRequest("void")
            Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"retref", retref}
            }
            If otherParams IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In otherParams
                    cardData.Add(kvp.Key, kvp.Value)
                Next
            End If
            Using sw = New IO.StreamWriter(Request.GetRequestStream())
                sw.Write(JsonConvert.SerializeObject(cardData))
                Trace.AddEntry("Void-Request", TraceData(cardData))
            End Using
            Response = Request.GetResponse()
            Dim sr = New IO.StreamReader(Response.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Dim resp = New CardConnectResponse(line)
            Trace.AddEntry("Void-Resp", line)
            Return resp
        Catch webEx As WebException
            Dim result = WebErrorHandler(webEx)
            Trace.AddEntry("Void-Resp", result.ToString)
            Return result
        Catch ex As Exception
            Dim result = ErrorHandler(ex)
            Trace.AddEntry("Void-Resp", result.ToString)
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Refunds by retref and amount; the amount is sent as given, and extra pairs are added without
    ''' a duplicate check.
    ''' </summary>
    Public Function Refund(retref As String, amount As String, otherParams As Dictionary(Of String, String)) As CardConnectResponse
        Try
            If Bypass Then Return BypassResponse("", "")
            CreateRequest("refund")
            Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"retref", retref},
                    {"amount", amount}
            }
            If otherParams IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, String) In otherParams
                    cardData.Add(kvp.Key, kvp.Value)
                Next
            End If
            Using sw = New IO.StreamWriter(Request.GetRequestStream())
                sw.Write(JsonConvert.SerializeObject(cardData))
                Trace.AddEntry("Refund-Request", TraceData(cardData))
            End Using
            Response = Request.GetResponse()
            Dim sr = New IO.StreamReader(Response.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Trace.AddEntry("Refund-Resp", line)

            Return New CardConnectResponse(line)
        Catch webEx As WebException
            Dim result = WebErrorHandler(webEx)
            Trace.AddEntry("Refund-Resp", result.ToString)
            Return result
        Catch ex As Exception
            Dim result = ErrorHandler(ex)
            Trace.AddEntry("Refund-Resp", result.ToString)
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Checks credentials by sending a PUT of only merchid to the base address; a failure of any
    ''' kind gives False, with the reason in Error.
    ''' </summary>
    Public Function TestCreds() As Boolean
        Try
            CreateRequest("")
            Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId}
            }
            Request.Method = "PUT"

            Using sw = New IO.StreamWriter(Request.GetRequestStream())
                sw.Write(JsonConvert.SerializeObject(cardData))
                Trace.AddEntry("Test-Request", JsonConvert.SerializeObject(cardData))
            End Using
            Response = Request.GetResponse()
            Dim sr = New IO.StreamReader(Response.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Trace.AddEntry("Test-Resp", line)

            ' Success means the reply body contains a fixed marker string, compared without regard
            ' to case; any other body, even with status 200, gives False.
            If line.ToLower.Contains("cardconnect rest servlet") Then Return True

            Return False
        Catch webEx As WebException
            WebErrorHandler(webEx)
            Return False
        Catch ex As Exception
            ErrorHandler(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up a transaction by order id, retrying on 429 the way Inquire does; the dictionary is
    ''' built only for the log, since the GET has no body.
    ''' </summary>
    Function InquireByOrderID(retref As String) As CardConnectResponse
        Dim result As CardConnectResponse = Nothing
        Dim isDone As Boolean = False
        While Not isDone
            Try
                isDone = True
                ' An empty or blank id becomes "0" so the path keeps its segment count; MerchantId
                ' and the fixed last segment follow it.
                CreateRequest($"inquireByOrderid/{IIf(String.IsNullOrWhiteSpace(retref), "0", retref)}/{MerchantId}/1")
                Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"retref", retref}
                }
                Request.Method = "GET"
                Trace.AddEntry("Inquire-Request", JsonConvert.SerializeObject(cardData))
                Response = Request.GetResponse()
                Dim sr = New IO.StreamReader(Response.GetResponseStream)
                Dim line As String = sr.ReadToEnd
                Trace.AddEntry("Inquire-Resp", line)
                result = New CardConnectResponse(line)
            Catch exweb As WebException
                ' Only a 429 clears isDone; after the pause the loop sends again, while every
                ' other failure leaves the loop with the error response.
                If CType(exweb.Response, HttpWebResponse)?.StatusCode = CType(429, HttpStatusCode) Then
                    isDone = False
                    Dim seconds As Integer = 0

                    ' The server's retry delay header is used when it holds a nonzero integer; a
                    ' missing or unreadable header leaves 0, which becomes a 5-second pause.
                    Integer.TryParse(exweb.Response.Headers.Item("X-Rate-Limit-Retry-After-Seconds"), seconds)
                    If seconds = 0 Then seconds = 5
                    Trace.AddEntry("Inquire-Request", $"Pausing for {seconds} seconds")

                    Threading.Thread.Sleep(1000 * seconds)
                End If
                ' This runs after the pause as well and reads and closes the error response; if
                ' the retry succeeds, its result replaces this one.
                result = WebErrorHandler(exweb)
            Catch ex As Exception
                result = ErrorHandler(ex)
            End Try
        End While
        Return result
    End Function
    ''' <summary>
    ''' Fetches a transaction's current state by retref, retrying on 429; Reverse depends on its
    ''' voidable, refundable, token, expiry, amount and currency fields.
    ''' </summary>
    Public Function Inquire(retref As String) As CardConnectResponse
        Dim result As CardConnectResponse = Nothing
        Dim isDone As Boolean = False
        While Not isDone
            Try
                isDone = True
                ' A blank retref is sent as "0" so the path stays well formed and the server
                ' answers with its own error.
                CreateRequest($"inquire/{IIf(String.IsNullOrWhiteSpace(retref), "0", retref)}/{MerchantId}")
                Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"retref", retref}
                }
                Request.Method = "GET"
                Trace.AddEntry("Inquire-Request", JsonConvert.SerializeObject(cardData))
                Response = Request.GetResponse()
                Dim sr = New IO.StreamReader(Response.GetResponseStream)
                Dim line As String = sr.ReadToEnd
                Trace.AddEntry("Inquire-Resp", line)
                result = New CardConnectResponse(line)
            Catch exweb As WebException
                If CType(exweb.Response, HttpWebResponse)?.StatusCode = CType(429, HttpStatusCode) Then
                    isDone = False
                    Dim seconds As Integer = 0

                    Integer.TryParse(exweb.Response.Headers.Item("X-Rate-Limit-Retry-After-Seconds"), seconds)
                    If seconds = 0 Then seconds = 5
                    Trace.AddEntry("Inquire-Request", $"Pausing for {seconds} seconds")

                    Threading.Thread.Sleep(1000 * seconds)
                End If
                result = WebErrorHandler(exweb)
            Catch ex As Exception
                result = ErrorHandler(ex)
            End Try
        End While
        Return result
    End Function

    ''' <summary>
    ''' Looks up card range details for a token; on any failure it returns Nothing, and the reason,
    ''' with its full stack text, is in Error.
    ''' </summary>
    Public Function Bin(token As String) As BinResponse
        Try
            CreateRequest("bin/" & MerchantId & "/" & token)
            Dim cardData = New Dictionary(Of String, String) From {
                {"merchid", MerchantId},
                {"token", token}
                }
            Request.Method = "GET"
            Trace.AddEntry("Bin-Request", JsonConvert.SerializeObject(cardData))
            Response = Request.GetResponse()
            Dim sr = New IO.StreamReader(Response.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Trace.AddEntry("Bin-Resp", line)
            Return New BinResponse(line)
        Catch exweb As WebException
            TraceWebError("Bin-Resp", exweb)
            SetErrorMsg = exweb.ToString()
        Catch ex As Exception
            SetErrorMsg = ex.ToString()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches settlement status for a day, retrying on 429; the date is sent as month and day
    ''' only, four digits with no year.
    ''' </summary>
    Public Function Settlement(SettlementDate As Date) As SettlementResponse
        Dim result As New SettlementResponse("")
        Dim isDone As Boolean = False
        While Not isDone
            Try
                isDone = True
                ' The date goes in the query string; the dictionary below is only for the log and
                ' converts the Date to text.
                CreateRequest("settlestat?merchid=" & MerchantId & "&date=" & SettlementDate.ToString("MMdd"))
                Request.Method = "GET"
                Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"date", SettlementDate}
                }
                Trace.AddEntry("Settlement-Request", JsonConvert.SerializeObject(cardData))
                Response = Request.GetResponse()
                Dim sr = New IO.StreamReader(Response.GetResponseStream)
                Dim line As String = sr.ReadToEnd
                Trace.AddEntry("Settlement-Resp", line)

                ' The body "Null batches" is not parsed; the loop then ends and the empty
                ' SettlementResponse made at the start is returned instead of Nothing.
                If line <> "Null batches" Then
                    result = New SettlementResponse(line)
                    Return result
                End If
            Catch exweb As WebException
                If CType(exweb.Response, HttpWebResponse)?.StatusCode = CType(429, HttpStatusCode) Then
                    isDone = False
                    Dim seconds As Integer = 0

                    Integer.TryParse(exweb.Response.Headers.Item("X-Rate-Limit-Retry-After-Seconds"), seconds)
                    If seconds = 0 Then seconds = 5
                    Trace.AddEntry("Settlement-Request", $"Pausing for {seconds} seconds")

                    Threading.Thread.Sleep(1000 * seconds)
                End If
                ' Runs after any pause, so the error body is logged on every failed attempt, not
                ' only the last.
                TraceWebError("Settlement-Resp", exweb)
                SetErrorMsg = exweb.ToString()

            Catch ex As Exception
                SetErrorMsg = ex.ToString()
            End Try
        End While
        Return result
    End Function

    ''' <summary>
    ''' Fetches funding data for a day given as four-digit month and day; an empty "Null batches"
    ''' reply and any failure both return Nothing, and only a failure sets Error.
    ''' </summary>
    Public Function Funding(SettlementDate As Date) As FundingResponse
        Try
            CreateRequest("funding?merchid=" & MerchantId & "&date=" & SettlementDate.ToString("MMdd"))
            Request.Method = "GET"
            Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"date", SettlementDate}
            }
            Trace.AddEntry("Funding-Request", JsonConvert.SerializeObject(cardData))
            Response = Request.GetResponse()
            Dim sr = New IO.StreamReader(Response.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Trace.AddEntry("Funding-Resp", line)

            If line <> "Null batches" Then
                Return FundingResponse.Create(line)
            End If
        Catch exweb As WebException
            TraceWebError("Funding-Resp", exweb)
            SetErrorMsg = exweb.ToString()
        Catch ex As Exception
            SetErrorMsg = ex.ToString()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Batch-id overload of Settlement with the same retry, "Null batches" and error handling as
    ''' the date version.
    ''' </summary>
    Public Function Settlement(BatchID As String) As SettlementResponse
        Dim result As New SettlementResponse("")
        Dim isDone As Boolean = False
        While Not isDone
            Try
                isDone = True
                CreateRequest("settlestat/?merchid=" & MerchantId & "&batchid=" & BatchID)
                Request.Method = "GET"
                Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"batchid", BatchID}
                }
                Trace.AddEntry("Settlement-Request", JsonConvert.SerializeObject(cardData))
                Response = Request.GetResponse()
                Dim sr = New IO.StreamReader(Response.GetResponseStream)
                Dim line As String = sr.ReadToEnd
                Trace.AddEntry("Settlement-Resp", line)

                If line <> "Null batches" Then
                    result = New SettlementResponse(line)
                    Return result
                End If
            Catch exweb As WebException
                If CType(exweb.Response, HttpWebResponse)?.StatusCode = CType(429, HttpStatusCode) Then
                    isDone = False
                    Dim seconds As Integer = 0

                    Integer.TryParse(exweb.Response.Headers.Item("X-Rate-Limit-Retry-After-Seconds"), seconds)
                    If seconds = 0 Then seconds = 5
                    Trace.AddEntry("Settlement-Request", $"Pausing for {seconds} seconds")

                    Threading.Thread.Sleep(1000 * seconds)
                End If
                TraceWebError("Settlement-Resp", exweb)
                SetErrorMsg = exweb.ToString()

            Catch ex As Exception
                SetErrorMsg = ex.ToString()
            End Try
        End While
        Return result
    End Function

    ''' <summary>
    ''' Reads a stored profile, optionally for one account; a blank profileid returns Nothing with
    ''' no request, and any failure other than a retried 429 also returns Nothing.
    ''' </summary>
    Public Function ProfileGet(profileid As String, acctid As String) As ProfileGetResponse
        If Not String.IsNullOrWhiteSpace(profileid) Then
            Dim isDone As Boolean = False
            While Not isDone
                Try
                    isDone = True
                    ' Profile "p" and merchant "m" give "profile/p/a/m" with account "a", and
                    ' "profile/p//m" without one.
                    CreateRequest("profile/" & profileid & If(Not String.IsNullOrWhiteSpace(acctid), "/" & acctid, "/") & "/" & MerchantId)
                    Dim cardData = New Dictionary(Of String, String) From {
                            {"merchid", MerchantId},
                            {"profileid", profileid},
                            {"acctid", acctid}
                    }
                    Trace.AddEntry("ProfileGet-Request", JsonConvert.SerializeObject(cardData))
                    Request.Method = "GET"
                    Response = Request.GetResponse()
                    Dim sr = New IO.StreamReader(Response.GetResponseStream)
                    Dim line As String = sr.ReadToEnd
                    Trace.AddEntry("ProfileGet-Resp", line)
                    Return New ProfileGetResponse(line)
                Catch exweb As WebException
                    ' Unlike the shorter checks elsewhere, Response is tested for Nothing before
                    ' the cast, so a failure with no response skips the retry.
                    If exweb.Response IsNot Nothing AndAlso CType(exweb.Response, HttpWebResponse).StatusCode = CType(429, HttpStatusCode) Then
                        isDone = False
                        Dim seconds As Integer = 0

                        Integer.TryParse(exweb.Response.Headers.Item("X-Rate-Limit-Retry-After-Seconds"), seconds)
                        If seconds = 0 Then seconds = 5
                        Trace.AddEntry("ProfileGet-Request", $"Pausing for {seconds} seconds")

                        ' One second is added to the server's delay: a header of 3 gives a 4000 ms
                        ' pause, and a missing header gives 6000 ms.
                        Threading.Thread.Sleep(1000 * (seconds + 1))
                    End If
                    TraceWebError("ProfileGet-Resp", exweb)

                    SetErrorMsg = exweb.ToString()
                Catch ex As Exception
                    SetErrorMsg = ex.ToString()
                End Try
            End While
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads every account of a profile through the same path shape as ProfileGet without an
    ''' account; result stays Nothing unless a request succeeds.
    ''' </summary>
    Public Function ProfileGetAll(profileid As String) As ProfileGetAllResponse
        Dim result As ProfileGetAllResponse = Nothing
        If Not String.IsNullOrWhiteSpace(profileid) Then
            Dim isDone As Boolean = False
            While Not isDone
                Try
                    isDone = True
                    CreateRequest("profile/" & profileid & "//" & MerchantId)
                    Dim cardData = New Dictionary(Of String, String) From {
                            {"merchid", MerchantId},
                            {"profileid", profileid}
                    }
                    Trace.AddEntry("ProfileGetAll-Request", JsonConvert.SerializeObject(cardData))
                    Request.Method = "GET"
                    Response = Request.GetResponse()
                    Dim sr = New IO.StreamReader(Response.GetResponseStream)
                    Dim line As String = sr.ReadToEnd
                    Trace.AddEntry("ProfileGetAll-Resp", line)
                    result = New ProfileGetAllResponse(line)
                Catch exweb As WebException
                    If exweb?.Response IsNot Nothing AndAlso CType(exweb?.Response, HttpWebResponse)?.StatusCode = CType(429, HttpStatusCode) Then
                        isDone = False
                        Dim seconds As Integer = 0

                        Integer.TryParse(exweb.Response.Headers.Item("X-Rate-Limit-Retry-After-Seconds"), seconds)
                        If seconds = 0 Then seconds = 5
                        Trace.AddEntry("ProfileGetAll-Request", $"Pausing for {seconds} seconds")

                        Threading.Thread.Sleep(1000 * (seconds + 1))
                    End If
                    TraceWebError("ProfileGetAll-Resp", exweb)

                    SetErrorMsg = exweb.ToString()
                Catch ex As Exception
                    SetErrorMsg = ex.ToString()
                End Try
            End While
        End If
        Return result
    End Function

    ''' <summary>
    ''' Deletes a stored profile or, with acctid, one of its accounts, retrying on 429; any other
    ''' failure returns Nothing with the reason in Error.
    ''' </summary>
    Public Function ProfileDelete(profileid As String, acctid As String) As ProfileResponse
        Dim ReturnValue As ProfileResponse = Nothing
        Dim IsDone As Boolean = False
        While Not IsDone
            IsDone = True
            Try
                ' Without an account, profile "p" and merchant "m" give "profile/p/m", with no
                ' empty segment, unlike ProfileGet.
                CreateRequest("profile/" & profileid & If(Not String.IsNullOrWhiteSpace(acctid), "/" & acctid, "") & "/" & MerchantId)
                Dim cardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId},
                    {"profileid", profileid},
                    {"acctid", acctid}
                }
                Trace.AddEntry("ProfileDelete-Request", JsonConvert.SerializeObject(cardData))
                Request.Method = "DELETE"
                Response = Request.GetResponse()
                Dim SR = New System.IO.StreamReader(Response.GetResponseStream)
                Dim Line As String = SR.ReadToEnd
                Trace.AddEntry("ProfileDelete-Resp", Line)
                ReturnValue = New ProfileResponse(Line)
                Return ReturnValue
            Catch exweb As WebException
                If CType(exweb.Response, HttpWebResponse)?.StatusCode = CType(429, HttpStatusCode) Then
                    IsDone = False
                    Dim Seconds As Integer = 0

                    Integer.TryParse(exweb.Response.Headers.Item("X-Rate-Limit-Retry-After-Seconds"), Seconds)
                    If Seconds = 0 Then Seconds = 5
                    Trace.AddEntry("ProfileDelete-Request", $"Pausing for {Seconds} seconds")

                    Threading.Thread.Sleep(1000 * Seconds)
                End If
                TraceWebError("ProfileDelete-Resp", exweb)
                SetErrorMsg = exweb.ToString()
            Catch ex As Exception
                SetErrorMsg = ex.ToString()
            End Try
        End While
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Shortens an expiry to four characters by taking the first two and the last two: "122025"
    ''' becomes "1225". Strings of four characters or fewer are returned unchanged, and blank input
    ''' gives Nothing.
    ''' </summary>
    Private Function expDate(exDate As String) As String
        If String.IsNullOrWhiteSpace(exDate) Then Return Nothing
        If exDate.Length > 4 Then Return exDate.SubString(0, 2) + exDate.SubString(exDate.Length - 2, 2)
        Return exDate
    End Function

    ''' <summary>
    ''' Creates or updates a stored profile with a PUT to "profile", retrying on 429. Missing card
    ''' fields get defaults, expiry goes through expDate, and the name can get a three-digit
    ''' counter.
    ''' </summary>
    Public Function Profile(profileid As String, acctid As String, otherParams As Dictionary(Of String, String), Optional Counter As Integer? = Nothing) As ProfileResponse
        Dim ReturnValue As ProfileResponse = Nothing
        Dim IsDone As Boolean = False
        While Not IsDone
            IsDone = True
            Try
                CreateRequest("profile")
                Dim CardData = New Dictionary(Of String, String) From {
                    {"merchid", MerchantId}
                }
                ' Without a profile id a new GUID is sent as "company", so each call of that kind
                ' has a distinct value.
                If Not String.IsNullOrWhiteSpace(profileid) Then
                    CardData.Add("profile", profileid)
                Else
                    CardData.Add("company", Guid.NewGuid.ToString)
                End If

                ' The account id is joined as "profile/acctid" inside the profile field, and is
                ' dropped when there is no profile id.
                If Not String.IsNullOrWhiteSpace(acctid) Then
                    If CardData.ContainsKey("profile") Then CardData("profile") += "/" & acctid
                End If
                ' The defaults are added to the caller's own dictionary, so after the call it
                ' contains account, expiry and cofpermission even if the caller left them out.
                If otherParams Is Nothing Then otherParams = New Dictionary(Of String, String)
                If Not otherParams.ContainsKey("account") Then otherParams.Add("account", "4123456789212345")
                ' The default expiry is the current month nine years ahead as MMyy, four
                ' characters, so expDate leaves it unchanged.
                If Not otherParams.ContainsKey("expiry") Then otherParams.Add("expiry", Date.Now.AddYears(9).ToString("MMyy"))
                If Not otherParams.ContainsKey("cofpermission") Then otherParams.Add("cofpermission", "Y")
                If otherParams IsNot Nothing Then
                    For Each kvp As KeyValuePair(Of String, String) In otherParams
                        ' Keys match case-sensitively, so only "expiry" is shortened and only
                        ' "name" is changed; a key equal to merchid, profile or company makes Add
                        ' throw, and the general catch returns Nothing.
                        If kvp.Key = "expiry" Then
                            CardData.Add(kvp.Key, expDate(kvp.Value))
                        Else
                            If kvp.Key = "name" Then
                                If String.IsNullOrWhiteSpace(kvp.Value) Then
                                    CardData.Add(kvp.Key, Guid.NewGuid.ToString)
                                Else
                                    ' With a counter, the name is padded or cut to 27 characters
                                    ' and the counter appended as three digits: "Smith" and 7 give
                                    ' "Smith", 22 spaces and "007", 30 characters in all.
                                    If Counter.HasValue Then
                                        CardData.Add(kvp.Key, Left(kvp.Value.PadRight(27), 27) & Counter.Value.ToString("000"))
                                    Else
                                        CardData.Add(kvp.Key, kvp.Value)
                                    End If
                                End If
                            Else
                                CardData.Add(kvp.Key, kvp.Value)
                            End If
                        End If
                    Next
                End If
                Request.Method = "PUT"
                '28 character limit!!!
                Using sw = New System.IO.StreamWriter(Request.GetRequestStream())
                    sw.Write(JsonConvert.SerializeObject(CardData))
                    Trace.AddEntry("Profile-Request", TraceData(CardData))
                End Using
                ' On success the reply is parsed and returned at once, so the loop repeats only
                ' after a 429.
                Response = Request.GetResponse()
                Dim SR = New System.IO.StreamReader(Response.GetResponseStream)
                Dim Line As String = SR.ReadToEnd
                Trace.AddEntry("Profile-Resp", Line)
                ReturnValue = New ProfileResponse(Line)
                Return ReturnValue
            Catch exweb As WebException
                ' Same pause rule as Inquire without the extra second: the header's delay, or 5
                ' seconds when it is missing or zero.
                If CType(exweb.Response, HttpWebResponse)?.StatusCode = CType(429, HttpStatusCode) Then
                    IsDone = False
                    Dim Seconds As Integer = 0

                    Integer.TryParse(exweb.Response.Headers.Item("X-Rate-Limit-Retry-After-Seconds"), Seconds)
                    If Seconds = 0 Then Seconds = 5
                    Trace.AddEntry("Profile-Request", $"Pausing for {Seconds} seconds")

                    Threading.Thread.Sleep(1000 * Seconds)
                End If
                TraceWebError("Profile-Resp", exweb)
                SetErrorMsg = exweb.ToString()
            Catch ex As Exception
                SetErrorMsg = ex.ToString()
            End Try
        End While
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Sends a GET to the base address; any reply without an exception counts as reachable, and its
    ''' body goes only to the debug output.
    ''' </summary>
    Public Function Ping() As Boolean
        Try
            CreateRequest("")
            Request.Method = "GET"
            Response = Request.GetResponse()
            Dim sr = New IO.StreamReader(Response.GetResponseStream)
            Dim line As String = sr.ReadToEnd
            Debug.Print(line)
            Return True
        Catch ex As Exception
            SetErrorMsg = ex.ToString()
            Return False
        End Try
    End Function

End Class
