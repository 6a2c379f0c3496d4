' Integration tests for ValvaVex's reading of remote-desktop logs. Prepara writes sample Supremo,
' TeamViewer, Iperius, Splashtop and AnyDesk logs under the working folder and /opt. Each
' log-based Fact then starts the program with Avvia and takes one record through Record("RT--",
' field, value). It compares several fields of that record with the sample lines, and finally
' polls with Archiviato for a file named after the log with a "_" suffix. These Facts rely on the
' files Prepara lays out; two other Facts call helpers directly instead.
Imports System.Reflection

Public Class RemotiTests

    ''' <summary>
    ''' The current user's name is part of the Splashtop client log folder, so StClient differs with
    ''' the account running the tests.
    ''' </summary>
    Private Shared ReadOnly Utente As String = Environment.UserName
    ''' <summary>
    ''' Splashtop lines carry no year, so their expected dates take the current one: "Jan 15
    ''' 14:00:05" is expected as Anno &amp; "-01-15 14:00:05".
    ''' </summary>
    Private Shared ReadOnly Anno As String = CStr(Date.Now.Year)
    ''' <summary>
    ''' Without a leading slash these Windows-style paths are relative on Unix: "C:/ProgramData/..."
    ''' resolves inside a folder named "C:" under the working directory, while the /opt paths are
    ''' absolute.
    ''' </summary>
    Private Const Supremo As String = "C:/ProgramData/SupremoRemoteDesktop/log/"
    Private Const TvClient As String = "/opt/teamviewer/"
    Private Const Profilo As String = "C:/users/mario/appdata/roaming/"
    Private Const Profilo2 As String = "C:/users/anna/appdata/roaming/"
    Private Const Iperius As String = "C:/ProgramData/IperiusRemote/Logs/"
    Private Const StServer As String = "/opt/splashtop/splashtop remote/server/log/"
    Private Shared ReadOnly StClient As String = "C:/ProgramData/Splashtop/Splashtop Remote Client for STB/" & Utente & "/log/"

    ' Input laid out before the agent starts: each log as a real file under ./C:/... or /opt (where the
    ' code opens and copies it), plus literal backslash-named links where the code only tests existence.
    Public Shared Sub Prepara()
        ' Runs through sh so the C:* and Connections_incoming.txt_* globs expand. It removes the
        ' relative C: tree, earlier TeamViewer archive copies and the Splashtop server archive
        ' folder, so Archiviato cannot pass on leftovers from a previous run.
        Esegui("sh", "-c 'rm -rf C:* " & TvClient & "Connections_incoming.txt_* """ & StServer & "Archivio""'")
        Scrivi(Supremo & "Supremo.00.Incoming.log", "2024-01-15 10:20:30 [ID: 412345678 Mario-PC] [Incoming] mario rossi")
        ' The columns are tab-separated; the client test expects column 1 as Source, 2 as
        ' NomeAdmin, 3 as Date, 5 as User, 6 as Category and 7 as IdAccesso, with the end time
        ' unchecked.
        Scrivi(TvClient & "Connections_incoming.txt", String.Join(vbTab, "123456789", "Mario-PC", "2024-01-15 11:00:00", "2024-01-15 11:30:00", "mario", "RemoteControl", "{a1b2}"))
        ' This file has no separators: each field is padded to 32 characters, so "SRV-01" fills
        ' columns 0 to 31 and the start time begins at column 32.
        Scrivi(Profilo & "teamviewer/Connections.txt", String.Concat({"SRV-01", "2024-01-15 12:00:00", "2024-01-15 12:30:00", "anna", "ANNA-PC", "{c3d4}"}.Select(Function(c) c.PadRight(32))))
        Scrivi(Profilo2 & "teamviewer/Connections.txt", String.Concat({"SRV-02", "2024-01-15 12:40:00", "2024-01-15 12:50:00", "bruno", "BRUNO-PC", "{e5f6}"}.Select(Function(c) c.PadRight(32))))
        Scrivi(Iperius & "iperius.log", "2024-01-15 13:00:00; [INFO] Username: mario", "2024-01-15 13:00:05; [INFO] Remote user logged in")
        Scrivi(Iperius & "iperius2.log", "2024-01-15 13:10:00; [INFO] Username: carla")
        Scrivi(StServer & "SPlog.txt", "Jan 15 14:00:00 [1] > disp name Mario 4711", "Jan 15 14:00:05 [1] > client connect 10.0.0.7:443")
        ' Client dates use the Italian "Gen" and server dates the English "Jan"; both are expected
        ' as month 01.
        Scrivi(StClient & "win_client.txt", "Gen 15 15:00:00.123 [2] > Session connected to 10.0.0.8", "Gen 15 15:30:00.456 [2] > can connect; Session UI closed")
        Scrivi(Profilo & "anydesk/ad.trace", "info 2024-01-15 16:00:00 back 1234 5678 main Incoming session request: Mario PC (123456789)")
        Scrivi(Profilo2 & "anydesk/ad.trace", "info 2024-01-15 16:30:00 back 1234 5678 main Incoming session request: Anna PC (987654321)")
        ' Archive folders exist up front for Iperius and the Splashtop client; the Splashtop
        ' server's Archivio was removed above and is not recreated here.
        Directory.CreateDirectory(Iperius & "Archivio")
        Directory.CreateDirectory(StClient & "Archivio")
        Lega("C:\ProgramData\SupremoRemoteDesktop\log\Supremo.00.Incoming.log", Supremo & "Supremo.00.Incoming.log")
        Lega("C:\users\", "C:/users")
        ' A relative link target resolves from the link's own folder, so this link inside C:/users
        ' points at C:/users/mario/appdata/roaming/teamviewer/Connections.txt.
        Lega("C:/users/mario\appdata\roaming\teamviewer\Connections.txt", "mario/appdata/roaming/teamviewer/Connections.txt")
        Lega("C:/users/mario\appdata\roaming\anydesk\ad.trace", "mario/appdata/roaming/anydesk/ad.trace")
        Lega("C:/users/anna\appdata\roaming\teamviewer\Connections.txt", "anna/appdata/roaming/teamviewer/Connections.txt")
        Lega("C:/users/anna\appdata\roaming\anydesk\ad.trace", "anna/appdata/roaming/anydesk/ad.trace")
        Lega("C:\ProgramData\IperiusRemote\Logs\", Iperius)
        Lega("C:\ProgramData\IperiusRemote\Logs\\Archivio\\", Iperius & "Archivio")
        Lega(StClient.Replace("/", "\") & "win_client.txt", StClient & "win_client.txt")
    End Sub

    Private Shared Sub Scrivi(f As String, ParamArray righe As String())
        ' Parent folders are made first because the clean-up above leaves none of these paths.
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.WriteAllLines(f, righe)
    End Sub

    Private Shared Sub Lega(nome As String, meta As String)
        ' nome becomes the link and meta its target; -f replaces a link already there and -n keeps
        ' an existing link to a folder from being followed.
        Esegui("ln", "-sfn '" & meta & "' '" & nome & "'")
    End Sub

    Private Shared Sub Esegui(comando As String, argomenti As String)
        ' WaitForExit keeps the steps in order: the rm must finish before files are written, and
        ' each link exists before the next step.
        System.Diagnostics.Process.Start(comando, argomenti).WaitForExit()
    End Sub

    Private Shared Function Archiviato(cartella As String, copia As String, Optional originale As String = Nothing) As Boolean
        ' With originale the log must also be gone from its place, so the Archive tests prove a
        ' move; the Copy tests omit it and need only a copy named copia & "_*" in cartella.
        Return Attendi(Function() Directory.GetFiles(cartella, copia & "_*").Any() AndAlso (originale Is Nothing OrElse Not File.Exists(originale)), 20)
    End Function

    <Fact>
    Public Sub SupremoRecordAndCopy()
        Avvia()
        Dim r = Record("RT--", "IDEvent", "Supremo")
        ' The bracketed number is expected as User, and only the first word after [Incoming] as
        ' IdAccesso.
        Assert.Equal({"412345678", "mario", "2024-01-15 10:20:30"}, {r("User"), r("IdAccesso"), r("Date")})
        Assert.True(Archiviato(Supremo, "Supremo.00.Incoming.log"))
    End Sub

    <Fact>
    Public Sub TeamViewerClientRecordAndArchive()
        Avvia()
        Dim r = Record("RT--", "Name", "Login: TeamViewer Client")
        Assert.Equal({"TV", "RemoteControl", "123456789", "mario", "Mario-PC", "{a1b2}", "2024-01-15 11:00:00"},
                     {r("IDEvent"), r("Category"), r("Source"), r("User"), r("NomeAdmin"), r("IdAccesso"), r("Date")})
        Assert.True(Archiviato(TvClient, "Connections_incoming.txt", TvClient & "Connections_incoming.txt"))
    End Sub

    <Fact>
    Public Sub TeamViewerServerRecordAndCopy()
        Avvia()
        Dim r = Record("RT--", "Name", "Login: TeamViewer Remote")
        Assert.Equal({"TV", "ANNA-PC", "SRV-01", "anna", "{c3d4}", "2024-01-15 12:00:00"},
                     {r("IDEvent"), r("Category"), r("Source"), r("User"), r("IdAccesso"), r("Date")})
        ' Every profile's sessions stand in out\.
        Assert.Equal("SRV-02", Record("RT--", "User", "bruno")("Source"))
        Assert.True(Archiviato(Profilo & "teamviewer", "Connections.txt"))
    End Sub

    <Fact>
    Public Sub IperiusRecordAndArchive()
        Avvia()
        Dim r = Record("RT--", "Message", "Username: mario")
        ' The record date is the line's own text before the ";".
        Assert.Equal({"I0", "IperiusRemote", "mario", "2024-01-15 13:00:00"}, {r("IDEvent"), r("Category"), r("User"), r("Date")})
        ' A second file in the same folder is read too.
        Assert.Equal("carla", Record("RT--", "Message", "Username: carla")("User"))
        Assert.True(Archiviato(Iperius & "Archivio", "iperius.log", Iperius & "iperius.log"))
    End Sub

    <Fact>
    Public Sub SplashTopServerRecordAndArchive()
        Avvia()
        Dim r = Record("RT--", "Message", "client connect 10.0.0.7:443")
        ' Source is the address without its port. User is the last token of the earlier "disp
        ' name" line, 4711, while the date is that of the "client connect" line.
        Assert.Equal({"ST1", "Login: SplashTop", "10.0.0.7", "4711", Anno & "-01-15 14:00:05"}, {r("IDEvent"), r("Name"), r("Source"), r("User"), r("Date")})
        Assert.True(Archiviato(StServer & "Archivio", "SPlog.txt", StServer & "SPlog.txt"))
    End Sub

    <Fact>
    Public Sub SplashTopClientRecordAndCopy()
        Avvia()
        Dim r = Record("RT--", "Message", "Session connected to 10.0.0.8")
        Assert.Equal({"ST1", "Login: SplashTop Client", Anno & "-01-15 15:00:00"}, {r("IDEvent"), r("Name"), r("Date")})
        ' No original is passed, so the client log may stay in place and only the copy in Archivio
        ' is checked.
        Assert.True(Archiviato(StClient & "Archivio", "win_client.txt"))
    End Sub

    <Fact>
    Public Sub AnyDeskRecordAndCopy()
        Avvia()
        Dim r = Record("RT--", "IDEvent", "Y101")
        ' User is the text between "request:" and the bracketed number.
        Assert.Equal({"AnyDesk", "Mario PC", "Login AnyDesk Client", "2024-01-15 16:00:00"}, {r("Category"), r("User"), r("Name"), r("Date")})
        Assert.Equal("2024-01-15 16:30:00", Record("RT--", "User", "Anna PC")("Date"))
        Assert.True(Archiviato(Profilo & "anydesk", "ad.trace"))
    End Sub

    <Fact>
    Public Sub ConvertiMeseTakesItalianAndEnglishAbbreviations()
        Dim m As MethodInfo = GetType(ValvaVex.Main).GetMethod("ConvertiMese", BindingFlags.NonPublic Or BindingFlags.Static)
        ' Month numbers come back unpadded ("1", not "01"), and the lookup is case-sensitive, so
        ' "jan" gives "".
        Assert.Equal({"1", "1", "5", "8", "8", "9", "12", "12", ""}, {"Gen", "Jan", "Mag", "Ago", "Aug", "Set", "Dic", "Dec", "jan"}.Select(Function(x) CStr(m.Invoke(Nothing, {x}))))
    End Sub

    <Fact>
    Public Sub DateAndFieldSplitsOfRemoteLines()
        Dim iperius As String = "2024-01-15 13:00:00; [INFO] Username: mario"
        Assert.Equal("2024-01-15 13:00:00", GetStringa(iperius, ";"))
        Assert.Equal("Username: mario", GetStringaLeft(iperius, "]").TrimStart())
        Assert.Equal("mario", GetStringaLeft("Username: mario", ":").TrimStart())
        ' Cutting before "[" gives "x>Jan 15 14:00:00 ", TrimEnd drops the space, and cutting
        ' after ">" leaves "Jan 15 14:00:00".
        Assert.Equal("Jan 15 14:00:00", GetStringaLeft(GetStringa("x>Jan 15 14:00:00 [1] > Stop Begin", "[").TrimEnd(), ">"))
        ' With several backslashes the result is the text after the last one.
        Assert.Equal("win_client.txt", GetStringaLeft("C:\ProgramData\Splashtop\log\win_client.txt", "\"))
    End Sub

    <Fact>
    Public Sub LastMatchingTriggerWins()
        Avvia()
        ' I3 is expected for the second Iperius line, not for the Username line.
        Assert.Equal("Remote user logged in", Record("RT--", "IDEvent", "I3")("Message"))
        ' Per the test's name, when a line matches more than one trigger the last one decides;
        ' this Splashtop client line is expected as ST2.
        Assert.Equal("ST2", Record("RT--", "Message", "can connect; Session UI closed")("IDEvent"))
    End Sub

End Class
