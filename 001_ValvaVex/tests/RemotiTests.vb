Public Class RemotiTests

    ' Input laid out before the agent starts.
    Public Shared Sub Prepara()
    End Sub

End Class
