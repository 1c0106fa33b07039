''' <summary>
''' Ship-via details; BatchCancel creates one and sets nothing on it.
''' </summary>
Public Class SHIPVIA
End Class
