' One entry of the names file.
Public Class PlayerName
    Public Property Name As String
    Public Property Sex As String
End Class
