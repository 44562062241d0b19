Public Class CloudSocket
    Sub New(ByVal p1 As Object)
    End Sub

    Public Function Connect(ByVal sServer As String) As Boolean
        Return False
    End Function

    Public Sub Close()
    End Sub

    Public Function Send(ByVal sData As String) As Boolean
        Return False
    End Function
End Class
