' Collects scheduled-task and remote-desktop activity on this machine and writes each event
' through ScriviXml into an XML file. The file is built in the tmp folder under the application
' base directory and then moved to the out folder. LogScheduled reads the Task Scheduler
' operational event log. RemoteApplication runs a fixed series of collectors, three of which parse
' text logs found in user profiles or at paths returned by the VerificaPath helpers. After a text
' log is read, it is copied to a timestamped name and the original is deleted, so the next run
' sees only new lines. Each routine with a Try clears the shared m_run flag when it fails, and the
' text-log readers also clear it when Globals.cts reports cancellation.
Imports Blog.Localizer
Imports System.Diagnostics.Eventing
Imports System.Diagnostics.Eventing.Reader
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Kjs.AppLife.Update.Controller
Imports Microsoft.Win32.TaskScheduler
Imports System.ServiceProcess

Partial Public Class Main

    Public Shared client As TcpComm.Client
    ''' <summary>
    ''' Lower date bound used by LogScheduled, which parses it again for every record it reads.
    ''' </summary>
    Private Shared DataRiferimento As String

    ''' <summary>
    ''' Reads the Task Scheduler operational log file record by record and keeps five event IDs:
    ''' 200, 201, 202, 106 and 141. Each kept record becomes one XML entry in a single tmp file, and
    ''' that file is moved to out only after the whole log has been read.
    ''' </summary>
    Private Shared Sub LogScheduled()
        Try
            'https://www.directsec.co.uk/index.php/2017/03/13/event-logs/
            Dim eventlogName As String = "%SystemRoot%\System32\Winevt\Logs\Microsoft-Windows-TaskScheduler%4Operational.evtx"

            'creo la cartella temporanea per i file creati
            Dim TempFolder As String = AppDomain.CurrentDomain.BaseDirectory + "\tmp\"
            ' Created here because the XML for this routine is written under tmp before the move.
            If Not Directory.Exists(TempFolder) Then
                Directory.CreateDirectory(TempFolder)
            End If
            'creo la cartella di uscita
            Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory + "\out\"
            If Not Directory.Exists(Folder) Then
                Directory.CreateDirectory(Folder)
            End If
            'creo i percorsi completi
            Dim fileNome As String = CreaNomeFile(Globals.m_PC, "RT--")
            Dim pathCompletoTemp As String = TempFolder & fileNome
            'leggo il log
            Using log As New EventLogReader(eventlogName, PathType.FilePath)
                ' Taken once before the loop, so any record the scheduler appends while the log is
                ' being read falls after this moment and is dropped by the date check.
                Dim DataInizioLettura As Date = Date.Now()
                Dim elr As EventRecord = log.ReadEvent()
                Dim myevent As String = String.Empty
                ' Passed to ScriviXml unchanged, so every scheduled-task entry carries 0 in that
                ' argument.
                Dim isLogin As Byte = 0
                Dim sca As Boolean = False
                ' Loop through the records in the event log.
                Do While (Not (elr) Is Nothing)
                    ' Each record is disposed as soon as it has been handled, before the next one
                    ' is read.
                    Using (elr)
                        Dim id As String = CStr(elr.Id)
                        ' The ID is compared as text, so only these five exact values set sca. Any
                        ' other ID clears it, and the record is skipped.
                        Select Case id
                            Case ("200")
                                ' The event text is looked up in the active language. It is
                                ' overwritten on every matching record and left stale on records
                                ' that are skipped.
                                myevent = Traduzioni.Traduci("log.schedule.start", Globals.m_LinguaAttiva)
                                sca = True
                            Case ("201")
                                myevent = Traduzioni.Traduci("log.schedule.complete", Globals.m_LinguaAttiva)
                                sca = True
                            Case ("202")
                                myevent = Traduzioni.Traduci("log.schedule.fail", Globals.m_LinguaAttiva)
                                sca = True
                            Case ("106")
                                myevent = Traduzioni.Traduci("log.schedule.create", Globals.m_LinguaAttiva)
                                sca = True
                            Case ("141")
                                myevent = Traduzioni.Traduci("log.schedule.delete", Globals.m_LinguaAttiva)
                                sca = True
                            Case Else
                                sca = False
                        End Select
                        ' The record's own log sequence number is used as the entry's record ID,
                        ' unlike the text-log readers, which use the current millisecond.
                        Dim eventRecordID As String = elr.RecordId.ToString
                        ' A record is dropped when it is before DataRiferimento or after the moment
                        ' reading began. DataRiferimento must be exactly yyyy-MM-dd, otherwise
                        ' ParseExact throws and the outer Catch ends the whole read. A
                        ' record with no TimeCreated makes the comparison Nothing, which If treats as
                        ' False.
                        If Date.ParseExact(DataRiferimento, "yyyy-MM-dd", CultureInfo.InvariantCulture) > elr.TimeCreated Or DataInizioLettura < elr.TimeCreated Then
                            sca = False
                        End If
                        If sca Then
                            ' The record's level name, machine, provider name and provider GUID
                            ' are passed straight to ScriviXml, with the translated event text as
                            ' the description label.
                            ScriviXml(CStr(elr.Id), "Schedule", elr.LevelDisplayName, elr.MachineName, Globals.m_PC, elr.ProviderName, elr.TimeCreated.Value, elr.FormatDescription, myevent, isLogin, 0, "", elr.ProviderId.ToString(), eventRecordID, "", -1, pathCompletoTemp)
                        End If
                    End Using
                    ' ReadEvent returns Nothing at the end of the log, which ends the loop.
                    elr = log.ReadEvent()
                Loop
            End Using

            ' No file exists when no record passed the filters, so nothing is moved in that case.
            If File.Exists(pathCompletoTemp) Then
                ' File.Move throws when the target already exists. The Catch below then logs the
                ' message and leaves the file in tmp.
                File.Move(pathCompletoTemp, Folder & fileNome)
            End If

        Catch ex As Exception
            ' Any failure, including a malformed DataRiferimento, ends the read and clears m_run.
            ' Entries already written stay in tmp.
            m_run = False
            Globals.ScriviTxt("LogScheduled " & ex.Message, "RegScheduler")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the collectors in this fixed order. The three readers in this file catch their own
    ''' exceptions, so a failure in one of them does not stop the calls after it.
    ''' </summary>
    Private Shared Sub RemoteApplication()
        CaricaSupremo()
        CaricaTeamViewer()
        PrendiTeamViewerServer()
        PrendiIperius()
        PrendiSplashTopServer()
        PrendiSplashTopClient()
        PrendiAnyDesk()
    End Sub

    Private Shared Sub PrendiAnyDesk()
        Try


            ' Each subfolder of this path is treated as a user profile. When the path is missing,
            ' nothing is read and the service is not touched.
            Dim path As String = "C:\users\"
            ' The parts are not zero-padded: 9:05:03.007 gives "RT--9537.xml", so different times
            ' can give the same name. The move below then overwrites the file already in out.
            Dim fileOutput As String = "RT--" & Date.Now.Hour & Date.Now.Minute & Date.Now.Second & Date.Now.Millisecond & ".xml"
            ' The tmp folder is only referenced here, not created; the XML is written there and
            ' moved to out after the loop.
            Dim pathCartella As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            'devo spegnere anydesk prima di prendere il log e poi farlo ripartire a fine scrittura del log
            Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory + "\out\"
            If Not Directory.Exists(Folder) Then
                Directory.CreateDirectory(Folder)
            End If
            Dim pathcompleto = pathCartella & fileOutput
            If Directory.Exists(path) Then
                ' The service is stopped once for the whole scan and restarted once after all
                ' profiles are handled.
                Globals.StopService("AnyDesk")
                Dim cartelleUtente As String() = Directory.GetDirectories(path)
                For Each cartellaUtente As String In cartelleUtente
                    'File list
                    Dim path_log As String = cartellaUtente & "\appdata\roaming\anydesk\ad.trace"
                    If File.Exists(path_log) Then
                        ' copio il file per leggerlo anche mentre anydesk è acceso
                        File.Copy(path_log, path_log & ".txt", True)

                        Using sr As StreamReader = New StreamReader(path_log & ".txt")
                            While Not sr.EndOfStream

                                Dim row As String = sr.ReadLine().TrimStart()
                                If row <> "" Then
                                    ' A limit of eight gives at most eight parts, so words(7)
                                    ' keeps the rest of the line, spaces included. A non-empty
                                    ' line with fewer than eight parts throws on the indexing
                                    ' below, and the outer Catch ends the whole method.
                                    Dim words As String() = row.Split(New [Char]() {" "c}, 8)
                                    Dim Livello As String = words(0)
                                    ' The date is rebuilt from the second and third parts and
                                    ' later converted with CDate, which parses in the current
                                    ' culture.
                                    Dim DataEvento As String = words(1) & " " & words(2)
                                    Dim IP1 As String = words(3)
                                    Dim IP2 As String = words(4)
                                    Dim IP3 As String = words(5)
                                    Dim IP4 As String = words(6)
                                    Dim descrizione As String = words(7)
                                    Dim IpAnyDeskClient As String = String.Empty
                                    Dim IPAnyDeskRemote As String = String.Empty
                                    Dim myevent = String.Empty
                                    Dim LogonDesc = String.Empty
                                    If descrizione.Contains("Incoming session request") Then
                                        ' Tracing a description such as "Incoming session request:
                                        ' Name (1234)": splitting on ":" gives " Name (1234)" as
                                        ' the second part. Splitting that on the brackets with
                                        ' empty entries removed gives " Name " and "1234". The
                                        ' first of these, trimmed, becomes the client value.
                                        Dim words2 As String() = descrizione.Split(New [Char]() {":"c})
                                        Dim words1 As String() = words2(1).Split(New [Char]() {"("c, ")"c}, StringSplitOptions.RemoveEmptyEntries)
                                        IpAnyDeskClient = words1(0).Trim
                                        Dim IPAnyDeskClient1 As String = words1(1).Trim
                                        myevent = "Y101"
                                        LogonDesc = "Login AnyDesk Client"
                                    ElseIf descrizione.Contains("Sending a connection request for address") Then
                                        'comando terminato in remote verso il cliente: primo aditional server connection failed for AnyDesk ID
                                        Dim words1 As String() = descrizione.Split(New [Char]() {" "c})
                                        ' The last space-separated word of the description is
                                        ' taken as the remote value.
                                        IPAnyDeskRemote = words1(words1.Length - 1).Trim
                                        myevent = "Y102"
                                        LogonDesc = "Login AnyDesk Remote"
                                    ElseIf descrizione.Contains("Stopping to monitor client") Then
                                        'comando terminato in remote verso il cliente: Stopping to monitor client (4389521560) mode 'OPEN' ....
                                        Dim words1 As String() = descrizione.Split(New [Char]() {" "c})
                                        IPAnyDeskRemote = words1(words1.Length - 1).Trim
                                        myevent = "Y103"
                                        LogonDesc = "Logout AnyDesk Remote"
                                    ElseIf descrizione.Contains("Backend is shutting down.") Then
                                        'comando terminato in client lato cliente
                                        myevent = "Y104"
                                        LogonDesc = "Logout AnyDesk Client"
                                    End If
                                    ' Only the four phrases above set myevent, so every other line
                                    ' is skipped. When a description holds more than one phrase,
                                    ' the order of the ElseIf chain decides which event is
                                    ' written.
                                    If myevent <> "" Then
                                        ' The remote value, the client value and the description
                                        ' are passed here; at most one of the two values is
                                        ' non-empty for any given line.
                                        ScriviXml(myevent, "AnyDesk", "8", IPAnyDeskRemote, Globals.m_PC, IpAnyDeskClient, CDate(DataEvento), descrizione, LogonDesc, 1, 0, "", "", CStr(0), "", -1, pathcompleto)
                                    End If
                                End If

                                'Ferma il server quando ricevo una notifica di cancellazione
                                If Globals.cts.Token.IsCancellationRequested Then
                                    Globals.ScriviTxt("IsCancellationRequested", "RegRemote")
                                    m_run = False
                                    Exit For
                                End If
                            End While
                        End Using
                        Try
                            ' The timestamp parts are not zero-padded and include seconds, so two
                            ' runs in the same second give the same suffix.
                            Dim AppendoFile As String = Date.Now.Day & Date.Now.Month & Date.Now.Year & Date.Now.Hour & Date.Now.Minute & Date.Now.Second
                            ' This copy does not overwrite, so an existing target throws. The
                            ' inner Catch then logs the error and keeps the original trace.
                            File.Copy(path_log, path_log & "_" & AppendoFile)
                            ' The trace is deleted only after its archived copy is confirmed, so a
                            ' failed copy never loses log lines.
                            If File.Exists(path_log & "_" & AppendoFile) Then
                                File.Delete(path_log)
                            End If
                        Catch ex As Exception
                            Globals.ScriviTxt(ex.Message & " Routine=PrendiAnyDesk", "RegRemote")
                        End Try

                        ' The working copy is removed whether or not the archive step succeeded.
                        File.Delete(path_log & ".txt")
                    End If
                Next
                ' The output of all profiles is written in tmp and moved to out once, after the
                ' loop.
                If File.Exists(pathcompleto) Then
                    ' When the name is already taken in out, the file there is overwritten by copy
                    ' and the tmp file is deleted; otherwise it is moved.
                    If Not File.Exists(Folder & fileOutput) Then
                        File.Move(pathcompleto, Folder & fileOutput)
                    Else
                        File.Copy(pathcompleto, Folder & fileOutput, True)
                        File.Delete(pathcompleto)
                    End If
                End If
                ' Reached only when nothing above threw. Every failure goes to the outer Catch,
                ' which skips this call.
                Globals.StartService("AnyDesk")
            End If
        Catch ex As Exception
            m_run = False
            Globals.ScriviTxt(Traduzioni.Traduci("tasktv.scrivilogex.errore", Globals.m_LinguaAttiva) & ex.Message & " Routine=PrendiAnyDesk", "RegRemote")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the client log returned by VerificaPathSplashTopClient line by line. It builds a
    ''' timestamp from each line and writes ST1 for the three connect phrases and ST2 for the two
    ''' close phrases. It then moves the XML to out and archives the log under an Archivio folder
    ''' beside it.
    ''' </summary>
    Private Shared Sub PrendiSplashTopClient()
        Try
            ' An empty string from the helper means no log to read, and the method then does
            ' nothing beyond creating out.
            Dim percorsoLog As String = VerificaPathSplashTopClient(Environment.MachineName)
            ' Never assigned in this method, so every client entry is written with an empty
            ' connection ID and an empty remote address.
            Dim IdConnessione As String = String.Empty
            Dim IPRemoto As String = String.Empty
            ' Built the same unpadded way as in PrendiAnyDesk, so two runs can produce the same
            ' name; the move below handles that by overwriting.
            Dim fileOutput As String = "RT--" & Date.Now.Hour & Date.Now.Minute & Date.Now.Second & Date.Now.Millisecond & ".xml"
            Dim pathCartella As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory + "\out\"
            If Not Directory.Exists(Folder) Then
                Directory.CreateDirectory(Folder)
            End If
            Dim pathcompleto = pathCartella & fileOutput

            If percorsoLog <> "" Then
                If File.Exists(percorsoLog) Then
                    ' The field type is set to fixed width, but only ReadLine is used, so every
                    ' line is taken whole with no field splitting.
                    Using Reader As New FileIO.TextFieldParser(percorsoLog)
                        Reader.TextFieldType = FileIO.FieldType.FixedWidth
                        Dim DataEvento As String
                        Dim fileparser As String = ""

                        While (Not Reader.EndOfData)
                            Try
                                Dim currentRow As String = Reader.ReadLine()


                                fileparser = Globals.GetStringa(currentRow, "[")
                                fileparser = fileparser.TrimEnd()
                                '***************************************
                                '  DEFINISCO LA DATA DELL'EVENTO
                                '***************************************
                                fileparser = Globals.GetStringaLeft(fileparser, ">")
                                ' The year comes from the file's last write time, not from the
                                ' line itself, so every line gets the year in which the file was
                                ' last written.
                                Dim Anno As String = CStr(File.GetLastWriteTime(percorsoLog).Year)
                                Dim Mese As String = Globals.GetStringa(fileparser, " ")
                                Mese = ConvertiMese(Mese)

                                ' The day is cut from the first seven characters, and the time
                                ' from the last twelve characters up to the value GetStringa
                                ' returns for ".". The parts are joined as year-month-day time,
                                ' which CDate must be able to parse or the outer Catch ends the
                                ' read.
                                Dim giorno As String = Left(fileparser, 7).TrimEnd
                                giorno = Globals.GetStringaLeft(giorno, " ")
                                Dim ora As String = Right(fileparser, 12)
                                ora = Globals.GetStringa(ora, ".")
                                DataEvento = Anno & "-" & Mese & "-" & giorno & " " & ora

                                ' The text after the timestamp prefix is what the phrase checks
                                ' below search and what is written as the description.
                                fileparser = Globals.GetStringaLeft(currentRow, ">").TrimStart()

                                Dim scrive As Boolean = False
                                Dim operazione As Byte = 0
                                ' These checks are independent Ifs, so a line matching several
                                ' phrases takes the operazione of the last match. A close phrase
                                ' (2) therefore wins over a connect phrase (1).
                                If InStr(fileparser, "starting auth") > 0 Then
                                    scrive = True
                                    operazione = 1
                                End If
                                If InStr(fileparser, "Session connected") > 0 Then
                                    scrive = True
                                    operazione = 1
                                End If
                                If InStr(fileparser, "can connect") > 0 Then
                                    scrive = True
                                    operazione = 1
                                End If
                                If InStr(fileparser, "Session UI closed") > 0 Then
                                    scrive = True
                                    operazione = 2
                                End If
                                If InStr(fileparser, "CLIENT_DISCONNECT_CLOSE") > 0 Then
                                    scrive = True
                                    operazione = 2
                                End If

                                ' The current millisecond stands in as the record ID, so IDs
                                ' repeat across entries.
                                Dim eventRecordID = Date.Now.Millisecond.ToString
                                If scrive Then
                                    If operazione = 0 Then
                                        ScriviXml("ST0", "SplashTop", "8", IPRemoto, Globals.m_PC, IdConnessione, CDate(DataEvento), fileparser, "Login: SplashTop Client", 1, 0, "", IdConnessione, eventRecordID, "", -1, pathcompleto)
                                    ElseIf operazione = 1 Then
                                        ScriviXml("ST1", "SplashTop", "8", IPRemoto, Globals.m_PC, IdConnessione, CDate(DataEvento), fileparser, "Login: SplashTop Client", 1, 0, "", IdConnessione, eventRecordID, "", -1, pathcompleto)
                                    ElseIf operazione = 2 Then
                                        ScriviXml("ST2", "SplashTop", "8", IPRemoto, Globals.m_PC, IdConnessione, CDate(DataEvento), fileparser, "Logoff: SplashTop Client", 1, 0, "", IdConnessione, eventRecordID, "", -1, pathcompleto)
                                    End If
                                End If

                                'Ferma il server quando ricevo una notifica di cancellazione
                                If Globals.cts.Token.IsCancellationRequested Then
                                    Globals.ScriviTxt("IsCancellationRequested", "RegRemote")
                                    m_run = False
                                    Exit While
                                End If
                            Catch ex As FileIO.MalformedLineException
                                Globals.ScriviTxt("Err SplashTop: " & ex.Message, "RegRemote")
                            End Try
                        End While
                        Reader.Close()
                        ' sposto il file creato dalla temporanea alla output
                        If File.Exists(pathcompleto) Then
                            If Not File.Exists(Folder & fileOutput) Then
                                File.Move(pathcompleto, Folder & fileOutput)
                            Else
                                File.Copy(pathcompleto, Folder & fileOutput, True)
                                File.Delete(pathcompleto)
                            End If
                        End If
                    End Using
                    ' qui il file è stato chiuso quindi si puo spostare
                    'sposto il file processato nella cartella di Archivio
                    Try
                        ' On cancellation the log is left in place, so lines not yet read are
                        ' picked up on the next run.
                        If Globals.cts.Token.IsCancellationRequested Then Exit Try
                        Dim AppendoFile As String = Date.Now.Day & Date.Now.Month & Date.Now.Year & Date.Now.Hour & Date.Now.Minute & Date.Now.Second
                        Dim PathArchivio = Globals.GetStringa(percorsoLog, ".")
                        ' Ten characters are cut from the end of the GetStringa result before
                        ' "Archivio\" is appended. The server routine cuts five, so each count is
                        ' tied to its own log path.
                        PathArchivio = Left(PathArchivio, PathArchivio.Length - 10) & "Archivio\"
                        If Not Directory.Exists(PathArchivio) Then
                            Directory.CreateDirectory(PathArchivio)
                        End If
                        Dim FileName As String = Globals.GetStringaLeft(percorsoLog, "\")
                        ' This copy overwrites an existing archive of the same name, unlike the
                        ' archive copy in PrendiAnyDesk.
                        File.Copy(percorsoLog, PathArchivio & "\" & FileName & "_" & AppendoFile, True)
                        If File.Exists(PathArchivio & "\" & FileName & "_" & AppendoFile) Then
                            ' The log is deleted only once the archived copy exists, so the next
                            ' run starts from an empty or new file.
                            File.Delete(percorsoLog)
                        End If
                    Catch ex As Exception
                        Globals.ScriviTxt(Traduzioni.Traduci("tasktv.scrivilogex.errore", Globals.m_LinguaAttiva) & ex.Message, "RegRemote")
                    End Try

                End If
            End If

        Catch ex As Exception
            Globals.ScriviTxt(Traduzioni.Traduci("tasktv.scrivilogex.errore", Globals.m_LinguaAttiva) & ex.Message, "RegRemote")
            m_run = False
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as PrendiSplashTopClient but on the server log from VerificaPathSplashTopServer,
    ''' with a different timestamp layout and phrases. Connection ID and remote address are also
    ''' taken from the lines.
    ''' </summary>
    Private Shared Sub PrendiSplashTopServer()
        Try
            Dim percorsoLog As String = VerificaPathSplashTopServer(Environment.MachineName)
            ' Declared outside the loop, so once a "disp name" line sets it, every later entry in
            ' the same file carries it until another such line replaces it. IPRemoto below behaves
            ' the same way.
            Dim IdConnessione As String = String.Empty
            Dim IPRemoto As String = String.Empty
            Dim fileOutput As String = "RT--" & Date.Now.Hour & Date.Now.Minute & Date.Now.Second & Date.Now.Millisecond & ".xml"
            Dim pathCartella As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory + "\out\"
            If Not Directory.Exists(Folder) Then
                Directory.CreateDirectory(Folder)
            End If
            Dim pathcompleto = pathCartella & fileOutput

            If percorsoLog <> "" Then
                If File.Exists(percorsoLog) Then
                    Using Reader As New FileIO.TextFieldParser(percorsoLog)
                        Reader.TextFieldType = FileIO.FieldType.FixedWidth
                        Dim DataEvento As String
                        Dim fileparser As String = ""

                        While (Not Reader.EndOfData)
                            Try
                                Dim currentRow As String = Reader.ReadLine()

                                fileparser = Globals.GetStringa(currentRow, "[")
                                fileparser = fileparser.TrimEnd()
                                '***************************************
                                '  DEFINISCO LA DATA DELL'EVENTO
                                '***************************************
                                Dim ora As String = Globals.GetStringaLeft(fileparser, ">")
                                Dim Anno As String = CStr(File.GetLastWriteTime(percorsoLog).Year)
                                Dim Mese As String = Globals.GetStringa(ora, " ")
                                Mese = ConvertiMese(Mese)

                                ' The day is taken from the last eleven characters and the time
                                ' from the last eight characters of the timestamp prefix.
                                Dim giorno As String = Right(ora, 11)
                                giorno = Globals.GetStringa(giorno, " ")
                                ora = Right(ora, 8)
                                DataEvento = Anno & "-" & Mese & "-" & giorno & " " & ora

                                fileparser = Globals.GetStringaLeft(currentRow, ">").TrimStart()

                                Dim scrive As Boolean = False
                                Dim operazione As Byte = 0
                                If InStr(fileparser, "disp name") > 0 Then
                                    ' The connection ID is the value GetStringaLeft returns for "
                                    ' " on this line, with leading spaces removed.
                                    IdConnessione = Globals.GetStringaLeft(fileparser, " ").TrimStart
                                    scrive = True
                                    operazione = 1
                                End If
                                If InStr(fileparser, "client connect") > 0 Then
                                    ' The last four characters are dropped before the same split
                                    ' on " " extracts the remote address.
                                    IPRemoto = Left(fileparser, fileparser.Length - 4)
                                    IPRemoto = Globals.GetStringaLeft(IPRemoto, " ")
                                    scrive = True
                                    operazione = 1
                                End If
                                If InStr(fileparser, "can connect") > 0 Then
                                    scrive = True
                                    operazione = 1
                                End If

                                ' As in the client routine, later matches override earlier ones,
                                ' so a line holding both a connect phrase and a close phrase is
                                ' written as ST2.
                                If InStr(fileparser, "Stop Begin") > 0 Then
                                    scrive = True
                                    operazione = 2
                                End If
                                If InStr(fileparser, "ManagerStart Out") > 0 Then
                                    scrive = True
                                    operazione = 2
                                End If

                                Dim eventRecordID = Date.Now.Millisecond.ToString
                                If scrive Then
                                    If operazione = 0 Then
                                        ScriviXml("ST0", "SplashTop", "8", IPRemoto, Globals.m_PC, IdConnessione, CDate(DataEvento), fileparser, "Login: SplashTop", 1, 0, "", IdConnessione, eventRecordID, "", -1, pathcompleto)
                                    ElseIf operazione = 1 Then
                                        ScriviXml("ST1", "SplashTop", "8", IPRemoto, Globals.m_PC, IdConnessione, CDate(DataEvento), fileparser, "Login: SplashTop", 1, 0, "", IdConnessione, eventRecordID, "", -1, pathcompleto)
                                    ElseIf operazione = 2 Then
                                        ScriviXml("ST2", "SplashTop", "8", IPRemoto, Globals.m_PC, IdConnessione, CDate(DataEvento), fileparser, "Logoff: SplashTop", 1, 0, "", IdConnessione, eventRecordID, "", -1, pathcompleto)
                                    End If
                                End If

                                'Ferma il server quando ricevo una notifica di cancellazione
                                If Globals.cts.Token.IsCancellationRequested Then
                                    Globals.ScriviTxt("IsCancellationRequested", "RegRemote")
                                    m_run = False
                                    Exit While
                                End If
                            Catch ex As FileIO.MalformedLineException
                                Globals.ScriviTxt("Err SplashTop: " & ex.Message, "RegRemote")
                            End Try
                        End While
                        Reader.Close()

                        ' sposto il file creato dalla temporanea alla output
                        If File.Exists(pathcompleto) Then
                            If Not File.Exists(Folder & fileOutput) Then
                                File.Move(pathcompleto, Folder & fileOutput)
                            Else
                                File.Copy(pathcompleto, Folder & fileOutput, True)
                                File.Delete(pathcompleto)
                            End If
                        End If
                    End Using
                    ' qui il file è stato chiuso quindi si puo spostare
                    'sposto il file processato nella cartella di Archivio
                    Try
                        If Globals.cts.Token.IsCancellationRequested Then Exit Try
                        Dim AppendoFile As String = Date.Now.Day & Date.Now.Month & Date.Now.Year & Date.Now.Hour & Date.Now.Minute & Date.Now.Second
                        Dim PathArchivio = Globals.GetStringa(percorsoLog, ".")
                        ' Five characters are trimmed here, against ten in the client routine,
                        ' before "Archivio\" is appended.
                        PathArchivio = Left(PathArchivio, PathArchivio.Length - 5) & "Archivio\"
                        If Not Directory.Exists(PathArchivio) Then
                            Directory.CreateDirectory(PathArchivio)
                        End If
                        Dim FileName As String = Globals.GetStringaLeft(percorsoLog, "\")
                        File.Copy(percorsoLog, PathArchivio & "\" & FileName & "_" & AppendoFile, True)
                        If File.Exists(PathArchivio & "\" & FileName & "_" & AppendoFile) Then
                            File.Delete(percorsoLog)
                        End If
                    Catch ex As Exception
                        Globals.ScriviTxt(Traduzioni.Traduci("tasktv.scrivilogex.errore", Globals.m_LinguaAttiva) & ex.Message, "RegRemote")
                    End Try
                End If
            End If

        Catch ex As Exception
            ' Clears m_run on any failure outside the per-line and archive handlers. Entries
            ' already written may remain in tmp.
            m_run = False
            Globals.ScriviTxt(Traduzioni.Traduci("tasktv.scrivilogex.errore", Globals.m_LinguaAttiva) & ex.Message, "RegRemote")
        End Try
    End Sub
End Class
