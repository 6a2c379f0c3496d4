#Region "Option"

Option Explicit On
Option Strict On

Imports System.Diagnostics.Eventing.Reader
Imports System.IO
Imports System.Management
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Diagnostics
Imports System.Threading
Imports Microsoft.Win32.TaskScheduler
Imports System.Globalization
Imports Microsoft.Win32
Imports System.Runtime.InteropServices.ComTypes
Imports System.Timers
Imports BlogEvents
Imports Blog.Localizer


#End Region

Partial Public Class Main
    ''' <summary>
    ''' WithEvents lets OnEventBatchTimeout attach through Handles. Elapsed is raised on a
    ''' thread-pool thread.
    ''' </summary>
    Private Shared WithEvents EventTimer As Timers.Timer
#Region "Variabili"
    Private Shared currentFilename As String
    ' Buffer per XML
    Private Shared bufferEventi As List(Of LogEventData)
    ''' <summary>
    ''' This lock guards bufferEventi, and currentFilename while a batch is written and renamed.
    ''' </summary>
    Private Shared bufferLock As Object

#End Region

#Region "Log Security"
    Private Shared Sub LogSecurity()
        Try
            ' Configura la query per sottoscrivere al log di Sicurezza
            Dim eventLogQuery As New EventLogQuery("Security", PathType.LogName)
            ' Imposta il watcher per ricevere notifiche di nuovi eventi
            eventWatcher = New EventLogWatcher(eventLogQuery)
            ' The watcher raises this callback on a thread-pool thread, not the UI thread.
            AddHandler eventWatcher.EventRecordWritten, AddressOf SecurityLog_OnEventRecordWritten
            ' Avvia la sorveglianza
            eventWatcher.Enabled = True
            ScriviTxt("Start Security con EventLogWatcher", "RegSecurity")
        Catch ex As Exception
            ' Clearing m_run signals that monitoring did not start.
            m_run = False
            ScriviTxt("Errore LogSecurity: " & ex.Message, "RegSecurity")
        End Try
    End Sub

#End Region

#Region "Log System"
    Private Shared Sub LogSystem()
        Try
            ' Configura la query per sottoscrivere al log di Sistema
            Dim eventLogQuery As New EventLogQuery("System", PathType.LogName)
            ' Imposta il watcher per ricevere notifiche di nuovi eventi
            eventWatcher = New EventLogWatcher(eventLogQuery)
            AddHandler eventWatcher.EventRecordWritten, AddressOf SystemLog_OnEventRecordWritten
            ' Avvia la sorveglianza
            eventWatcher.Enabled = True
            ScriviTxt("Start System con EventLogWatcher", "RegSystem")
        Catch ex As Exception
            m_run = False
            ScriviTxt("Errore LogSystem: " & ex.Message, "RegSystem")
        End Try
    End Sub


    Private Shared Function RicreaNomeFile() As String
        Dim currentPCName As String
        Dim tmppath As String
        Dim NomeFile As String
        Dim RetVal As String
        Try
            currentPCName = My.Computer.Name
            tmppath = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            If Not IO.Directory.Exists(tmppath) Then
                IO.Directory.CreateDirectory(tmppath)
            End If

            NomeFile = CreaNomeFile(currentPCName, "RT--")
            RetVal = tmppath & NomeFile
        Catch ex As Exception
            ScriviTxt("RicreaNomeFile: " & ex.Message, "Reg")
        End Try
        ' If creating the folder or the name fails, the error is logged and Nothing is returned.
        Return RetVal
    End Function

    ' ======================== ================================================================= ========================
    ' |
    ' |                   Recupero Eventi Real Time, Security, formattazioni e invio al server pronti
    ' |
    ' ======================== ================================================================= ========================
    Private Shared Sub SecurityLog_OnEventRecordWritten(ByVal sender As Object, ByVal e As EventRecordWrittenEventArgs)
        Try
            Dim ExeName As String
            ' A watcher callback can carry no record, so there is nothing to read.
            If e.EventRecord Is Nothing Then Return
            Dim logEvent As New LogEventData With {
                .EventRecord = e.EventRecord,
                .IdEvento = e.EventRecord.Id.ToString(),
                .DataOra = e.EventRecord.TimeCreated.Value,
                .PC = If(e.EventRecord.MachineName, ""),
                .Message = If(e.EventRecord.FormatDescription(), ""),
                .UserLog = If(LogEventData.GetUserLogFromEvent(e.EventRecord), ""),
                .Tipo = If(e.EventRecord.LevelDisplayName, ""),
                .TaskCategory = If(OttieniCategoriaAttivita(CStr(e.EventRecord.Task.Value), e.EventRecord.LevelDisplayName), ""),
                .CorrelationId = If(e.EventRecord.ActivityId.ToString(), "N/A"),
                .LogonType = LogEventData.GetLogonTypeFromEvent(e.EventRecord),
                .IsTracking = (e.EventRecord.Id = 4688) Or (e.EventRecord.Id = 4689),
                .Origine = If(e.EventRecord.ProviderName, "-"),
                .NomeLog = If(GetEventDescription(CStr(e.EventRecord.Id)), ""),
                .OrigineDominio = LogEventData.GetEventProperty(e.EventRecord, "AccountDomain"),
                .OrigineAccount = LogEventData.GetEventProperty(e.EventRecord, "AccountName"),
                .IdAccesso = LogEventData.GetEventProperty(e.EventRecord, "LogonId"),
                .ProcessoId = LogEventData.GetEventProperty(e.EventRecord, "ProcessId"),
                .ProcessoNome = LogEventData.GetEventProperty(e.EventRecord, "ProcessName"),
                .TargetUtente = LogEventData.GetEventProperty(e.EventRecord, "TargetUserName"),
                .TargetDominio = LogEventData.GetEventProperty(e.EventRecord, "TargetDomainName"),
                .TargetAccount = LogEventData.GetEventProperty(e.EventRecord, "TargetAccount"),
                .TargetID = LogEventData.GetEventProperty(e.EventRecord, "TargetLogonId"),
                .RecordId = If(e.EventRecord.RecordId Is Nothing, "0", e.EventRecord.RecordId.Value.ToString()),
                .Filename = currentFilename
                }

            ' Controlla se il token è stato cancellato
            If Globals.cts.Token.IsCancellationRequested Then
                ScriviTxt("IsCancellationRequested", "RegSecurity")
                m_run = False
                Return
            End If


            Dim ScriviSuXML As Boolean = False
            ' This is the lower-cased message with spaces and tabs removed, the form
            ' CercaEccezioni expects.
            Dim msgLower = LCase(logEvent.Message.Replace(" ", "").Replace(vbTab, ""))
            ' The Count checks keep events with fewer properties from throwing. In that case
            ' Origine keeps the provider name.
            If (logEvent.IdEvento = "4625") AndAlso e.EventRecord.Properties.Count > 19 Then
                logEvent.Origine = e.EventRecord.Properties(19).Value?.ToString()
            ElseIf (logEvent.IdEvento = "4624") AndAlso e.EventRecord.Properties.Count > 18 Then
                logEvent.Origine = e.EventRecord.Properties(18).Value?.ToString()
            End If
            ' From here on the order of steps decides the result. Each later rule overrides the
            ' earlier ones, and the process and user-name exclusions near the end override
            ' everything, including forced True values.
            ScriviSuXML = IsLoginEvent(logEvent.IdEvento)

            '' Gestione LogonType 3 (network logon) per ridurre rumore
            If (logEvent.IdEvento = "4624" Or logEvent.IdEvento = "4634") AndAlso
                   (logEvent.LogonType = 3 Or logEvent.LogonType = 4 Or logEvent.LogonType = 5 Or logEvent.LogonType = 6 Or logEvent.LogonType = 8) Then
                ScriviSuXML = False 'Improbabile ci sia Cliente RT Diretto
            End If

            '' Scrive su Xml in caso di eventi da bloccare o forzare Flag su XML
            ScriviSuXML = TransEvents.CercaEccezioni(logEvent.IdEvento, logEvent.UserLog, 0, logEvent.TaskCategory, msgLower, ScriviSuXML)
            If (logEvent.IdEvento = "4634") And
               (logEvent.LogonType = 3) Then
                ScriviSuXML = False
            End If

            If (logEvent.IdEvento = "4625") And (InStr(logEvent.Message, "86400") > 0) Then
                ScriviSuXML = False
                ' Timeout de solución: tiempo de inactividad: 0x15180 (86400s)
            End If

            If logEvent.IdEvento = "4719" Then
                ' System audit policy was changed.
                ScriviSuXML = True
            End If
            If logEvent.IdEvento = "4648" Then
                ' A logon was attempted using explicit credentials
                ScriviSuXML = ScriviSuXML
            End If
            If logEvent.IdEvento = "4740" Then
                ' Account is locked out.
                ScriviSuXML = ScriviSuXML

            End If


            'Direttamente vasi in Security Exceptions
            If logEvent.IdEvento = "1102" And logEvent.UserLog = "%2" Then '(1102)(The audit log was cleared)
                ScriviSuXML = False
            End If
            If logEvent.IdEvento = "4659" Then '(4659) (A handle to an object was requested with intent to delete)
                ScriviSuXML = True
            End If
            If logEvent.IdEvento = "4740" Then '(4740) (A user account was locked out)
                ScriviSuXML = True
            End If
            If logEvent.IdEvento = "4647" Then '(4647) (User initiated logoff)
                ScriviSuXML = True
            End If

            If logEvent.IdEvento = "4663" Or
                logEvent.IdEvento = "4656" Or
                logEvent.IdEvento = "4670" Or
                logEvent.IdEvento = "4659" Then

                ' Object must have SACL setup to be audited. Setup in local file / folder security
                ' Object Server: Security Source
                ' Object Type:   Kind of object accessed
                ' Object Name:   Path to object accessed
                ' Handle ID:     Handle to Object accessed  (Linking to Event 4626)
                ' Process ID:    Process ID requesting access. (Associate with 4688)
                ' Process Name:  Process Name
                ' Resource Attributes: Used with Dynamic Access Control rules
                Dim FolderPrefix As String
                logEvent.TaskCategory = "File System"
                logEvent.NomeLog = "Login: File Access"

                FolderPrefix = ""
                Dim objectName = ""
                Dim accessMask = ""

                Try
                    If e.EventRecord.Properties.Count > 6 Then
                        FolderPrefix = e.EventRecord.Properties(6).Value()?.ToString()
                    End If
                    ' A 4656 holds the process at 15 and the access list at 9.
                    If e.EventRecord.Properties.Count > If(logEvent.IdEvento = "4656", 15, 11) Then
                        objectName = e.EventRecord.Properties(If(logEvent.IdEvento = "4656", 15, 11)).Value()?.ToString()
                    End If
                    If e.EventRecord.Properties.Count > If(logEvent.IdEvento = "4656", 9, 8) Then
                        accessMask = e.EventRecord.Properties(If(logEvent.IdEvento = "4656", 9, 8)).Value()?.ToString().TrimEnd()
                    End If

                Catch ex As Exception
                    ' Only FolderPrefix is reset. objectName and accessMask keep whatever was read
                    ' before the failure.
                    FolderPrefix = ""
                    ScriviTxt("Error Properties(6): " & ex.Message, "Reg")
                End Try

                If FolderPrefix <> "" Then
                    logEvent.Origine = FolderPrefix
                End If

                ' Se objectName non è vuoto
                ' Implementato per evento file Access
                If objectName <> "" Then
                    logEvent.ProcessoNome = objectName
                End If

                ' This is a case-sensitive substring test on the raw value, so the category and
                ' name set above are replaced only for that prefix.
                If FolderPrefix.Contains("\Device\HarddiskVolume") Then
                    logEvent.TaskCategory = "Removable Storage"
                    logEvent.NomeLog = "Login: Removable Access"
                End If

                ' Verifica se la cartella è nella lista
                ' Check if  the path is in the folder list
                If cartelleList.Count > 0 Then
                    ' The match is a case-insensitive substring on the folder value, so an entry
                    ' matches any path that contains it. An empty list keeps every file-access
                    ' event, and this replaces any earlier decision.
                    ScriviSuXML = cartelleList.Any(Function(cartella) FolderPrefix.ToLower().Contains(cartella.ToLower()))
                Else
                    ScriviSuXML = True
                End If

                ' Elimina eventi 4663 relativi lettura denominazione ad es, C:\Windows
                If (logEvent.IdEvento = "4663") And
                    (FolderPrefix <> "") And
                    (accessMask = "%%1538") And
                    (InStr(objectName.ToLower(), "explorer.exe") > 0) Then
                    ScriviSuXML = False
                End If

                ' Elimina eventi 4663 relativi lettura denominazione ad es, C:\Windows
                If (logEvent.IdEvento = "4663") And
                    (FolderPrefix <> "") And
                    (accessMask = "%%4416") And
                    (InStr(objectName.ToLower(), "explorer.exe") > 0) Then
                    ScriviSuXML = False
                End If

                ' Elimina eventi 4656 relativi lettura denominazione ad es, C:\Windows
                If (logEvent.IdEvento = "4656") And
                    (FolderPrefix <> "") And
                    (accessMask = "%%1538") And
                    (InStr(objectName.ToLower(), "explorer.exe") > 0) Then
                    ScriviSuXML = False
                End If

                '' Non scrive UserLog che terminano con $
                If Right(logEvent.UserLog, 1) = "$" Then
                    ScriviSuXML = False
                End If

                If logEvent.UserLog.ToUpper() = "SYSTEM" Then
                    ScriviSuXML = False
                End If
            End If

            ' For device events only the three listed classes are kept, and the device name is cut
            ' to at most 50 characters. Every other 6416 is dropped, whatever was decided earlier.
            If logEvent.IdEvento = "6416" Then
                Dim devName As String = String.Empty
                Dim devDesc As String = GetPropertySafe(e.EventRecord.Properties, 7)

                If devDesc = "USB" Or devDesc = "DiskDrive" Or devDesc = "SmartCardReader" Then
                    ScriviSuXML = True
                    devName = GetPropertySafe(e.EventRecord.Properties, 5)

                    ' salva i riferimenti nella struttura evento.
                    logEvent.Origine = Left(devName, 50)
                    logEvent.Tipo = devDesc
                Else
                    ScriviSuXML = False
                End If
            End If

            ' Eliminazione eventi relativi a file di sistema

            ExeName = logEvent.ProcessoNome
            If Not String.IsNullOrWhiteSpace(ExeName) Then
                ' Only the file name is compared, lower-cased, so a path in any folder matches.
                ExeName = Path.GetFileName(ExeName).ToLower()
            End If
            If ExeName = "dfsrs.exe" OrElse ExeName = "dfsr.exe" OrElse ExeName = "winreupdateinstaller.exe" Then
                ScriviSuXML = False
            End If

            '' Elimina processi dalla lista in Processi 
            'always exclude this process 
            If processiList.Any(Function(processo) ExeName.Contains(processo.ToLower())) Then
                ScriviSuXML = False
            End If

            ' Pulizia UserLog da Nome Gruppi Dwm
            '-------------------------------------
            If logEvent.UserLog <> String.Empty Then
                ' The match is a case-insensitive substring. Clearing UserLog here leaves the
                ' following check running on an empty string, which cannot match.
                If InStr(logEvent.UserLog.ToLower, "dwm") > 0 Then
                    ScriviSuXML = False
                    logEvent.UserLog = String.Empty
                End If
                If InStr(logEvent.UserLog.ToLower, "umfd") > 0 Then
                    ScriviSuXML = False
                    logEvent.UserLog = String.Empty
                End If
            End If

            ' Scrittura thread-safe nel buffer
            SyncLock bufferLock
                ' The lock serialises this handler with the timer flush, because both read and
                ' change bufferEventi and currentFilename. A batch is written as soon as it
                ' reaches 200 events, while the lock is still held.
                If ScriviSuXML Then
                    bufferEventi.Add(logEvent)
                    If bufferEventi.Count >= 200 Then FlushBuffer()

                    ' Reset timer per evento quiet window
                    EventTimer.Stop()
                    EventTimer.Start()
                End If
            End SyncLock
        Catch ex As Exception
            ScriviTxt("Errore in SecurityLog_OnEventRecordWritten: " & ex.Message, "RegSecurity")
        End Try
    End Sub
    ' Flush del timer
    Private Shared Sub OnEventBatchTimeout(source As Object, e As ElapsedEventArgs) Handles EventTimer.Elapsed
        ' This fires on a thread-pool thread and takes the same lock as the Security handler
        ' before flushing whatever is left.
        SyncLock bufferLock
            If bufferEventi.Count > 0 Then FlushBuffer()
        End SyncLock
    End Sub

    ' Scrittura XML batch
    Private Shared Sub FlushBuffer()
        ' Callers must hold bufferLock. Flushing an empty buffer returns before any file is
        ' created or moved.
        If bufferEventi.Count = 0 Then Exit Sub

        Try
            Dim currentFile = currentFilename

            ' Crea file nuova se non esiste
            If Not IO.File.Exists(currentFile) Then IniziaXml(currentFile)

            ' Scrive tutti gli eventi del buffer correnti
            For Each logEvent In bufferEventi
                Try
                    Dim dataOra As Date = logEvent.DataOra
                    ' The date fields stay 0 if reading them fails.
                    Dim mese As Integer = 0, anno As Integer = 0, settimana As Integer = 0, giorno As Integer = 0
                    Try
                        mese = dataOra.Month
                        anno = dataOra.Year
                        ' Week numbers count from the first day of the year, with weeks starting
                        ' on Monday. If 1 January is a Sunday, that day alone is week 1 and Monday
                        ' 2 January starts week 2.
                        settimana = CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dataOra, CalendarWeekRule.FirstDay, DayOfWeek.Monday)
                        giorno = dataOra.Day
                    Catch ex As Exception
                    End Try

                    ' Istruzione per verifica contenuto in LogonType
                    ' --------------------------------------------------------------------------------------------
                    Try
                        Dim numero As Integer = 0
                        ' A LogonType that does not parse as an integer is set to 0, and the event
                        ' is then skipped, not written.
                        If Integer.TryParse(logEvent.LogonType.ToString, numero) = False Then
                            logEvent.LogonType = 0
                            Continue For
                        End If
                    Catch ex As Exception
                        logEvent.LogonType = 0
                    End Try


                    ' Crea su file xml se esistente
                    VaieCripta(
                        logEvent.IdEvento,
                        logEvent.TaskCategory,
                        logEvent.Tipo,
                        logEvent.Origine,
                        logEvent.PC,
                        logEvent.UserLog,
                        dataOra.ToString("yyyy-MM-dd HH:mm:ss"),
                        logEvent.Message,
                        logEvent.NomeLog,
                        "1",
                        "0",
                        "",
                        IfNull(logEvent.IdAccesso, ""),
                        mese, anno, settimana, giorno, logEvent.RecordId,
                        IfNull(logEvent.CorrelationId, "N/A"),
                        logEvent.LogonType, currentFile)
                Catch exInner As Exception
                    ' Evita exceptions di loop
                    ScriviTxt($"Errore in evento IdEvento={logEvent.IdEvento} - Categoria={logEvent.TaskCategory} Tipo={logEvent.Tipo} Origine={logEvent.Origine} PC={logEvent.PC} User={logEvent.UserLog} NomeLog={logEvent.NomeLog} IdAccesso={logEvent.IdAccesso} RecordId={logEvent.RecordId} CorrelationId={logEvent.CorrelationId} Tipo={logEvent.LogonType}", "RegSecurity")
                    ScriviTxt("Errore in file:" & currentFile & " Dettagli: " & exInner.Message, "RegSecurity")
                End Try
            Next

            'sposta il File in out
            Dim StringFileout = AppDomain.CurrentDomain.BaseDirectory & "\out\" & Path.GetFileName(currentFile)
            If IO.File.Exists(StringFileout) Then
                ' The destination name is already taken, so it is overwritten by a copy and the
                ' temporary file is removed with retries (3 attempts, 500 as passed).
                File.Copy(currentFile, StringFileout, True)
                DeleteFileWithRetry(currentFile, 3, 500)
            Else
                ' Sposta il file solo se non esiste
                File.Move(currentFile, StringFileout)
            End If

            ' Svuota il buffer dopo la scrittura
            bufferEventi.Clear()

            ' Genera nuovo nome file per il prossimo batch
            currentFilename = RicreaNomeFile()
        Catch ex As Exception
            ScriviTxt("FlushBuffer XML batch: " & ex.Message, "RegSecurity")
        End Try
    End Sub
    '------------- FUNZIONE MODIFICATA
    'Gestore Eventi Event Log di Sistema.Recupero e Scrittura su Xml dell'evento
    '---------------------------------------------------------------------------
    Public Shared Sub SystemLog_OnEventRecordWritten(ByVal sender As Object, ByVal e As EventRecordWrittenEventArgs)
        If e.EventRecord IsNot Nothing Then
            Try
                Dim eventRecord As EventRecord = e.EventRecord

                '' Controlla se il token è stato cancellato
                If Globals.cts.IsCancellationRequested Then
                    ScriviTxt("IsCancellationRequested", "RegSystem")
                    m_run = False
                    Return
                End If

                ' Estrai le informazioni necessarie dall'evento
                Dim messaggio As String = eventRecord.FormatDescription
                Dim utente As String = LogEventData.GetUserLogFromEvent(eventRecord)
                Dim categoria As String = CStr(eventRecord.Task.Value)
                Dim nomeLogAttivita As String = eventRecord.LevelDisplayName
                Dim origine As String = eventRecord.ProviderName
                Dim IDevento As String = CStr(eventRecord.Id)
                Dim DataEora As DateTime = eventRecord.TimeCreated.Value
                Dim pc As String = eventRecord.MachineName
                Dim livEvento As Byte = eventRecord.Level.Value

                Dim milliSecond = DataEora.Millisecond.ToString()

                Dim currentPCName = My.Computer.Name
                Dim tmppath As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                If Not IO.Directory.Exists(tmppath) Then
                    IO.Directory.CreateDirectory(tmppath)
                End If
                Dim xmlPath As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
                If Not IO.Directory.Exists(xmlPath) Then
                    IO.Directory.CreateDirectory(xmlPath)
                End If

                'Inverto tmppath con xmlpath
                Dim NomeFile As String = CreaNomeFile(currentPCName, "RT--")
                ' This local shadows the shared currentFilename. Every System event gets its own
                ' freshly named file and never touches the Security batch file or bufferEventi.
                Dim currentFilename As String = tmppath & NomeFile

                ' Controlla se il token è stato cancellato
                If Globals.cts.Token.IsCancellationRequested Then
                    ScriviTxt("IsCancellationRequested", "RegSystem")
                    m_run = False
                    Return
                End If

                Dim desclog As String = nomeLogAttivita
                Dim categ As String = OttieniCategoriaAttivita(categoria, desclog)
                Dim ScriviSuXML As Boolean = IsLoginEvent(IDevento)
                Dim descEvento As String = GetEventDescription(IDevento)

                ' These provider IDs are always dropped.
                If IDevento = "98" Or IDevento = "112" Or IDevento = "94" Or IDevento = "111" Or IDevento = "110" Then
                    ' Evento rimosso per antimalware
                    ScriviSuXML = False
                End If

                ' Elimina manualmente gli eventi 19/20 essendo connessioni inutili
                If IDevento = "20" Or IDevento = "19" Then
                    ' Level 2 is Error in the Windows event levels, so only failing 19/20 events
                    ' are kept.
                    If eventRecord.Level = 2 Then ScriviSuXML = True Else ScriviSuXML = False
                End If

                ' - Evento 1001 gestito separatamente per bug screen dovuto a sistemi vecchi
                If IDevento = "1001" Then
                    ' Only Error-level 1001 events are treated as crashes. Any other 1001 is
                    ' dropped.
                    If livEvento = 2 Then
                        '-- se evento BSOD caricare i parametri specifici per effettuare log correttamente
                        '-- Lancio il trattamento solo se trattasi di evento BSOD in caso contrario segue il normale
                        'iter di work
                        ' Estrai il primo numero reale dal messaggio BSOD
                        Dim listaProp As IList(Of Object) = eventRecord.Properties.Select(Function(p) p.Value).ToList()
                        Dim bugCheckCodeHex As String = listaProp(0)?.ToString()
                        ' Missing second or third properties become "N/D".
                        Dim dumpFile As String = If(listaProp.Count > 1, listaProp(1)?.ToString(), "N/D")
                        Dim crashGUID As String = If(listaProp.Count > 2, listaProp(2)?.ToString(), "N/D")

                        ' Traduzione in testo umano
                        Dim bugType As String = InterpretaBugcheck(bugCheckCodeHex)

                        ' Messaggio arricchito
                        messaggio = $"BSOD - {bugType}" & Environment.NewLine &
                                    $"Dump file: {dumpFile}" & Environment.NewLine &
                                    $"Crash GUID: {crashGUID}" & Environment.NewLine & Environment.NewLine &
                                    $"Msg = {messaggio}"

                        categ = "Windows Error Reporting"
                        descEvento = Traduzioni.Traduci("bsod.wincrash.nomelog", Globals.m_LinguaAttiva)
                        desclog = "System"
                        ' The ID is rewritten so crash records stay distinct from ordinary 1001
                        ' events downstream.
                        IDevento = "BS1001"
                        ScriviSuXML = True
                    Else
                        ScriviSuXML = False
                    End If
                    '-------------------------------------------------------------------
                    '--    Fine trattamento aggiuto per evento BSOD 
                End If

                ' Scrive su Xml 
                If ScriviSuXML Then
                    ' CDate(DataEora.ToString()) round-trips through a culture-formatted string,
                    ' which drops the fraction of a second, so the milliseconds go separately as
                    ' milliSecond. ScriviSuXML is always True here, so CByte(-ScriviSuXML) is 1.
                    ScriviXml(IDevento, categ, desclog, origine, pc, utente, CDate(DataEora.ToString()), messaggio, descEvento, CByte(-CInt(ScriviSuXML)), 0, "", "", milliSecond, "", -1, currentFilename)

                    'sposta il File in out
                    Dim StringFileout = xmlPath & NomeFile
                    ' Each System event file is moved to out at once. An existing name is
                    ' overwritten by copy and delete, as in FlushBuffer.
                    If IO.File.Exists(currentFilename) Then
                        If Not IO.File.Exists(StringFileout) Then
                            ' Sposta il file solo se non esiste
                            File.Move(currentFilename, StringFileout)
                        Else
                            File.Copy(currentFilename, StringFileout, True)
                            DeleteFileWithRetry(currentFilename, 3, 500)
                        End If
                    End If

                End If
                ' Controlla se cancellare Threads: Application Log, Process Monitor, System Log, Reg Monitor, Task Monitor

                If Globals.cts.IsCancellationRequested Then
                    ScriviTxt("IsCancellationRequested", "RegSystem")
                    m_run = False
                End If

            Catch ex As Exception
                ' Any failure while handling a System event clears m_run.
                m_run = False
                ScriviTxt("Errore SystemLog_OnEventRecordWritten: " & ex.Message, "RegSystem")
            End Try
        End If
    End Sub


#End Region

End Class
