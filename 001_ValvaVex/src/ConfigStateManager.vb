Imports System.IO

''' <summary>
''' State kept across restarts in ConfigState.txt beside the executable.
''' </summary>
Public Class ConfigStateManager

    Private Shared ReadOnly FileStato As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConfigState.txt")

    ' The next routine time, as OnTimedEvent stores it.
    Public Shared Property UltimaRoutine As String
        Get
            Return If(File.Exists(FileStato), File.ReadAllText(FileStato).Trim(), "")
        End Get
        Set(value As String)
            File.WriteAllText(FileStato, value)
        End Set
    End Property

End Class
