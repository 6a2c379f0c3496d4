' Tests the agent's event-log handling from end to end. Helper subs append Security, System,
' Application and operational-channel events to the log files through Scrivi and ScriviDel. Each
' test then polls the decrypted output rows with Record or Records until the expected row appears
' or the wait runs out. Macchina.Avvia calls Prepara before the agent's thread starts and
' PreparaRoutine after the catch-up is logged as closed. Avvia starts the agent once per process,
' so every test shares one out folder and finds its rows by a user, path or id used nowhere else.
Imports System.Diagnostics.Eventing.Reader

''' <summary>
''' The event-log watchers and scans, run from the agent's start on events written into the stand-in's log files.
''' </summary>
Public Class EventiTests

    ''' <summary>
    ''' Format template for the 4624 message: {0} takes the logon type and {1} the account name, so
    ''' Logon(x, 2) renders a Logon Type line with 2 and an Account Name line with x, separated by
    ''' CRLF.
    ''' </summary>
    Private Const MsgLogon As String = "Account logged on." & vbCrLf & "Logon Type:" & vbTab & "{0}" & vbCrLf & "Account Name:" & vbTab & "{1}" & vbCrLf & "Logon ID:" & vbTab & "0x3E7"

    ' 4624 with TargetUserName at 5, LogonType at 8 and IpAddress at 18, as Windows lays them out.
    Private Shared Sub Logon(utente As String, tipo As Integer)
        ' tipo is written twice, into the rendered message and as data item 8, so the text and the
        ' field carry the same logon type. The literal {0} among the data is not formatted and
        ' goes into the event as typed.
        Scrivi("Security", 4624, 0, "Microsoft-Windows-Security-Auditing", String.Format(MsgLogon, tipo, utente),
               "S-1-5-18", "PC$", "WORKGROUP", "0x3e7", "S-1-5-21-1", utente, "PC", "0x1234", CStr(tipo), "User32", "Negotiate", "PC",
               "{0}", "-", "-", "0", "0x1", "C:\Windows\System32\winlogon.exe", "10.0.0.9", "0")
    End Sub

    ' 4625 with TargetUserName at 5, FailureReason at 8, LogonType at 10 and IpAddress at 19, as Windows lays them out.
    Private Shared Sub Fallito(utente As String, tipo As Integer)
        ' The message concatenates tipo directly, so it matches data item 10.
        ' Security_RecuperoDaDataRiferimento expects type 3 back as LogonType 3 and as the Rete
        ' suffix of the name.
        Scrivi("Security", 4625, 0, "Microsoft-Windows-Security-Auditing", "An account failed to log on." & vbCrLf & "Logon Type:" & vbTab & tipo & vbCrLf & "Account Name:" & vbTab & utente,
               "S-1-0-0", "-", "-", "0x0", "S-1-0-0", utente, "PC", "0xc000006d", "%%2313", "0xc000006a", CStr(tipo), "NtLmSsp", "NTLM", "CLIENT",
               "-", "-", "0", "0x0", "-", "10.0.0.9", "445")
    End Sub

    ' 4663 with the object folder at 6, the access at 8 and the process at 11.
    Private Shared Sub Accesso(oggetto As String, processo As String)
        ' Every access names the same account, so tests tell these events apart by oggetto, which
        ' they look up in Source, and by processo, which decides whether the row is kept.
        Scrivi("Security", 4663, 0, "Microsoft-Windows-Security-Auditing", "An attempt was made to access an object." & vbCrLf & "Account Name:" & vbTab & "mario",
               "S-1-5-21-1", "mario", "PC", "0x1234", "Security", "File", oggetto, "0x1f0", "%%4417", "0x2", "", processo)
    End Sub

    ' 4656 with the object folder at 6, the access list at 9 and the process at 15.
    Private Shared Sub Richiesta(oggetto As String, processo As String)
        ' The access list at item 9 is fixed, so whether a 4656 is kept rests on folder and
        ' process alone. Both the filter test and the catch-up test expect the explorer.exe
        ' requests to be left out.
        Scrivi("Security", 4656, 0, "Microsoft-Windows-Security-Auditing", "A handle to an object was requested." & vbCrLf & "Account Name:" & vbTab & "mario",
               "S-1-5-21-1", "mario", "PC", "0x1234", "Security", "File", oggetto, "0x1f0", "{00000000-0000-0000-0000-000000000000}", "%%1538", "-", "0x20000", "-", "0", "0x2bc", processo)
    End Sub

    ''' <summary>
    ''' Runs inside Avvia before the agent starts, so everything written here is already in the logs
    ''' at the first read. The two XML files put C:\Dati in the folder list and vietato.exe in the
    ''' process list that the filter test relies on.
    ''' </summary>
    Public Shared Sub Prepara()
        File.WriteAllText(Path.Combine(Cartella, "CartelleExport.xml"), "<NewDataSet><T><CARTELLA>C:\Dati</CARTELLA></T></NewDataSet>")
        File.WriteAllText(Path.Combine(Cartella, "ProcessExport.xml"), "<NewDataSet><T><PROCESSO>vietato.exe</PROCESSO></T></NewDataSet>")
        ' Catch-up: already in the Security log when the agent starts.
        Logon("recupero", 2)
        Fallito("recuperofallito", 3)
        Richiesta("C:\Dati\recupero.txt", "C:\Windows\explorer.exe")
        Scrivi("Microsoft-Windows-TerminalServices-LocalSessionManager/Operational", 21, 4, "Microsoft-Windows-TerminalServices-LocalSessionManager", "Remote Desktop Services: Session logon succeeded: User: PC\mario")
        ' The RDP and task events dated ten days back let Scansioni_PowerShellRdpSchedulazioni
        ' check that the scans skip anything outside their window. That test finds them by the
        ' word Vecchio in their messages.
        ScriviDel(DateTime.UtcNow.AddDays(-10), "Microsoft-Windows-TerminalServices-LocalSessionManager/Operational", 21, 4, "Microsoft-Windows-TerminalServices-LocalSessionManager", "Remote Desktop Services: Session logon succeeded: User: PC\Vecchio")
        ScriviDel(DateTime.UtcNow.AddDays(-10), "Microsoft-Windows-TaskScheduler/Operational", 200, 4, "Microsoft-Windows-TaskScheduler", "Task Scheduler launched action ""vecchio.exe"" in instance of task ""\Vecchio"".")
        Scrivi("Microsoft-Windows-TaskScheduler/Operational", 200, 4, "Microsoft-Windows-TaskScheduler", "Task Scheduler launched action ""backup.exe"" in instance of task ""\Backup"".")
        ' Event 129 is written beside 200 for the same task, and the scans test expects no row
        ' with IDEvent 129.
        Scrivi("Microsoft-Windows-TaskScheduler/Operational", 129, 4, "Microsoft-Windows-TaskScheduler", "Task Scheduler launch task ""\Backup"", instance ""backup.exe"".")
        ' Appending an empty string creates the System and Application log files without adding
        ' any event to them.
        For Each log As String In {"System", "Application"}
            File.AppendAllText(FileLog(log), "")
        Next
    End Sub

    ' Written after the catch-up, for the routine's scans, beside an event ten days old.
    Public Shared Sub PreparaRoutine()
        ' The current 4103 is the only PWS-- row Scansioni accepts, and Assert.Single counts it.
        ' The backdated Remove-Item event must be left out.
        Dim ps As String = "Microsoft-Windows-PowerShell/Operational"
        Scrivi(ps, 4103, 4, "Microsoft-Windows-PowerShell", "CommandInvocation(Get-Process): ""Get-Process""" & vbLf & "Host Name = ConsoleHost" & vbLf & "User = PC\mario" & vbLf)
        ScriviDel(DateTime.UtcNow.AddDays(-10), ps, 4103, 4, "Microsoft-Windows-PowerShell", "CommandInvocation(Remove-Item): ""Remove-Item""" & vbLf & "Host Name = ConsoleHost" & vbLf & "User = PC\mario" & vbLf)
        ' The print events include an English and an Italian wording.
        ' Print_EventoClassicoEScansione expects the printer in Source and the owner in User from
        ' both. The owner names contain a hyphen and a dot, so they must be taken whole.
        Scrivi("Microsoft-Windows-PrintService/Operational", 307, 4, "Microsoft-Windows-PrintService", "Document 5, Report owned by anna-maria on \\PC was printed on Laser1 through port USB001.")
        ScriviDel(DateTime.UtcNow.AddDays(-10), "Microsoft-Windows-PrintService/Operational", 307, 4, "Microsoft-Windows-PrintService", "Document 4, Bozza owned by vecchio on \\PC was printed on Laser1 through port USB001.")
        Scrivi("Microsoft-Windows-PrintService/Operational", 307, 4, "Microsoft-Windows-PrintService", "Il documento 8, Fattura di proprietà di luca.bianchi su \\PC è stato stampato su Laser3 attraverso la porta USB001.")
    End Sub

    <Fact>
    Public Sub Start_AvviaIWatcher()
        Avvia()
        ' Each watcher writes its own Reg<log>.log, read through Registro. Avvia already waited
        ' for RegSecurity.log, so the System and Application lines are read without any further
        ' wait.
        Assert.Contains("Start Security con EventLogWatcher", Registro("RegSecurity"))
        Assert.Contains("Start System con EventLogWatcher", Registro("RegSystem"))
        Assert.Contains("Start Application con EventLogWatcher", Registro("RegApplication"))
    End Sub

    <Fact>
    Public Sub Security_FiltraLogonEAccessi()
        Avvia()
        ' A 4624 of logon type 3 is expected to be dropped while type 2 is kept. The 4625 of type
        ' 3 below is kept, so the filter depends on the event id as well as on the type.
        Logon("luigi", 3)
        Logon("interattivo", 2)
        Accesso("C:\Dati\doc.txt", "C:\Windows\explorer2.exe")
        Accesso("C:\Altro\doc.txt", "C:\Windows\explorer2.exe")
        Accesso("C:\Dati\segreto.txt", "C:\Tools\vietato.exe")
        Fallito("rete", 3)
        Richiesta("C:\Dati\esplora.txt", "C:\Windows\explorer.exe")
        Dim r = Record("RT--", "User", "interattivo")
        Assert.NotNull(r)
        Assert.Equal("4624", r("IDEvent"))
        Assert.Equal("3", Record("RT--", "User", "rete")("LogonType"))
        ' Of the three accesses, only the one under C:\Dati by a process not in the list is
        ' expected. The other folder and the listed process are both left out.
        Assert.NotNull(Record("RT--", "Source", "C:\Dati\doc.txt", 5))
        ' Absence checks pass secondi as 1, so a missing match costs one second instead of the
        ' default hundred. They run after the present rows from the same burst have been found.
        Assert.Null(Record("RT--", "User", "luigi", 1))
        Assert.Null(Record("RT--", "Source", "C:\Altro\doc.txt", 1))
        Assert.Null(Record("RT--", "Source", "C:\Dati\segreto.txt", 1))
        ' A 4656 read by explorer.exe (%%1538) is left out.
        Assert.Null(Record("RT--", "Source", "C:\Dati\esplora.txt", 1))
    End Sub

    <Fact>
    Public Sub Security_DuecentoEventiFannoUnLottoSubito()
        Avvia()
        ' The count must be exactly 200 for a user used nowhere else, so a batch written twice
        ' fails the test too.
        For i As Integer = 1 To 200
            Logon("lotto", 2)
        Next
        ' The quiet window is 10 s: a batch that stands before it ends was flushed at 200.
        Assert.True(Attendi(Function() Records("RT--").Where(Function(r) r("User") = "lotto").Count() = 200, 8))
    End Sub

    <Fact>
    Public Sub Security_RecuperoDaDataRiferimento()
        Avvia()
        ' These rows come from events written in Prepara before the agent started. Type carries
        ' the rendered level text, which ScriviDel sets to Informazioni for level 0, as for every
        ' level other than 2.
        Assert.Equal("Informazioni", Record("RT--", "User", "recupero")("Type"))
        Dim f = Record("RT--", "User", "recuperofallito")
        Assert.Equal({"Login Failed: Rete", "3"}, {f("Name"), f("LogonType")})
        Assert.Null(Record("RT--", "Source", "C:\Dati\recupero.txt", 1))
    End Sub

    <Fact>
    Public Sub System_Bugcheck1001()
        Avvia()
        ' The two 1001 events differ in level and in message. No row naming the first one's
        ' bugcheck is expected. The second must give a BS1001 row whose message names the bugcheck
        ' from its first data item.
        Scrivi("System", 1001, 4, "Microsoft-Windows-WER-SystemErrorReporting", "Informativo", "0x0000000a")
        Scrivi("System", 1001, 2, "Microsoft-Windows-WER-SystemErrorReporting", "The computer has rebooted from a bugcheck.", "0x0000007e (0xffffffffc0000005)", "C:\Windows\MEMORY.DMP", "abc-123")
        Dim r = Record("RT--", "IDEvent", "BS1001")
        Assert.NotNull(r)
        Assert.Contains("SYSTEM_THREAD_EXCEPTION_NOT_HANDLED", r("Message"))
        Assert.DoesNotContain(Records("RT--"), Function(x) x("Message").Contains("IRQL_NOT_LESS_OR_EQUAL"))
    End Sub

    <Fact>
    Public Sub Application_ChromotingScreenConnectCrash()
        Avvia()
        ' These sources land under RT---, with three dashes, unlike the Security rows. Each
        ' IDEvent joins a source tag with the event id, for example AC1001 for a 1001 crash.
        Scrivi("Application", 1, 4, "chromoting", "Client connected: mario@example.com/ABC123")
        Scrivi("Application", 100, 4, "ScreenConnect", "anna Connected to session")
        Scrivi("Application", 1001, 4, "Windows Error Reporting", "Fault bucket StoreAgentScanForUpdatesFailure0", "0", "5", "StoreAgentScanForUpdatesFailure0", "Not available", "0", "Update;")
        Scrivi("Application", 1001, 2, "Windows Error Reporting", "Fault bucket", "1", "4", "APPCRASH", "Not available", "0", "gestionale.exe", "2.1.0.0", "x", "modulo.dll")
        Assert.Equal("mario@example.com", Record("RT---", "IDEvent", "CHR1")("User"))
        Assert.Equal("anna", Record("RT---", "IDEvent", "SCC100")("User"))
        Assert.Contains("APPCRASH: gestionale.exe 2.1.0.0 - modulo.dll", Record("RT---", "IDEvent", "AC1001")("Message"))
        Assert.DoesNotContain(Records("RT---"), Function(x) x("Message").Contains("StoreAgentScanForUpdatesFailure0"))
    End Sub

    <Fact>
    Public Sub Print_EventoClassicoEScansione()
        Avvia()
        ' WriteEntry uses the classic event-log API instead of the XML files, and Avvia points
        ' MONO_EVENTLOG_TYPE at the eventlog folder under SystemRoot. The Print source is
        ' registered for the System log only if it does not exist yet.
        If Not EventLog.SourceExists("Print") Then EventLog.CreateEventSource("Print", "System")
        EventLog.WriteEntry("Print", "Document 7, Fattura owned by mario.rossi on \\PC was printed on Laser2 through port USB001.", EventLogEntryType.Information, 307)
        ' This row gets a 20 s wait. The next checks read rows from PreparaRoutine's events.
        Assert.NotNull(Record("PRT--", "User", "mario.rossi", 20))
        ' LogPrint's scan runs with the routine.
        Assert.Equal("Laser1", Record("PRT--", "User", "anna-maria")("Source"))
        Assert.Equal("Laser3", Record("PRT--", "User", "luca.bianchi")("Source"))
        ' The backdated print job must not appear, in line with the window the other scans keep.
        Assert.DoesNotContain(Records("PRT--"), Function(x) x("User") = "vecchio")
    End Sub

    <Fact>
    Public Sub Scansioni_PowerShellRdpSchedulazioni()
        Avvia()
        ' The name joins the Host Name value with the command from the 4103 message. Assert.Single
        ' counts every PWS-- row, so it also fails if the backdated Remove-Item event was taken.
        Assert.Equal("PowerShell: ConsoleHost Get-Process", Record("PWS--", "IDEvent", "4103")("Name"))
        ' The RDP 21 and task 200 rows come from Prepara's catch-up events and share the RT--
        ' prefix with Security, told apart by Category.
        Assert.Equal("rdp", Record("RT--", "IDEvent", "21")("Category"))
        Assert.Equal("Schedule", Record("RT--", "IDEvent", "200")("Category"))
        ' Only the window's records: nothing ten days old, no unlisted task id.
        Assert.Single(Records("PWS--"))
        Assert.DoesNotContain(Records("RT--"), Function(x) x("IDEvent") = "129" OrElse x("Message").Contains("Vecchio"))
    End Sub

    <Fact>
    Public Sub Routine_SpostaUltimaRoutineECercaTransfer()
        Avvia()
        ' The routine needs time to reach this log line, hence the 100 s wait.
        Assert.True(Attendi(Function() Registro("Reg").Contains("RT Tranfer not found"), 100))
        ' UltimaRoutine is compared with the empty string until the routine sets it. It is then
        ' parsed as a date and must fall 55 to 61 minutes after the moment of the check.
        Assert.True(Attendi(Function() ValvaVex.ConfigStateManager.UltimaRoutine <> "", 10))
        Assert.InRange(CDate(ValvaVex.ConfigStateManager.UltimaRoutine), DateTime.Now.AddMinutes(55), DateTime.Now.AddMinutes(61))
        Assert.Contains("Start Routine", Registro("Reg"))
    End Sub

    <Fact>
    Public Sub ScriviTRack_ScriveIlRecordDiTracciamento()
        Avvia()
        Dim f As String = Path.Combine(Cartella, "tmp", "track.xml")
        ValvaVex.Main.ScriviTRack("4688", "Process Creation", "PC", "mario", "PC", "mario", "0x1", "0x10", "cmd.exe", "c:\windows\system32\cmd.exe",
                                  "0x2", "explorer.exe", "mario", "PC", "mario", "0x1", "%%1936", New DateTime(2026, 3, 5, 14, 5, 9), "msg", "Process: Created", f)
        ' The last Item written is read back, each child decrypted with Decifra and keyed by its
        ' element name.
        Dim r = XDocument.Load(f).Root.Elements().Last().Elements().ToDictionary(Function(c) c.Name.LocalName, Function(c) Decifra(c.Value))
        Assert.Equal("c:\windows\system32\cmd.exe", r("ProcessExe"))
        ' Date must equal CStr of the same DateTime, so both sides follow the current culture's
        ' date format.
        Assert.Equal(CStr(New DateTime(2026, 3, 5, 14, 5, 9)), r("Date"))
        ' Week is expected to be the week number of the date passed in the call, 10 for that date.
        Assert.Equal("10", r("Week"))
    End Sub

    ' The records of the log's file, in order.
    Private Shared Function Leggi(log As String) As List(Of EventRecord)
        Dim ev As New List(Of EventRecord)
        ' Reads the file from its start in file-path mode. ReadEvent returns Nothing after the
        ' last record, which ends the loop.
        Dim reader As New EventLogReader(FileLog(log), PathType.FilePath)
        Dim r As EventRecord = reader.ReadEvent()
        While r IsNot Nothing
            ev.Add(r)
            r = reader.ReadEvent()
        End While
        Return ev
    End Function

    <Fact>
    Public Sub PopolaDati_CampiDaEvento()
        Avvia()
        Logon("popola", 10)
        Fallito("popola", 3)
        ' Leggi returns the whole Security file in order, so the two events just written are its
        ' last two: the type-10 4624 second to last and the 4625 last.
        Dim ev As List(Of EventRecord) = Leggi("Security")
        Dim d As New ValvaVex.LogEventData()
        d.PopolaDati(ev(ev.Count - 2))
        Assert.Equal("popola", d.UserLog)
        Assert.Equal(10, d.LogonType)
        Assert.Equal("Login: Logon", d.NomeLog)
        ' The same object is reused, and LogonType moving to 3 shows PopolaDati overwrites it on
        ' each call.
        d.PopolaDati(ev.Last())
        Assert.Equal(3, d.LogonType)
    End Sub

    <Fact>
    Public Sub LogEventData_CampiSecondoIlTracciato()
        ' This test does not call Avvia. It writes to its own Prova log and reads it back with
        ' Leggi, so the indexes below are the write order.
        Dim sa As String = "Microsoft-Windows-Security-Auditing"
        Scrivi("Prova", 4800, 0, sa, "", "S-1-5-21-1", "mario", "PC", "0x5678", "1")
        Scrivi("Prova", 4740, 0, sa, "", "bloccato", "PC", "S-1-5-21-2", "S-1-5-18", "PC$", "WORKGROUP", "0x3e7")
        Scrivi("Prova", 4778, 0, sa, "", "riconnesso", "PC", "0x9", "RDP-Tcp#1", "CLIENT", "10.0.0.9")
        Scrivi("Prova", 4724, 0, sa, "", "reimpostato", "PC", "S-1-5-21-3", "S-1-5-21-1", "mario", "PC", "0x9")
        Scrivi("Prova", 4738, 0, sa, "", "-", "cambiato", "PC", "S-1-5-21-4", "S-1-5-21-1", "mario", "PC", "0x9")
        Scrivi("Prova", 4732, 0, sa, "", "CN=membro", "S-1-5-21-5", "Administrators", "Builtin", "S-1-5-32-544", "S-1-5-21-1", "mario", "PC", "0x9")
        Scrivi("Prova", 4689, 0, sa, "", "S-1-5-21-1", "mario", "PC", "0x9", "0x0", "0x1a4", "C:\Tools\app.exe")
        Scrivi("Prova", 4656, 0, sa, "", "S-1-5-21-1", "mario", "PC", "0x9", "Security", "File", "C:\Dati\a.txt", "0x1f0", "{0}", "%%1538", "-", "0x20000", "-", "0", "0x2bc", "C:\Windows\explorer.exe")
        Dim ev As List(Of EventRecord) = Leggi("Prova")
        Dim p = Function(i As Integer, nome As String) ValvaVex.LogEventData.GetEventProperty(ev(i), nome)
        Assert.Equal({"mario", "PC", "0x5678"}, {p(0, "AccountName"), p(0, "AccountDomain"), p(0, "LogonId")})
        ' The target account sits at item 0 for 4740, 4778, 4724 and 4732 and at item 1 for 4738.
        ' GetUserLogFromEvent is expected to find it in each layout.
        Assert.Equal({"bloccato", "riconnesso", "reimpostato", "cambiato", "CN=membro"}, ev.Skip(1).Take(5).Select(Function(x) ValvaVex.LogEventData.GetUserLogFromEvent(x)))
        ' For 4689, ProcessName is expected as the full path. For 4656 only the file name is
        ' expected, explorer.exe out of C:\Windows\explorer.exe.
        Assert.Equal({"0x1a4", "C:\Tools\app.exe", "0x2bc", "explorer.exe"}, {p(6, "ProcessId"), p(6, "ProcessName"), p(7, "ProcessId"), p(7, "ProcessName")})
    End Sub

End Class
