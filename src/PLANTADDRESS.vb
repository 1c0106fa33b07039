''' <summary>
''' Holds a plant's address and contact details as public strings, each starting empty; BatchCancel
''' passes one to every carrier handler.
''' </summary>
Public Class PLANTADDRESS
    Public company As String = ""
    Public contact As String = ""
    Public streetAddress1 As String = ""
    Public streetAddress2 As String = ""
    Public city As String = ""
    Public state As String = ""
    Public zipcode As String = ""
    Public country As String = ""
    Public Phone As String = ""
    Public email As String = ""
End Class
