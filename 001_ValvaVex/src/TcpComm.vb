Namespace Global.TcpComm

    ''' <summary>
    ''' The TCP client the agent declares in Main.client; nothing in the agent calls it.
    ''' </summary>
    Public Class Client
    End Class

End Namespace
