''' <summary>
''' Exception that carries only a caller-supplied message, passed unchanged to the base Exception.
''' </summary>
Public Class VSDException
    Inherits Exception

    Public Sub New(ByVal asMsg As String)
        MyBase.New(asMsg)
    End Sub
End Class
