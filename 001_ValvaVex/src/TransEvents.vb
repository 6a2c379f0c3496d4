Namespace Global.BlogEvents

    ''' <summary>
    ''' Naming and filter rules of the Security events. The messages they read are lower-cased with
    ''' spaces and tabs removed where the callers normalise them.
    ''' </summary>
    Public Class TransEvents

        Private Shared ReadOnly TipiAccesso As New Dictionary(Of Integer, String()) From {
            {2, {"Interattivo", "Interactive"}}, {3, {"Rete", "Network"}}, {4, {"Batch", "Batch"}}, {5, {"Servizio", "Service"}},
            {7, {"Sblocco", "Unlock"}}, {8, {"Rete in chiaro", "NetworkCleartext"}}, {9, {"Nuove credenziali", "NewCredentials"}},
            {10, {"Remoto interattivo", "RemoteInteractive"}}, {11, {"Interattivo in cache", "CachedInteractive"}}}

        Private Shared ReadOnly EventiAccesso As String() = {"4624", "4625", "4634", "4647", "4648", "4778", "4779", "4800", "4801"}

        ''' <summary>
        ''' Mode 0: the record's name, "Login: type", "Login Failed: type" or "Logoff: type" by logon type
        ''' (read from the message where lType is below 0), in the active language; "" for other events.
        ''' Mode 1: "True" where the event is a logon or logoff, else "False".
        ''' </summary>
        Public Shared Function CercaNomeLog(msg As String, nomeLog As String, modo As Integer, idEvento As String, lType As Integer) As String
            If modo = 1 Then Return CStr(EventiAccesso.Contains(idEvento))
            If lType < 0 Then
                Dim m As String = LCase(If(msg, "").Replace(" ", "").Replace(vbTab, ""))
                Dim t As String = ValvaVex.CercaInMessaggio(m, "tipodiaccesso:", ":")
                If t = "" Then t = ValvaVex.CercaInMessaggio(m, "logontype:", ":")
                Integer.TryParse(t, lType)
            End If
            Dim tipo As String() = Nothing
            Dim nomeTipo As String = If(TipiAccesso.TryGetValue(lType, tipo), tipo(If(ValvaVex.m_LinguaAttiva = "en", 1, 0)), CStr(lType))
            Select Case idEvento
                Case "4624" : Return "Login: " & nomeTipo
                Case "4625" : Return "Login Failed: " & nomeTipo
                Case "4634" : Return "Logoff: " & nomeTipo
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' Drops the events of machine accounts (ending in "$") and of the built-in system accounts;
        ''' otherwise the caller's decision stands.
        ''' </summary>
        Public Shared Function CercaEccezioni(idEvento As String, userLog As String, isAdmin As Byte, categoria As String, msg As String, scrivi As Boolean) As Boolean
            Dim u As String = LCase(If(userLog, "").Trim())
            If u.EndsWith("$") Then Return False
            If {"system", "sistema", "anonymous logon", "accessoanonimo", "localservice", "networkservice", "serviziolocale", "serviziodirete"}.Contains(u) Then Return False
            Return scrivi
        End Function

        ''' <summary>
        ''' The account name of the message: the last account-name line whose value is not "-", or userLog
        ''' where there is none.
        ''' </summary>
        Public Shared Function CercaUserLog(userLog As String, msg As String) As String
            Dim trovato As String = If(userLog, "")
            For Each riga As String In If(msg, "").Split(ControlChars.Lf)
                For Each etichetta As String In {"nomeaccount:", "accountname:"}
                    If riga.StartsWith(etichetta) Then
                        Dim v As String = riga.Substring(etichetta.Length).Trim()
                        If v <> "" AndAlso v <> "-" Then trovato = v
                    End If
                Next
            Next
            Return trovato
        End Function

    End Class

End Namespace
