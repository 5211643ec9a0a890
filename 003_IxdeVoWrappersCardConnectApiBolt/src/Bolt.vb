'Documentation:
'https://developer.cardconnect.com/reference/intro
'
Imports System.Drawing
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net
Imports System.IO.Compression
Imports System.Threading
Imports IxdeVo.Wrappers.CardConnectApi.CardConnect
''' <summary>
''' Talks to a payment terminal through an HTTP JSON API. Each public command waits for
''' _IsProcessing to clear, builds a POST through CreateRequest, writes a JSON body made from
''' MerchantId, SelectedHSN and its own fields, then reads the reply. It then stores a fresh session
''' key from the reply's session header. Connect has to succeed first, because the later commands
''' send that key back as a header.
''' </summary>
Public Class Bolt : Implements IDisposable

    ''' <summary>
    ''' Log shared by the authCard overloads, which add the raw request body and the raw reply to
    ''' it. TraceID reads and writes through it.
    ''' </summary>
    Private _trace As CardConnect.Trace

    ''' <summary>
    ''' Replacing Trace also replaces what TraceID reads, because TraceID has no value of its own.
    ''' </summary>
    Public Property Trace As CardConnect.Trace
        Get
            Return _trace
        End Get
        Set(value As CardConnect.Trace)
            _trace = value
        End Set
    End Property

    ''' <summary>
    ''' Busy flag shared by every command and by the timer callback. Commands poll it in a sleep
    ''' loop, set it to True after CreateRequest, and set it back to False in a Finally block or on
    ''' every exit path.
    ''' </summary>
    Private _IsProcessing As Boolean

    ''' <summary>
    ''' Uses the given base address instead of the default in the _uri initializer. A ReadOnly field
    ''' can still be assigned inside a constructor.
    ''' </summary>
    Sub New(uri As String)
        _uri = uri
        _Devices = New List(Of String)
        _trace = New CardConnect.Trace()
        _userFields = New Dictionary(Of String, String)
    End Sub

    ''' <summary>
    ''' Keeps the default base address from the _uri initializer.
    ''' </summary>
    Sub New()
        _trace = New CardConnect.Trace()
        _Devices = New List(Of String)
        _userFields = New Dictionary(Of String, String)
    End Sub

    Public Property TraceID As Guid
        Get
            Return Trace.TraceID
        End Get
        Set(value As Guid)
            Trace.TraceID = value
        End Set
    End Property
    ''' <summary>
    ''' Both fields are replaced by each command. CreateRequest closes the previous Response before
    ''' building the next Request, so the last reply stays open until the next command starts.
    ''' </summary>
    Private Request As HttpWebRequest

    Private Response As HttpWebResponse

    ''' <summary>
    ''' Ping timer created by RunTimer. Dispose releases it.
    ''' </summary>
    Private Timer As Timer

    ''' <summary>
    ''' Commands are appended as "{_uri}/{command}", for example "v2/ping", with v2 or v3 chosen by
    ''' each command.
    ''' </summary>
    Private ReadOnly _uri As String = "https://bolt-uat.cardpointe.com/api"
    ''' <summary>
    ''' Set from the session header by UpdateSessionKey. It is cleared by a failed ping or a
    ''' successful Disconnect, and callers read it through ConnectionExpires.
    ''' </summary>
    Private SessionKeyExpiration As DateTime?

    Dim _AuthKey As String
    Dim _SessionKey As String

    ''' <summary>
    ''' Sent unchanged as the Authorization header on every request CreateRequest builds.
    ''' </summary>
    Public Property AuthKey As String
        Get
            Return _AuthKey
        End Get
        Set(value As String)
            _AuthKey = value
        End Set
    End Property

    ''' <summary>
    ''' Key taken from the last reply that carried the session header. Every command except Connect
    ''' and UpdateDevices sends it back. IsConnected, readConfirmation and readInput return without
    ''' contacting the terminal when it is blank.
    ''' </summary>
    Public Property SessionKey As String
        Get
            Return _SessionKey
        End Get
        Set(value As String)
            _SessionKey = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as "merchantId" in every request body.
    ''' </summary>
    Public Property MerchantId As String

    ''' <summary>
    ''' Terminal serial that the device commands target. Connect adds it to the body only when it is
    ''' not blank.
    ''' </summary>
    Public Property SelectedHSN As String

    ''' <summary>
    ''' Filled by UpdateDevices. The list object is created once and only cleared and refilled, so a
    ''' reference taken from Devices sees later refreshes.
    ''' </summary>
    Private ReadOnly _Devices As List(Of String)

    Public ReadOnly Property Devices As List(Of String)
        Get
            Return _Devices
        End Get
    End Property

    ''' <summary>
    ''' Pings the terminal in SelectedHSN. See IsConnected(String) for the status, event and timer
    ''' effects.
    ''' </summary>
    Public Function IsConnected() As Boolean
        Return IsConnected(SelectedHSN)
    End Function

    ''' <summary>
    ''' Builds the POST for one command, with a JSON content type and the AuthKey header. Unless
    ''' bypass is True it first waits in 250 ms steps for _IsProcessing to clear. IsConnected passes
    ''' True because it has already waited in its own loop. Exceptions while creating the request
    ''' are swallowed here, so they only surface when the caller uses Request.
    ''' </summary>
    Public Sub CreateRequest(ByVal command As String, Optional bypass As Boolean = False)
        While _IsProcessing And bypass = False : Thread.Sleep(250) : End While
        ' Releases the previous reply's connection before a new request. The null-conditional
        ' skips this on the first call, when there is no reply yet.
        Response?.Close()
        Try
            Request = CType(HttpWebRequest.Create($"{_uri}/{command}"), HttpWebRequest)
            Request.Method = "POST"
            Request.ContentType = "application/json"
            Request.Headers.Add("Authorization", AuthKey)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens a session. The body carries merchantId, the optional hsn, and force as "True" or
    ''' "False" from Boolean.ToString. A session key in the reply is stored through
    ''' UpdateSessionKey. No error is reported: a WebException's body goes only to the debug output,
    ''' any other exception is dropped, and ErrorMsg is left unchanged.
    ''' </summary>
    Public Sub Connect(force As Boolean)
        ' Connect waits here and CreateRequest waits again, so the second wait returns at once.
        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        CreateRequest("v2/connect")
        _IsProcessing = True
        Try
        Dim JsonObj = New Dictionary(Of String, String) From {
                {"merchantId", MerchantId}
            }
        ' A blank hsn leaves the key out of the body entirely.
        If Not String.IsNullOrWhiteSpace(SelectedHSN) Then JsonObj.Add("hsn", SelectedHSN)
        JsonObj.Add("force", force.ToString())
        Using streamWriter = New StreamWriter(Request.GetRequestStream())

            Dim json As String = JsonConvert.SerializeObject(JsonObj)

            streamWriter.Write(json)
        End Using
            Response = CType(Request.GetResponse(), HttpWebResponse)
            ' Checking here skips UpdateSessionKey when the server sent no key, which keeps any
            ' existing key.
            If Response.Headers.AllKeys.Contains("X-CardConnect-SessionKey") Then
                UpdateSessionKey()
            End If
        Catch ex As WebException
            'error parsing still somehow
            Dim ErrStream = New StreamReader(If(ex.Response?.GetResponseStream(), Stream.Null))
            Dim ErrResponse = ErrStream.ReadToEnd
            Debug.WriteLine(ErrResponse)
        Catch ex As Exception

        End Try
        _IsProcessing = False
    End Sub

    ''' <summary>
    ''' Splits the session header on ";". The text before the first ";" becomes SessionKey, and the
    ''' text after "=" in the second part is parsed by Date.Parse as the expiry. For example,
    ''' "k1;expires=X" stores "k1" and parses X. Any missing part or bad date is swallowed.
    ''' SessionKey is assigned first, so it can change even when the expiry parse fails.
    ''' </summary>
    Private Sub UpdateSessionKey()
        Try
            If Response.Headers.AllKeys.Contains("X-CardConnect-SessionKey") Then
                SessionKey = Response.Headers("X-CardConnect-SessionKey").Split(";")(0)
                SessionKeyExpiration = Date.Parse(Response.Headers("X-CardConnect-SessionKey").Split(";")(1).Split("=")(1))
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' State of the latest ping timer. Disconnect and a failed IsConnected set its TimerCanceled
    ''' flag, so the next tick disposes that timer.
    ''' </summary>
    Dim StateObj As StateObjClass

    ''' <summary>
    ''' Shared between RunTimer and the timer thread: the hsn to ping, the timer to dispose, and the
    ''' stop flag.
    ''' </summary>
    Private Class StateObjClass
        Public HSN As String
        Public TimerReference As Timer
        Public TimerCanceled As Boolean
    End Class

    ''' <summary>
    ''' Held in a field so every timer reuses one delegate instance.
    ''' </summary>
    Private ReadOnly TimerDelegate As TimerCallback = AddressOf TimerTask

    ''' <summary>
    ''' Starts a System.Threading.Timer that first fires after 30000 ms and then every 30000 ms,
    ''' calling TimerTask on a thread-pool thread with a new state object.
    ''' </summary>
    Private Sub RunTimer(hsn As String)
        StateObj = New StateObjClass With {
            .TimerCanceled = False,
            .HSN = hsn
        }
        Timer = New System.Threading.Timer(TimerDelegate, StateObj, 30000, 30000)
        ' Stored in the state so that TimerTask can dispose the very timer that invoked it.
        StateObj.TimerReference = Timer
    End Sub

    ''' <summary>
    ''' Timer callback. It sets _IsProcessing so commands on other threads wait. If the state is
    ''' canceled it disposes its own timer; otherwise it pings the saved hsn through IsConnected. It
    ''' clears the flag at the end.
    ''' </summary>
    Private Sub TimerTask(StateObj As Object)
        Dim state As StateObjClass = CType(StateObj, StateObjClass)
        _IsProcessing = True 'disable all commands, expect for the ping.
        Debug.WriteLine("Launched new thread  " + Now.ToString)
        ' Cancellation is only noticed at the next tick, up to 30 s after Disconnect or a failed
        ' ping set the flag.
        If state.TimerCanceled Then
            state.TimerReference.Dispose()
            Debug.WriteLine("Done  " + Now())
        Else
            'do work
            IsConnected(state.HSN)

        End If
        _IsProcessing = False
    End Sub
    ''' <summary>
    ''' Nothing before any key has been parsed, and again after a failed ping or a successful
    ''' Disconnect.
    ''' </summary>
    Public ReadOnly Property ConnectionExpires As DateTime?
        Get
            Return SessionKeyExpiration
        End Get
    End Property

    ''' <summary>
    ''' Connects without forcing.
    ''' </summary>
    Public Sub Connect()
        Connect(False)
    End Sub

    Private _errorMsg As String

    Public ReadOnly Property ErrorMsg As String
        Get
            Return _errorMsg
        End Get
    End Property
    ''' <summary>
    ''' Single reporting path for all commands. Any value updates ErrorMsg, but only non-blank text
    ''' raises Error, so setting "" after a success clears the message without an event.
    ''' </summary>
    Private WriteOnly Property SetErrorMsg As String
        Set(value As String)
            _errorMsg = value
            If Not String.IsNullOrWhiteSpace(value) Then
                RaiseEvent [Error](Me, New BoltErrorEvent With {.ErrorMsg = value})
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the terminal clock. The date is formatted as local time in "yyyy-MM-dd\THH:mm:ss" form;
    ''' the backslash makes T literal, and no zone offset is sent. On an OK reply the key is
    ''' refreshed and ErrorMsg is cleared; otherwise ErrorMsg is set.
    ''' </summary>
    Public Sub SetDateTime(dateTime As Date)
        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        ' CreateRequest sits inside this Try, unlike in the other commands, so a missing Request
        ' ends in the Catch below.
        Try
            CreateRequest("v2/dateTime")
            _IsProcessing = True
            Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
            Dim body = New Dictionary(Of String, String) From {
                    {"merchantId", MerchantId},
                    {"hsn", SelectedHSN},
                    {"dateTime", dateTime.ToString("yyyy-MM-dd\THH:mm:ss")}
                }
            Using streamWriter = New StreamWriter(Request.GetRequestStream())
                Dim json As String = JsonConvert.SerializeObject(body)
                streamWriter.Write(json)
            End Using

            ' GetResponse throws a WebException for 4xx and 5xx replies, so those reach the Catch
            ' with the exception text rather than the Else branch below.
            Response = CType(Request.GetResponse(), HttpWebResponse)
            Dim responseReader = New StreamReader(Response.GetResponseStream())
            Dim str = responseReader.ReadToEnd
            ' The untyped DeserializeObject returns a JSON object, so obj("errorCode") is a
            ' late-bound lookup into it.
            Dim obj = JsonConvert.DeserializeObject(str)

            If Response.StatusCode = HttpStatusCode.OK Then
                UpdateSessionKey()
                SetErrorMsg = ""
            Else
                SetErrorMsg = obj("errorCode") & " : " & obj("errorMessage")
            End If

        Catch ex As Exception
            'error parsing still somehow
            SetErrorMsg = ex.ToString
        End Try

        _IsProcessing = False
    End Sub

    ''' <summary>
    ''' Ends the session. A 200 reply flags the ping timer to stop, clears the expiry and returns
    ''' True. Any other reply or exception returns False. SessionKey is kept, so later commands
    ''' still send it.
    ''' </summary>
    Public Function Disconnect() As Boolean
        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        CreateRequest("v2/disconnect")
        _IsProcessing = True
        Try
        Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
        Dim body = New Dictionary(Of String, String) From {
            {"merchantId", MerchantId},
            {"hsn", SelectedHSN}
        }

        Using streamWriter = New StreamWriter(Request.GetRequestStream())
            Dim json As String = JsonConvert.SerializeObject(body)
            streamWriter.Write(json)
        End Using

            Response = CType(Request.GetResponse(), HttpWebResponse)

            If Response.StatusCode = 200 Then
                If StateObj IsNot Nothing Then
                    StateObj.TimerCanceled = True
                End If

                SessionKeyExpiration = Nothing
                ' Each exit resets the flag itself, because this method has no Finally.
                _IsProcessing = False
                Return True
            Else
                _IsProcessing = False
                Return False
            End If
        Catch ex As Exception
            'error parsing still somehow
            _IsProcessing = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Extra pairs that both authCard overloads send when the dictionary is not empty. Nothing here
    ''' clears it, so entries carry over to later transactions.
    ''' </summary>
    Private ReadOnly _userFields As Dictionary(Of String, String)
    Public ReadOnly Property UserFields As Dictionary(Of String, String)
        Get
            Return _userFields
        End Get
    End Property

    ''' <summary>
    ''' Last reported connection state, starting False. StatusChange is raised only when a ping
    ''' result differs from it.
    ''' </summary>
    Private status As Boolean
    ''' <summary>
    ''' Pings the given hsn when a session key exists and returns the reply's "connected" field; any
    ''' exception counts as False. A change from the previous result raises StatusChange with
    ''' "Connected" or "Disconnected". A False result also flags the ping timer to stop and clears
    ''' the expiry. For example, the first successful ping moves status from False to True and
    ''' raises "Connected"; a later blank SessionKey gives False without a request and raises
    ''' "Disconnected".
    ''' </summary>
    Public Function IsConnected(HSN As String) As Boolean
        Dim res = False
        If Not String.IsNullOrWhiteSpace(SessionKey) Then

            While _IsProcessing : Threading.Thread.Sleep(50) : End While
            ' bypass is True because the loop just above has already waited for the flag.
            CreateRequest("v2/ping", True)
            _IsProcessing = True
            Try
            Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
            Dim body = New Dictionary(Of String, String) From {
                        {"merchantId", MerchantId},
                        {"hsn", HSN}
                    }

            Using streamWriter = New StreamWriter(Request.GetRequestStream())
                Dim json As String = JsonConvert.SerializeObject(body)
                streamWriter.Write(json)
            End Using

                Response = CType(Request.GetResponse(), HttpWebResponse)
                Dim responseReader = New StreamReader(Response.GetResponseStream())
                Dim str = responseReader.ReadToEnd
                Dim obj = JsonConvert.DeserializeObject(str)
                res = CType(obj("connected"), Boolean)
                Debug.WriteLine("Ping")
                UpdateSessionKey()
            Catch ex As Exception
                'error parsing still somehow
                res = False
            Finally
                ' Finally clears the flag even when the ping fails, before the status and timer
                ' updates below run.
                _IsProcessing = False
            End Try
        Else
            'a disconnect request has been issued.
            res = False
        End If
        ' Compared before the timer and expiry updates, so each transition raises exactly one
        ' event.
        If status <> res Then
            status = res
            RaiseEvent StatusChange(Me, New BoltStatusChangeEvent With {
                .Status = If(status, "Connected", "Disconnected")
            })
        End If
        If res = False Then
            If StateObj IsNot Nothing Then
                StateObj.TimerCanceled = True
            End If
            SessionKeyExpiration = Nothing
        End If
        Return res
    End Function

    ''' <summary>
    ''' Raised by the SetErrorMsg setter, carrying the message text.
    ''' </summary>
    Public Event [Error] As EventHandler(Of BoltErrorEvent)
    ''' <summary>
    ''' Raised only by IsConnected, and only on a transition.
    ''' </summary>
    Public Event StatusChange As EventHandler(Of BoltStatusChangeEvent)


    ''' <summary>
    ''' Shows Prompt and reads a signature. The reply's "signature" field is Base64 text of
    ''' GZip-compressed image bytes; it is decoded, decompressed into memory, and loaded with
    ''' Image.FromStream. Any failure, including a missing field or a non-image payload, returns
    ''' Nothing without setting ErrorMsg.
    ''' </summary>
    Public Function CapImage(Prompt As String) As Image
        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        CreateRequest("v2/readSignature")
        _IsProcessing = True

        Try
        Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
        Dim body = New Dictionary(Of String, String) From {
                    {"merchantId", MerchantId},
                    {"hsn", SelectedHSN},
                    {"prompt", Prompt}
                }

        Using streamWriter = New StreamWriter(Request.GetRequestStream())
            Dim json As String = JsonConvert.SerializeObject(body)
            streamWriter.Write(json)
        End Using

            Response = CType(Request.GetResponse(), HttpWebResponse)
            Dim responseReader = New StreamReader(Response.GetResponseStream())
            Dim str = responseReader.ReadToEnd
            Dim obj = JsonConvert.DeserializeObject(str)
            Dim sig As String = obj("signature")
            Using compressedStream As New MemoryStream(Convert.FromBase64String(sig))
                Using sourceStream As New GZipStream(compressedStream, CompressionMode.Decompress)                           ' loading the compressed source into a compression stream
                    Dim reader As New MemoryStream() ' creating the target stream.
                    sourceStream.CopyTo(reader) ' copying the contents of the compressed stream into the target stream.
                    ' Runs after decompression, so a payload that fails to decode or decompress
                    ' skips the key refresh.
                    UpdateSessionKey()
                    ' The MemoryStream is left open; an Image loaded from a stream needs that
                    ' stream for the image's lifetime.
                    Return Image.FromStream(reader) ' loading the image object from the memory stream
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        Finally
            _IsProcessing = False
        End Try
    End Function

    ''' <summary>
    ''' Shows text on the terminal. An OK reply refreshes the key and clears ErrorMsg. An exception,
    ''' including an HTTP error code thrown by GetResponse, sets ErrorMsg to the exception text and
    ''' raises Error.
    ''' </summary>
    Public Sub Display(text As String)
        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        CreateRequest("v2/display")
        _IsProcessing = True

        Try
        Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
        Dim body = New Dictionary(Of String, String) From {
                    {"merchantId", MerchantId},
                    {"hsn", SelectedHSN},
                    {"text", text}
                }

        Using streamWriter = New StreamWriter(Request.GetRequestStream())
            Dim json As String = JsonConvert.SerializeObject(body)
            streamWriter.Write(json)
        End Using
            Response = CType(Request.GetResponse(), HttpWebResponse)
            If Response.StatusCode = HttpStatusCode.OK Then
                UpdateSessionKey()
                SetErrorMsg = ""
            End If
            ' The early Return still runs Finally, which clears the flag.
            Return
        Catch ex As Exception
            'error parsing still somehow
            SetErrorMsg = ex.ToString
        Finally
            _IsProcessing = False
        End Try
    End Sub

    ''' <summary>
    ''' Sends only merchantId, with no hsn, to v3/terminalDetails and maps the reply onto
    ''' TerminalDetailResponse. Any failure returns Nothing and leaves ErrorMsg unchanged.
    ''' </summary>
    Public Function terminalDetails() As TerminalDetailResponse

        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        CreateRequest("v3/terminalDetails")
        _IsProcessing = True

        Try
        Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
        Dim body = New Dictionary(Of String, String) From {
                    {"merchantId", MerchantId}
                }

        Using streamWriter = New StreamWriter(Request.GetRequestStream())
            Dim json As String = JsonConvert.SerializeObject(body)
            streamWriter.Write(json)
        End Using

            Response = CType(Request.GetResponse(), HttpWebResponse)
            Dim responseReader = New StreamReader(Response.GetResponseStream())
            Dim str = responseReader.ReadToEnd

            Dim obj = JsonConvert.DeserializeObject(Of TerminalDetailResponse)(str)
            UpdateSessionKey()

            Return obj
        Catch ex As Exception
            'error parsing still somehow
            Return Nothing
        Finally
            _IsProcessing = False
        End Try
    End Function

    ''' <summary>
    ''' Refills Devices with the serial numbers of the merchant's terminals. A failed call throws,
    ''' so that the stored terminals are not taken for removed ones.
    ''' </summary>
    Public Sub UpdateDevices()
        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        CreateRequest("v2/listTerminals")
        _IsProcessing = True
        ' There is no Catch, so errors reach the caller, while Finally still frees the busy flag.
        ' No session key header is sent.
        Try
            Using streamWriter = New StreamWriter(Request.GetRequestStream())
                streamWriter.Write(JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"merchantId", MerchantId}}))
            End Using
            Response = CType(Request.GetResponse(), HttpWebResponse)
            Dim str = New StreamReader(Response.GetResponseStream()).ReadToEnd
            ' The reply must be a JSON object whose values are string lists. A reply that fails to
            ' parse throws here, before the list is cleared.
            Dim obj = JsonConvert.DeserializeObject(Of Dictionary(Of String, List(Of String)))(str)
            _Devices.Clear()
            _Devices.AddRange(obj("terminals"))
        Finally
            _IsProcessing = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows prompt and returns the reply's "confirmed" field. A blank SessionKey returns False
    ''' without a request, and any failure returns False without touching ErrorMsg.
    ''' </summary>
    Public Function readConfirmation(prompt As String) As Boolean
        If Not String.IsNullOrWhiteSpace(SessionKey) Then

            While _IsProcessing : Threading.Thread.Sleep(50) : End While
            CreateRequest("v2/readConfirmation")
            _IsProcessing = True
            Try
            Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
            Dim body = New Dictionary(Of String, String) From {
                        {"merchantId", MerchantId},
                        {"hsn", SelectedHSN},
                        {"prompt", prompt}
                    }

            Using streamWriter = New StreamWriter(Request.GetRequestStream())
                Dim json As String = JsonConvert.SerializeObject(body)
                streamWriter.Write(json)
            End Using

                Response = CType(Request.GetResponse(), HttpWebResponse)
                Dim responseReader = New StreamReader(Response.GetResponseStream())
                Dim str = responseReader.ReadToEnd
                Dim obj = JsonConvert.DeserializeObject(str)
                Dim res = CType(obj("confirmed"), Boolean)
                UpdateSessionKey()

                Return res
            Catch ex As Exception
                'error parsing still somehow
                Return False
            Finally
                _IsProcessing = False
            End Try
        Else
            'a disconnect request has been issued.
            Return False
        End If

    End Function

    ''' <summary>
    ''' readInput turns each value into the format string it sends.
    ''' </summary>
    Public Enum InputFormat
        DateEntry
        NumericEntry
        AlphaNumericEntry
        Phone
        Amount
    End Enum
    ''' <param name="prompt">Text to display on the device</param>
    ''' <param name="format">The input type to be expected and data format to follow</param>
    ''' <param name="minLength">Minimum characters expected</param>
    ''' <param name="maxLength">Maximum characters expected</param>
    ''' <returns>Data inputed by the cardholder.</returns>
    Public Function readInput(prompt As String, format As InputFormat, Optional minLength As Integer = 0, Optional maxLength As Integer = 0) As String
        ' A blank SessionKey returns "" without contacting the terminal. An exception sets
        ' ErrorMsg and also returns "", so callers can tell the two cases apart only through
        ' ErrorMsg.
        If Not String.IsNullOrWhiteSpace(SessionKey) Then

            While _IsProcessing : Threading.Thread.Sleep(50) : End While
            CreateRequest("v2/readInput")
            _IsProcessing = True
            Try
            Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
            Dim body = New Dictionary(Of String, String) From {
                        {"merchantId", MerchantId},
                        {"hsn", SelectedHSN},
                        {"prompt", prompt}
                    }
            Select Case format
                Case InputFormat.Amount
                    body.Add("format", "AMOUNT")
                Case InputFormat.DateEntry
                    body.Add("format", "MMYY")
                Case InputFormat.Phone
                    body.Add("format", "PHONE")
                Case InputFormat.AlphaNumericEntry
                    ' maxLength is added only when it is greater than 0. For example, 1 and 20 give
                    ' "AN1,20", and 4 and 0 give "AN4".
                    body.Add("format", $"AN{minLength}{If(maxLength > 0, $",{maxLength}", "")}")
                Case InputFormat.NumericEntry
                    ' With the defaults (0, 0) this sends "N0". DateEntry, Phone and Amount ignore
                    ' the lengths.
                    body.Add("format", $"N{minLength}{If(maxLength > 0, $",{maxLength}", "")}")
                ' Reached only by a value outside the enum, such as CType(9, InputFormat). No
                ' "format" key is then sent.
                Case Else
                    'nothing is done here
            End Select

            Using streamWriter = New StreamWriter(Request.GetRequestStream())
                Dim json As String = JsonConvert.SerializeObject(body)
                streamWriter.Write(json)
            End Using

                Response = CType(Request.GetResponse(), HttpWebResponse)
                Dim responseReader = New StreamReader(Response.GetResponseStream())
                Dim str = responseReader.ReadToEnd
                Dim obj = JsonConvert.DeserializeObject(str)
                ' The reply's "input" field is converted to String and returned as typed on the
                ' device.
                Dim res = CType(obj("input"), String)
                UpdateSessionKey()

                Return res
            Catch ex As Exception
                'error parsing still somehow
                SetErrorMsg = ex.ToString
                Return ""
            Finally
                _IsProcessing = False
            End Try
        Else
            'a disconnect request has been issued.
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Sent by name through ToString, as "credit" or "debit".
    ''' </summary>
    Public Enum DebitAID
        credit
        debit
    End Enum

    ''' <summary>
    ''' Reads a card through v2/readCard and returns its token, expiry, name and, when present, the
    ''' signature image. After a WebException, ErrorMsg is set and the partly filled Result is still
    ''' returned, usually with an empty Token. Any other exception returns Nothing. Callers must
    ''' check for both.
    ''' </summary>
    Public Function readCard(amount As Integer, includeSig As Boolean, includeAmountDisplay As Boolean, includePIN As Boolean, beep As Boolean, aid As DebitAID) As readCardResponse

        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        CreateRequest("v2/readCard")
        _IsProcessing = True
        Dim Result As New readCardResponse
        Try
        Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
        ' The Integer amount is converted implicitly to its string form, for example 1250 becomes
        ' "1250"; aid sends the enum name.
        Dim body = New Dictionary(Of String, String) From {
                    {"merchantId", MerchantId},
                    {"hsn", SelectedHSN},
                    {"amount", amount},
                    {"includeSignature", includeSig.ToString},
                    {"includeAmountDisplay", includeAmountDisplay.ToString},
                    {"includePIN", includePIN.ToString},
                    {"beep", beep.ToString},
                    {"aid", aid.ToString}
                }

        Using streamWriter = New StreamWriter(Request.GetRequestStream())
            Dim json As String = JsonConvert.SerializeObject(body)
            streamWriter.Write(json)
        End Using
            Response = CType(Request.GetResponse(), HttpWebResponse)
            Dim responseReader = New StreamReader(Response.GetResponseStream())
            Dim str = responseReader.ReadToEnd

            Dim obj = JsonConvert.DeserializeObject(str)

            ' A signature, when present, is decoded the same way as in CapImage.
            If obj("signature") IsNot Nothing Then
                'we have a signature
                Dim sig As String = obj("signature")
                Using compressedStream As New MemoryStream(Convert.FromBase64String(sig))
                    Using sourceStream As New GZipStream(compressedStream, CompressionMode.Decompress)
                        'loading the compressed source into a compression stream
                        Dim reader As New MemoryStream() ' creating the target stream.
                        sourceStream.CopyTo(reader) ' copying the contents of the compressed stream into the target stream.
                        Result.sigImage = Image.FromStream(reader) ' loading the image object from the memory stream
                    End Using
                End Using
            End If
            UpdateSessionKey()
            Result.Token = obj("token")
            Result.expiry = obj("expiry")
            Result.name = obj("name")
        Catch ex As WebException
            ' The status code is Nothing when no HTTP reply came back, and then no case matches. A
            ' matched case raises Error with its short text, and the line after this Select raises
            ' it again with the full exception text.
            Select Case CType(ex.Response, HttpWebResponse)?.StatusCode
                Case HttpStatusCode.BadRequest
                    SetErrorMsg = "Bad Request"
                Case HttpStatusCode.Unauthorized
                    SetErrorMsg = "Unauthorized"
                Case HttpStatusCode.Forbidden
                    SetErrorMsg = "Invalid Terminal ID"
                ' The 402 case is empty, so it gets only the exception text that follows.
                Case HttpStatusCode.PaymentRequired
                Case HttpStatusCode.InternalServerError
                    SetErrorMsg = "Bolt Client or Server Error"
            End Select
            SetErrorMsg = ex.ToString
        Catch ex As Exception
            'error parsing still somehow
            SetErrorMsg = ex.ToString
            Return Nothing
        Finally
            _IsProcessing = False
        End Try
        ' Reached after success or after a WebException.
        Return Result
    End Function
    ''' <summary>
    ''' Manual-entry read through v2/readManual, with no amount. Results and error handling match
    ''' the card overload.
    ''' </summary>
    Public Function readCard(includeSig As Boolean, includeExpirationDate As Boolean, beep As Boolean) As readCardResponse

        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        CreateRequest("v2/readManual")
        _IsProcessing = True
        Dim Result As New readCardResponse
        Try
        Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
        Dim body = New Dictionary(Of String, String) From {
                    {"merchantId", MerchantId},
                    {"hsn", SelectedHSN},
                    {"includeSignature", includeSig.ToString},
                    {"includeExpirationDate", includeExpirationDate.ToString},
                    {"beep", beep.ToString}
                }

        Using streamWriter = New StreamWriter(Request.GetRequestStream())
            Dim json As String = JsonConvert.SerializeObject(body)
            streamWriter.Write(json)
        End Using
            Response = CType(Request.GetResponse(), HttpWebResponse)
            Dim responseReader = New StreamReader(Response.GetResponseStream())
            Dim str = responseReader.ReadToEnd

            Dim obj = JsonConvert.DeserializeObject(str)

            If obj("signature") IsNot Nothing Then
                'we have a signature
                Dim sig As String = obj("signature")
                Using compressedStream As New MemoryStream(Convert.FromBase64String(sig))
                    Using sourceStream As New GZipStream(compressedStream, CompressionMode.Decompress)
                        'loading the compressed source into a compression stream
                        Dim reader As New MemoryStream() ' creating the target stream.
                        sourceStream.CopyTo(reader) ' copying the contents of the compressed stream into the target stream.
                        Result.sigImage = Image.FromStream(reader) ' loading the image object from the memory stream
                    End Using
                End Using
            End If
            UpdateSessionKey()
            Result.Token = obj("token")
            Result.expiry = obj("expiry")
            Result.name = obj("name")
        Catch ex As WebException
            Select Case CType(ex.Response, HttpWebResponse)?.StatusCode
                Case HttpStatusCode.BadRequest
                    SetErrorMsg = "Bad Request"
                Case HttpStatusCode.Unauthorized
                    SetErrorMsg = "Unauthorized"
                Case HttpStatusCode.Forbidden
                    SetErrorMsg = "Invalid Terminal ID"
                Case HttpStatusCode.PaymentRequired
                Case HttpStatusCode.InternalServerError
                    SetErrorMsg = "Bolt Client or Server Error"
            End Select
            SetErrorMsg = ex.ToString
        Catch ex As Exception
            'error parsing still somehow
            SetErrorMsg = ex.ToString
            _IsProcessing = False
            Return Nothing
        Finally
            _IsProcessing = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Sends an empty string through Display.
    ''' </summary>
    Public Sub ClearDisplay()
        Display("")
    End Sub

    ''' <summary>
    ''' Card authorization through v3/authCard. The body starts from defaults and is then changed by
    ''' UserFields, AltMid and params, in that order. The default orderId is the hsn, a dash, and
    ''' local time in yyyyMMddHHmmss form, so two calls on one terminal in the same second share an
    ''' orderId unless params supplies "orderid". Every path returns an authCardResponse and none
    ''' returns Nothing; failures set respstat to "C" and add the reason to resptext.
    ''' </summary>
    Public Function authCard(amount As Integer, includeSig As Boolean, includeAmountDisplay As Boolean, includePIN As Boolean, beep As Boolean, aid As DebitAID, includeAVS As Boolean, capture As Boolean, params As Dictionary(Of String, String), Optional AltMid As String = Nothing, Optional confirmAmount As Boolean = True) As authCardResponse
        Try

            While _IsProcessing : Threading.Thread.Sleep(50) : End While
            CreateRequest("v3/authCard")
            _IsProcessing = True
            Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
            Dim body = New Dictionary(Of String, String) From {
                        {"merchantId", MerchantId},
                        {"hsn", SelectedHSN},
                        {"amount", amount},
                        {"includeSignature", includeSig.ToString},
                        {"includeAmountDisplay", includeAmountDisplay.ToString},
                        {"includePIN", includePIN.ToString},
                        {"beep", beep.ToString},
                        {"aid", aid.ToString},
                        {"includeAVS", includeAVS.ToString},
                        {"capture", capture.ToString},
                        {"printReceipt", "true"},
                        {"orderId", $"{SelectedHSN}-{Now.ToString("yyyyMMddHHmmss")}"},
                        {"confirmAmount", confirmAmount.ToString}
                    }
            ' The body maps strings to strings, so UserFields travel as one JSON string. For
            ' example, {"a":"1"} arrives as the text {\"a\":\"1\"}, not as a nested object.
            If UserFields.Count > 0 Then
                body.Add("userFields", JsonConvert.SerializeObject(UserFields))
            End If

            ' An AltMid equal to MerchantId adds nothing.
            If AltMid IsNot Nothing AndAlso AltMid <> MerchantId Then
                body.Add("authMerchantId", AltMid)
            End If
            ' "orderid" and "invoiceid" must match exactly in lower case and are renamed to
            ' orderId and invoiceId. Any other key is added or overwrites, so params can replace
            ' any default, such as "capture" or "printReceipt".
            If params IsNot Nothing Then
                For Each item In params
                    Select Case item.Key
                        Case "orderid"
                            body.Item("orderId") = item.Value
                        Case "invoiceid"
                            body.Item("invoiceId") = item.Value
                        Case Else
                            If Not body.Keys.Contains(item.Key) Then
                                body.Add(item.Key, item.Value)
                            Else
                                body.Item(item.Key) = item.Value
                            End If
                    End Select
                Next
            End If
            Dim returnObj As New authCardResponse
            Try
                Using streamWriter = New StreamWriter(Request.GetRequestStream())
                    Dim json As String = JsonConvert.SerializeObject(body)
                    streamWriter.Write(json)
                End Using

                ' Logged after the body has been written, so the entry matches what was sent.
                Trace.AddEntry("AuthCardRequest", JsonConvert.SerializeObject(body))

                Try
                    Response = CType(Request.GetResponse(), HttpWebResponse)
                    Dim responseReader = New StreamReader(Response.GetResponseStream())
                    Dim str = responseReader.ReadToEnd
                    ' The raw reply is logged before parsing, so a reply that fails to parse is
                    ' still recorded.
                    Trace.AddEntry("AuthCardResponse", str)
                    Dim obj = JsonConvert.DeserializeObject(str)

                    If obj("signature") IsNot Nothing Then
                        'we have a signature
                        Dim sig As String = obj("signature")
                        Using compressedStream As New MemoryStream(Convert.FromBase64String(sig))
                            Using sourceStream As New GZipStream(compressedStream, CompressionMode.Decompress)
                                'loading the compressed source into a compression stream
                                Dim reader As New MemoryStream() ' creating the target stream.
                                sourceStream.CopyTo(reader) ' copying the contents of the compressed stream into the target stream.
                                returnObj.sigImage = Image.FromStream(reader) ' loading the image object from the memory stream
                            End Using
                        End Using
                    End If
                    UpdateSessionKey()
                    returnObj.Token = obj("token")
                    returnObj.expiry = obj("expiry")
                    returnObj.name = obj("name")
                    returnObj.retref = obj("retref")
                    returnObj.avsresp = obj("avsresp")
                    returnObj.respproc = obj("respproc")
                    returnObj.amount = obj("amount")
                    returnObj.resptext = obj("resptext")
                    returnObj.authcode = obj("authcode")
                    returnObj.respcode = obj("respcode")
                    returnObj.merchid = obj("merchid")
                    returnObj.cvvresp = obj("cvvresp")
                    returnObj.respstat = obj("respstat")

                Catch ex As WebException
                    Dim errStr As StreamReader = Nothing
                    If ex.Response IsNot Nothing Then
                        errStr = New StreamReader(ex.Response.GetResponseStream())
                    End If
                    Dim errResp As String = ""
                    If errStr IsNot Nothing Then
                        errResp = errStr.ReadToEnd()
                    End If
                    ' Nothing when there is no HTTP reply. Each comparison is then not True, so
                    ' that case falls to the final Else.
                    Dim statusCode = CType(ex.Response, HttpWebResponse)?.StatusCode
                    If statusCode = 400 Then
                        returnObj.respstat = "C"
                        returnObj.resptext = "Bad Request"
                    ElseIf statusCode = 401 Then
                        returnObj.respstat = "C"
                        returnObj.resptext = "Unauthorized"
                    ElseIf statusCode = 403 Then
                        returnObj.respstat = "C"
                        returnObj.resptext = "Invalid Terminal ID"
                    ElseIf statusCode = 500 Then
                        returnObj.respstat = "C"
                        returnObj.resptext = "Bolt Client or Server Error"
                    Else
                        returnObj.respstat = "C"
                        returnObj.resptext = "Bolt Client or Server Error"
                    End If

                    ' Json.NET returns Nothing for an empty string, so a missing error body takes
                    ' the branch that appends the exception message. For example, a 401 with no
                    ' body gives "Unauthorized(" plus the exception message plus ")".
                    Dim errObj As CardConnectApi.CardConnect.CardConnectError = JsonConvert.DeserializeObject(Of CardConnectApi.CardConnect.CardConnectError)(errResp)
                    If errObj Is Nothing Then
                        SetErrorMsg = ex.ToString
                        returnObj.resptext += "(" + ex.Message + ")"
                    Else
                        ' Uses errorMessage and falls back to message when errorMessage is
                        ' Nothing. IIf returns Object, and both uses below convert it to String.
                        Dim msg = IIf(IsNothing(errObj.errorMessage), errObj.message, errObj.errorMessage)
                        SetErrorMsg = msg
                        returnObj.resptext &= "(" & msg & ")"
                    End If

                Catch ex As Exception
                    SetErrorMsg = ex.ToString
                    If returnObj IsNot Nothing Then
                        returnObj.respstat = "C"
                        ' VB treats a Nothing string as "" when concatenating, so an empty
                        ' resptext becomes just "(" plus the message plus ")".
                        returnObj.resptext += "(" + ex.Message + ")"
                    End If
                    _IsProcessing = False
                    ' This Return still runs the Finally below.
                    Return returnObj
                Finally
                    'error parsing still somehow
                    _IsProcessing = False
                End Try
            Catch ex As Exception
                SetErrorMsg = ex.ToString
                If returnObj IsNot Nothing Then
                    returnObj.respstat = "C"
                    returnObj.resptext += "(" + ex.Message + ")"
                End If
                _IsProcessing = False
            End Try
            Return returnObj

        Catch ex As Exception
            SetErrorMsg = ex.ToString
            ' A new object is needed because the earlier returnObj belongs to the Try block.
            Dim returnObj As New authCardResponse
            If returnObj IsNot Nothing Then
                returnObj.respstat = "C"
                returnObj.resptext += "(" + ex.Message + ")"
            End If
            _IsProcessing = False
            Return returnObj
        End Try
    End Function

    ''' <summary>
    ''' Manual-entry authorization through v3/authManual. Unlike the card overload, the receipt flag
    ''' is sent as "print".
    ''' </summary>
    Public Function authCard(amount As Integer, includeSig As Boolean, includeAmountDisplay As Boolean, beep As Boolean, includeAVS As Boolean, includeCVV As Boolean, capture As Boolean, params As Dictionary(Of String, String), Optional AltMid As String = Nothing, Optional confirmAmount As Boolean = True) As authCardResponse

        While _IsProcessing : Threading.Thread.Sleep(50) : End While
        CreateRequest("v3/authManual")
        _IsProcessing = True
        Dim returnObj As New authCardResponse
        Try
        Request.Headers.Add("X-CardConnect-SessionKey", SessionKey)
        Dim body = New Dictionary(Of String, String) From {
                    {"merchantId", MerchantId},
                    {"hsn", SelectedHSN},
                    {"amount", amount},
                    {"includeSignature", includeSig.ToString},
                    {"includeAmountDisplay", includeAmountDisplay.ToString},
                    {"includeCVV", includeCVV.ToString},
                    {"beep", beep.ToString},
                    {"includeAVS", includeAVS.ToString},
                    {"capture", capture.ToString},
                    {"print", "true"},
                    {"orderId", $"{SelectedHSN}-{Now.ToString("yyyyMMddHHmmss")}"},
                       {"confirmAmount", confirmAmount.ToString}
                    }
        If UserFields.Count > 0 Then
            body.Add("userFields", JsonConvert.SerializeObject(UserFields))
        End If

        If AltMid IsNot Nothing AndAlso AltMid <> MerchantId Then
            body.Add("authMerchantId", AltMid)
        End If
        If params IsNot Nothing Then
            For Each item In params
                Select Case item.Key
                    Case "orderid"
                        body.Item("orderId") = item.Value
                    Case "invoiceid"
                        body.Item("invoiceId") = item.Value
                    Case Else
                        ' Unlike the card overload, other keys use Add, so a key already in the
                        ' body, such as "capture", throws ArgumentException. That ends in the
                        ' generic Catch, which returns Nothing.
                        body.Add(item.Key, item.Value)
                End Select
            Next
        End If

        Using streamWriter = New StreamWriter(Request.GetRequestStream())
            Dim json As String = JsonConvert.SerializeObject(body)
            streamWriter.Write(json)
        End Using

        Trace.AddEntry("AuthCardRequest", JsonConvert.SerializeObject(body))
            Response = CType(Request.GetResponse(), HttpWebResponse)
            Dim responseReader = New StreamReader(Response.GetResponseStream())
            Dim str = responseReader.ReadToEnd
            Trace.AddEntry("AuthCardResponse", str)
            Dim obj = JsonConvert.DeserializeObject(str)

            If obj("signature") IsNot Nothing Then
                'we have a signature
                Dim sig As String = obj("signature")
                Using compressedStream As New MemoryStream(Convert.FromBase64String(sig))
                    Using sourceStream As New GZipStream(compressedStream, CompressionMode.Decompress)                           ' loading the compressed source into a compression stream
                        Dim reader As New MemoryStream() ' creating the target stream.
                        sourceStream.CopyTo(reader) ' copying the contents of the compressed stream into the target stream.
                        returnObj.sigImage = Image.FromStream(reader) ' loading the image object from the memory stream
                    End Using
                End Using
            End If
            UpdateSessionKey()
            returnObj.Token = obj("token")
            returnObj.expiry = obj("expiry")
            returnObj.name = obj("name")
            returnObj.retref = obj("retref")
            returnObj.avsresp = obj("avsresp")
            returnObj.respproc = obj("respproc")
            returnObj.amount = obj("amount")
            returnObj.resptext = obj("resptext")
            returnObj.authcode = obj("authcode")
            returnObj.respcode = obj("respcode")
            returnObj.merchid = obj("merchid")
            returnObj.cvvresp = obj("cvvresp")
            returnObj.respstat = obj("respstat")

        Catch ex As WebException
            ' errResp is "" when no HTTP reply arrived.
            Dim errResp = If(ex.Response Is Nothing, "", New StreamReader(ex.Response.GetResponseStream()).ReadToEnd())
            Select Case CType(ex.Response, HttpWebResponse)?.StatusCode
                Case HttpStatusCode.BadRequest
                    returnObj.respstat = "C"
                    returnObj.resptext = "Bad Request"
                Case HttpStatusCode.Unauthorized
                    returnObj.respstat = "C"
                    returnObj.resptext = "Unauthorized"
                Case HttpStatusCode.Forbidden
                    returnObj.respstat = "C"
                    returnObj.resptext = "Invalid Terminal ID"
                ' An empty case, so a 402 leaves respstat and resptext as they were.
                Case HttpStatusCode.PaymentRequired
                Case HttpStatusCode.InternalServerError
                    returnObj.respstat = "C"
                    returnObj.resptext = "Bolt Client or Server Error"
            End Select

            ' Only errorMessage is used here, with no fallback to message.
            Dim errObj As CardConnect.CardConnectError = JsonConvert.DeserializeObject(Of CardConnect.CardConnectError)(errResp)
            If errObj Is Nothing Then
                SetErrorMsg = ex.ToString
            Else
                SetErrorMsg = errObj.errorMessage
            End If

        Catch ex As Exception
            'error parsing still somehow
            SetErrorMsg = ex.ToString
            _IsProcessing = False
            ' Unlike the card overload, a non-web exception returns Nothing, so callers must check
            ' for it.
            Return Nothing
        Finally
            _IsProcessing = False
        End Try

        ' After a WebException whose code has no case, such as 402 or no reply at all, respstat
        ' stays unset rather than "C".
        Return returnObj
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose call so that later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean  ' To detect redundant calls
    ''' <summary>
    ''' Standard dispose pattern. The only cleanup is the ping timer; Request and Response are not
    ''' closed here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Timer?.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
