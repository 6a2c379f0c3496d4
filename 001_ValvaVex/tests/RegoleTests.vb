' Unit checks of the agent's rule helpers, called mostly without starting it. They cover label
' lookup in normalised message text, the Security name and exception rules, translation with
' fallback, and the self-update check. The update check runs against a folder laid out in the temp
' directory, and its result is read back through Cartella and Registro.
Imports System.IO.Compression
Imports System.Threading
Imports ValvaVex
Imports BlogEvents

''' <summary>
''' The rules the event handlers rest on: label search in normalised messages, the Security filters,
''' the texts, and the agent's self-update check.
''' </summary>
Public Class RegoleTests

    ''' <summary>
    ''' The Italian and English 4688 texts are given lower case with spaces removed and CRLF between
    ''' fields, the form CercaInMessaggio is called on here.
    ''' </summary>
    Private Const Msg4688 As String = "unnuovoprocessoèstatocreato." & vbCrLf & "idsicurezza:s-1-5-21-1" & vbCrLf & "nomeaccount:mario" & vbCrLf &
        "idaccesso:0x3e7" & vbCrLf & "nomenuovoprocesso:c:\windows\system32\cmd.exe" & vbCrLf & "tipoelevazionetoken:%%1936"
    Private Const Msg4688En As String = "anewprocesshasbeencreated." & vbCrLf & "accountname:mario" & vbCrLf & "logonid:0x1a2b" & vbCrLf &
        "newprocessname:c:\windows\system32\cmd.exe" & vbCrLf & "tokenelevationtype:%%1936"

    <Fact>
    Public Sub CercaInMessaggio_EtichetteDeiChiamanti()
        Assert.Equal("c:\windows\system32\cmd.exe", CercaInMessaggio(Msg4688, "nomenuovoprocesso:", ":"))
        ' With e: as third argument the result is expected to keep the label, which Replace strips
        ' before comparing. The value holds a colon of its own and still comes back whole.
        Assert.Equal("c:\windows\system32\cmd.exe", CercaInMessaggio(Msg4688En, "newprocessname:", "e:").Replace("newprocessname:", ""))
        Assert.Equal("0x3e7", CercaInMessaggio(Msg4688, "idaccesso:", ":"))
        Assert.Equal("0x1a2b", CercaInMessaggio(Msg4688En, "logonid:", ":"))
        Assert.Equal("mario@example.com/abc", CercaInMessaggio("clientconnected:mario@example.com/abc", "clientconnected:", ":"))
        ' A label that does not occur gives no value.
        Assert.Equal("", CercaInMessaggio(Msg4688, "workstationname:", ":"))
    End Sub

    <Fact>
    Public Sub TransEvents_NomiEFiltri()
        ' m_LinguaAttiva is shared state, and the Italian names expected below depend on it.
        m_LinguaAttiva = "it"
        ' With -1 the logon type is expected to come from the message text, otherwise from the
        ' argument: 2 gives Interattivo.
        Assert.Equal("Logoff: Rete", TransEvents.CercaNomeLog("tipodiaccesso:3", "Security", 0, "4634", -1))
        Assert.Equal("Login: Interattivo", TransEvents.CercaNomeLog("", "Security", 0, "4624", 2))
        ' With 1 as third argument the result is Boolean text instead of a name: true for 4647,
        ' false for 4688.
        Assert.True(CBool(TransEvents.CercaNomeLog("", "Security", 1, "4647", -1)))
        Assert.False(CBool(TransEvents.CercaNomeLog("", "Security", 1, "4688", -1)))
        ' For 4624, an account ending in $ and SYSTEM are expected to give False and a normal user
        ' True. For 4688 with False as the last argument the result is False even for a normal
        ' user.
        Assert.False(TransEvents.CercaEccezioni("4624", "PC$", 0, "Logon", "", True))
        Assert.False(TransEvents.CercaEccezioni("4624", "SYSTEM", 0, "Logon", "", True))
        Assert.True(TransEvents.CercaEccezioni("4624", "mario", 0, "Logon", "", True))
        Assert.False(TransEvents.CercaEccezioni("4688", "mario", 0, "Process Creation", "", False))
        ' CercaUserLog is expected to skip the pc$ and - values and return the account name that
        ' follows them.
        Assert.Equal("mario", TransEvents.CercaUserLog("", "nomeaccount:pc$" & vbCrLf & "nomeaccount:-" & vbCrLf & "nomeaccount:mario"))
        Assert.True(IsLoginEvent("4624"))
        Assert.False(IsLoginEvent("4688"))
    End Sub

    <Fact>
    Public Sub Traduci_LinguaEChiaveSconosciuta()
        Assert.Equal("Documento stampato", Blog.Localizer.Traduci("ideventi.307", "it"))
        Assert.Equal("Document printed", Blog.Localizer.Traduci("ideventi.307", "en"))
        ' A key missing from the tables comes back unchanged.
        Assert.Equal("Err TeamViewer Remote", Blog.Localizer.Traduci("Err TeamViewer Remote", "it"))
    End Sub

    <Fact>
    Public Sub UpdateManager_ScaricaEApplica()
        ' The update folder holds version.txt and a zip named after that version. The zip's one
        ' file must appear in Cartella once the update is applied.
        Dim sede As String = Path.Combine(Path.GetTempPath(), "valvavex-update")
        If Directory.Exists(sede) Then Directory.Delete(sede, True)
        Directory.CreateDirectory(Path.Combine(sede, "file"))
        File.WriteAllText(Path.Combine(sede, "file", "aggiornato.txt"), "nuovo")
        ZipFile.CreateFromDirectory(Path.Combine(sede, "file"), Path.Combine(sede, "9.9.9.9.zip"))
        File.WriteAllText(Path.Combine(sede, "version.txt"), "9.9.9.9")
        ' The variable is process-wide and stays set after the test.
        Environment.SetEnvironmentVariable("APPLIFE_UPDATE_LOCATION", sede)
        Dim aggiornato As String = Path.Combine(Cartella, "aggiornato.txt")
        File.Delete(aggiornato)
        Call New UpdateManager().CheckForUpdates()
        ' The file is awaited for up to 30 s after CheckForUpdates returns, then the two
        ' RegAppLife lines are checked.
        Assert.True(Attendi(Function() File.Exists(aggiornato), 30))
        Assert.Contains("Aggiornamento disponibile alla versione: 9.9.9.9", Registro("RegAppLife"))
        Assert.Contains("Download dell'aggiornamento completato", Registro("RegAppLife"))
    End Sub

End Class
