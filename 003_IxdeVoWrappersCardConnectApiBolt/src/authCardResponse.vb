''' <summary>
''' Carries the result of a card authorization: the token, expiry, signature image, and the
''' response, batch, settlement and merchant values, all kept as strings except the image.
''' </summary>
Public Class authCardResponse
    Public Property Token As String
    'authcardresponse expiry
    Public Property expiry As String
    ''' <summary>
    ''' ExpandableObjectConverter lets a property grid expand the image to show and edit its own
    ''' properties.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))>
    Public Property sigImage As System.Drawing.Image
    Public Property setlstat As String
    Public Property [name] As String
    Public Property batchid As String
    Public Property retref As String
    Public Property avsresp As String
    Public Property respproc As String
    Public Property amount As String
    Public Property resptext As String
    Public Property authcode As String
    Public Property respcode As String
    Public Property merchid As String
    Public Property cvvresp As String
    Public Property respstat As String
End Class
