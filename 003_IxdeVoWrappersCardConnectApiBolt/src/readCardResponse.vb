''' <summary>
''' Carries a card read's token, expiry, name and signature image, the same members that open the
''' authorization response.
''' </summary>
Public Class readCardResponse
    Public Property Token As String
    'cardreadresponse expiry
    Public Property expiry As String
    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    Public Property sigImage As System.Drawing.Image
    Public Property [name] As String

End Class
