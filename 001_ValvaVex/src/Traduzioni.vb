Imports System.IO

Namespace Global.Blog.Localizer

    ''' <summary>
    ''' The agent's texts in Italian and English, read from Traduzioni.txt beside the executable: one
    ''' line a key, "key TAB italian TAB english". An unknown key comes back as itself.
    ''' </summary>
    Public Module Traduzioni

        Private testi As Dictionary(Of String, String())

        Public Function Traduci(chiave As String, lingua As String) As String
            If testi Is Nothing Then
                Dim t As New Dictionary(Of String, String())
                For Each riga As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Traduzioni.txt"))
                    Dim campi As String() = riga.Split(ControlChars.Tab)
                    If campi.Length = 3 Then t(campi(0)) = campi
                Next
                testi = t
            End If
            Dim voce As String() = Nothing
            If Not testi.TryGetValue(chiave, voce) Then Return chiave
            Return If(lingua = "en", voce(2), voce(1))
        End Function

    End Module

End Namespace
