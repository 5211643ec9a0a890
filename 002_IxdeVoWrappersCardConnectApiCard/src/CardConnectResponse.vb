' Turns JSON text from the card service into typed response objects by using reflection.
' GenericResponse accepts either a JSON array, from which it takes the first element, or a single
' object. It then fills each public property of the runtime type whose name matches a key,
' converting the value according to the property's type. CardConnectResponse declares the
' properties that get filled. ProfileGetAllResponse splits an array into ProfileGetResponse items,
' and ObjectToDictionaryHelper maps an object's properties to a type-filtered dictionary.
Imports System.IO
Imports System.IO.Compression

Public Class GenericResponse
    Sub New()
        '
        ' empty constructor
        ' 
    End Sub

    Sub New(json As String)
        ' Blank text or the literal "Null batches" returns at once, so every property keeps its
        ' default value.
        If String.IsNullOrWhiteSpace(json) OrElse json = "Null batches" Then
            Return
        End If

        Dim jObject As Newtonsoft.Json.Linq.JObject = Nothing

        ' The text is tried as an array first, and a parse failure is swallowed. If the text is
        ' not an array, or the array is empty, jObject stays Nothing and the whole text is parsed
        ' as a single object on the next step.
        Try
            Dim ja = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JArray)(json)
            If ja.Count > 0 Then
                ' Only the first element is used, and any later elements are ignored.
                jObject = ja.Item(0)
            End If
        Catch
        End Try

        If jObject Is Nothing Then jObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(json)
        Debug.Print(json)
        If Not jObject Is Nothing Then
            ' The property list comes from the runtime type, so a subclass such as
            ' CardConnectResponse decides which keys are read. A key must match the property name
            ' exactly.
            For Each p As Reflection.PropertyInfo In Me.GetType.GetProperties()
                ' Dictionary properties go in even when their own key is absent, because they are
                ' fed from the "userfields" key instead. This means both userfields and
                ' dicUserFields receive their own copy of the same pairs.
                If Not jObject(p.Name) Is Nothing OrElse p.PropertyType Is GetType(Dictionary(Of String, String)) Then
                    Select Case p.PropertyType
                        Case GetType(String)
                            p.SetValue(Me, jObject(p.Name).ToString())
                        Case GetType(Dictionary(Of String, String)), GetType(List(Of KeyValuePair(Of String, String)))
                            If Not jObject("userfields") Is Nothing Then
                                If jObject("userfields").Type = Newtonsoft.Json.Linq.JTokenType.String Then
                                    Dim d = New Dictionary(Of String, String)
                                    ' The userfields value is itself a JSON string that is parsed
                                    ' without a type. For an embedded object, each member exposes
                                    ' Name and Value, so "{\"a\":\"1\"}" becomes the entry a → 1.
                                    Dim obj = Newtonsoft.Json.JsonConvert.DeserializeObject(CStr(jObject("userfields")))
                                    For Each o In obj
                                        If Not o Is Nothing AndAlso Not o.GetType.GetProperty("Name") Is Nothing AndAlso Not o.GetType.GetProperty("Value") Is Nothing Then
                                            Try
                                                ' A failed Add, such as a duplicate key, is caught
                                                ' and only logged, so the earlier entry is kept.
                                                d.Add(o.GetType.GetProperty("Name").GetValue(o), o.GetType.GetProperty("Value").GetValue(o))
                                            Catch
                                                System.Diagnostics.Debug.Print(o.GetType.GetProperty("Value").GetValue(o).ToString())
                                            End Try
                                        End If
                                    Next
                                    p.SetValue(Me, d)
                                ElseIf jObject("userfields").Type = Newtonsoft.Json.Linq.JTokenType.Array Then
                                    Debug.Print(p.Name)
                                End If
                            End If
                            Debug.Print(p.Name)
                        Case GetType(Boolean)
                            ' Boolean.Parse accepts "True" or "false" in any case. Other text
                            ' throws out of the constructor.
                            p.SetValue(Me, Boolean.Parse(jObject(p.Name).ToString()))
                        Case GetType(Txn())
                            p.SetValue(Me, Newtonsoft.Json.JsonConvert.DeserializeObject(Of Txn())(jObject(p.Name).ToString()))
                        ' Every remaining type, such as the signature image, is read as
                        ' base64-encoded gzip data. Text that is not valid base64 throws a
                        ' FormatException.
                        Case Else
                            Dim sig As String = jObject(p.Name).ToString()
                            Using stream As New MemoryStream(Convert.FromBase64String(sig))
                                Using unzip = New GZipStream(stream, CompressionMode.Decompress)
                                    Dim s2 = New MemoryStream()
                                    unzip.CopyTo(s2)
                                    ' The stream is rewound so that Image.FromStream reads from
                                    ' the first byte. The stream is not disposed, because the
                                    ' image needs it to stay open.
                                    s2.Position = 0
                                    p.SetValue(Me, Drawing.Image.FromStream(s2))
                                End Using
                            End Using
                    End Select
                End If
            Next
        End If
    End Sub

    Public Overrides Function ToString() As String
        ' Serializes all public properties, and a signature image is serialized through Json.NET's
        ' default handling.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me)
    End Function

End Class

Public Class ObjectToDictionaryHelper
    Public Shared Function ToDictionary(source As Object) As IDictionary(Of String, Object)
        Return ToDictionary(Of Object)(source)
    End Function
    ''' <summary>
    ''' Only properties whose value is of type T are copied. A Nothing value fails the TypeOf test,
    ''' so that property is skipped.
    ''' </summary>
    Public Shared Function ToDictionary(Of T)(source As Object) As IDictionary(Of String, T)

        If source Is Nothing Then ThrowExceptionWhenSourceArgumentIsNull()

        Dim dictionary = New Dictionary(Of String, T)()

        ' TypeDescriptor returns one descriptor per property name, so Add never sees a duplicate
        ' key.
        For Each [property] As System.ComponentModel.PropertyDescriptor In System.ComponentModel.TypeDescriptor.GetProperties(source)
            Dim value = [property].GetValue(source)
            If IsOfType(Of T)(value) Then
                dictionary.Add([property].Name, CType(value, T))
            End If
        Next

        Return dictionary
    End Function

    Private Shared Function IsOfType(Of T)(value As Object) As Boolean
        Return TypeOf value Is T
    End Function

    Private Shared Sub ThrowExceptionWhenSourceArgumentIsNull()
        ' Throws a NullReferenceException carrying a descriptive message whenever the source is
        ' Nothing.
        Throw New NullReferenceException("Unable to convert anonymous object to a dictionary. The source anonymous object is null.")
    End Sub
End Class

Public Class CardConnectResponse
    Inherits GenericResponse

    Public Sub New(json As String)
        MyBase.New(json)
    End Sub
    Public Sub New()
        ' empty constructor
    End Sub

    ''' <summary>
    ''' Property names are matched against response keys exactly, so renaming one stops it from
    ''' being filled. Numbers such as amount are kept as text.
    ''' </summary>
    Public Property avsresp() As String
    Public Property cvvresp() As String
    Public Property authcode() As String
    ''' <summary>
    ''' Filled through the base64 gzip image path, because its type is not handled by any named
    ''' case.
    ''' </summary>
    Public Property signature() As Drawing.Image
    Public Property commcard() As String
    Public Property emv() As String
    Public Property amount() As String
    Public Property resptext() As String
    Public Property setlstat() As String
    Public Property capturedate() As String
    Public Property acctid() As String
    Public Property respcode() As String
    Public Property batchid() As String
    Public Property merchid() As String
    Public Property entrymode() As String
    Public Property token() As String
    Public Property respproc() As String
    Public Property bintype() As String
    Public Property profileid() As String
    Public Property authdate() As String
    Public Property lastfour() As String
    Public Property name() As String
    Public Property currency() As String
    Public Property settledate() As String
    Public Property retref() As String
    Public Property respstat() As String

    Public Property account() As String
    Public Property expiry() As String
    Public Property userfields() As Dictionary(Of String, String)
    Public Property orderId() As String
    Public Property voidable() As String
    Public Property refundable() As String

    ''' <summary>
    ''' Filled from the "userfields" key in the same way as userfields, since only the property type
    ''' is checked.
    ''' </summary>
    Public Property dicUserFields As Dictionary(Of String, String)
End Class

Public Class ProfileGetAllResponse
    Inherits List(Of ProfileGetResponse)

    Public Sub New(json As String)
        Dim o As Newtonsoft.Json.Linq.JObject = Nothing
        Dim objects As Newtonsoft.Json.Linq.JArray

        ' Any exception, including text that is not an array, stops parsing. The list keeps the
        ' items already added.
        Try
            objects = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JArray)(json)

            For Each o In objects
                If Not o Is Nothing Then
                    For Each p As Reflection.PropertyInfo In Me.GetType.GetProperties()
                        If Not o(p.Name) Is Nothing Then
                            If p.PropertyType Is GetType(String) Then
                                p.SetValue(Me, o(p.Name).ToString())
                            Else
                                Dim sig As String = o(p.Name).ToString()
                                Using stream As New MemoryStream(Convert.FromBase64String(sig))
                                    Using unzip = New GZipStream(stream, CompressionMode.Decompress)
                                        Dim s2 = New MemoryStream()
                                        unzip.CopyTo(s2)
                                        p.SetValue(Me, Drawing.Image.FromStream(s2))
                                    End Using
                                End Using
                            End If
                        End If
                    Next
                End If

                ' Each element is turned back into JSON text and handed to ProfileGetResponse,
                ' which parses it separately.
                Add(New ProfileGetResponse(o.ToString()))
            Next
        Catch
            '
            ' needed for paging
            '
        End Try
    End Sub

    ''' <summary>
    ''' Serializes the list of profile responses as a JSON array.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me)
    End Function
End Class
