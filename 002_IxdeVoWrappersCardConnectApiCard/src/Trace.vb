' Records trace entries. Each call stamps an entry with the current TraceID and local time, writes
' it as JSON to the debug output, then raises TraceAdded.
Imports Newtonsoft.Json

Public Class Trace
    ''' <summary>
    ''' TraceID is stored before delegating, so later calls to the two-argument overload reuse this
    ''' Guid.
    ''' </summary>
    Public Sub AddEntry(ID As Guid, Command As String, Message As String)
        TraceID = ID
        AddEntry(Command, Message)
    End Sub

    Public Sub AddEntry(Command As String, Message As String)
        Dim r As New TraceEntry() With {.ID = TraceID, .Command = Command, .Message = Message, .CreatedAt = Now}

        'Always add the new trace to the debugger
        Debug.WriteLine($"{Now.ToString("yyyy-MM-dd HH:mm:ss")}-{JsonConvert.SerializeObject(r)}")
        ' The sender is Nothing, so handlers must take the entry from the event args.
        RaiseEvent TraceAdded(Nothing, New AddTraceEventArgs(r))
    End Sub


    Public Class TraceEntry
        Public Property Message As String
        Public Property ID As Guid
        Public Property CreatedAt As DateTime
        Public Property Command As String
    End Class

    Public Class AddTraceEventArgs
        Public Sub New(_Entry As TraceEntry)
            Me.Entry = _Entry
        End Sub

        Public Property Entry As TraceEntry
    End Class

    Public Property TraceID As Guid
    Public Event TraceAdded As EventHandler(Of AddTraceEventArgs)
End Class
