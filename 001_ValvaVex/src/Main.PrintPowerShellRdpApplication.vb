' Reads four local Windows event sources and turns selected records into XML files. LogPrint,
' LogPowerShell and LogRDP each open a saved .evtx operational log, read it from start to end, and
' keep only chosen event ids whose creation time falls between DataRiferimento and the moment the
' scan began. Each match goes to ScriviXml, which writes into a file under tmp; that file is moved
' to out once the scan ends. ApplicationLog_OnEventRecordWritten instead handles one live record
' per call and moves its own file. All four paths share cts for cancellation, set m_run to False
' on cancellation or error, and report through ScriviTxt.
Imports System.Diagnostics.Eventing.Reader
Imports System.Text.RegularExpressions
Imports BlogEvents
Imports Blog.Localizer

Partial Public Class Main

    ''' <summary>
    ''' Scans the print-service log for ids 307 and 305 and pulls the user and printer names out of
    ''' the message text with regular expressions. The Italian or English patterns are chosen by
    ''' testing for a fixed Italian phrase. When the log file is absent the method returns at once,
    ''' creating no folders and no file.
    ''' </summary>
    Private Shared Sub LogPrint()
        Try
            Dim nomeFileLog As String = Environment.ExpandEnvironmentVariables("%SystemRoot%\System32\Winevt\Logs\Microsoft-Windows-PrintService%4Operational.evtx")
            If Not IO.File.Exists(nomeFileLog) Then
                Exit Sub
            End If

            ' The tmp and out folders are created beside the executable on each call, so the
            ' method also works on a first run. The file is built in tmp and reaches out only
            ' after the whole scan has completed.
            Dim percorsoTmp As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            If Not IO.Directory.Exists(percorsoTmp) Then IO.Directory.CreateDirectory(percorsoTmp)
            Dim percorsoOut As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not IO.Directory.Exists(percorsoOut) Then IO.Directory.CreateDirectory(percorsoOut)

            ' The tag passed to CreaNomeFile differs for each source ("PRT--" here, "PWS--",
            ' "RT--" and "RT---" in the other methods), so each source gets its own output file
            ' name.
            Dim nomeFile As String = CreaNomeFile(m_PC, "PRT--")
            Dim nomeCompletoFile As String = percorsoTmp & nomeFile


            'scrittura xml
            Using elog As New EventLogReader(nomeFileLog, PathType.FilePath)
                ' Captured once before the loop. Records created after the scan starts fail the
                ' time filter below, so a long scan cannot pick up records that are still being
                ' written.
                Dim ultimaLettura As Date = Date.Now
                Dim eventDetails As EventRecord = elog.ReadEvent
                Dim lineeUtilita As String = String.Empty
                Dim isLogin As Byte = 0

                ' ReadEvent returns Nothing at the end of the log, which ends the loop. Each
                ' record is disposed by its Using block before the next one is read.
                While eventDetails IsNot Nothing
                    Using eventDetails
                        'scrittura xml
                        Dim idEvento As String = eventDetails.Id
                        ' FormatDescription renders the message in the system language, so the
                        ' parsing below must accept both the Italian and the English wording.
                        Dim msg As String = eventDetails.FormatDescription
                        Dim patternuserid As String = String.Empty
                        Dim patternstampante As String = String.Empty
                        Dim userName As String = String.Empty
                        Dim stampante As String = String.Empty
                        ' The record id is "0" when the record has none.
                        Dim eventRecordID As String = If(eventDetails.RecordId.HasValue, eventDetails.RecordId.Value.ToString, "0")
                        Dim bScrivi As Boolean = False

                        ' Id is an integer converted to a string, so it is compared against string
                        ' literals. Any id other than 307 and 305 leaves bScrivi False, and the
                        ' record is not written.
                        If idEvento = "307" Then
                            'documento xxxx -  stampato
                            lineeUtilita = Traduzioni.Traduci("ideventi.307", m_LinguaAttiva)

                            bScrivi = True
                            If InStr(msg, "di proprietà di ") > 0 Then
                                patternuserid = "proprietà\sdi\s(\S+)\s"
                                patternstampante = "stampato\ssu\s(.*?)\sattraverso"
                                ' A pattern that does not match gives Groups(1).Value = "", not an
                                ' exception, so the field stays empty. \S+ stops at the first
                                ' whitespace. Example: "owned by user1 on \\PC was printed
                                ' on Printer1 through port" gives userName "user1" and stampante
                                ' "Printer1".
                                userName = Regex.Match(msg, patternuserid).Groups(1).Value
                                stampante = Regex.Match(msg, patternstampante).Groups(1).Value
                            Else 'inglese
                                patternuserid = "\bowned\sby\s(\S+)\s"
                                patternstampante = "printed\son\s(.*?)\sthrough"
                                userName = Regex.Match(msg, patternuserid).Groups(1).Value
                                stampante = Regex.Match(msg, patternstampante).Groups(1).Value
                            End If

                        ElseIf idEvento = "305" Then
                            'documento xxxx -  eliminato è 307 il controllo
                            lineeUtilita = Traduzioni.Traduci("ideventi.305", m_LinguaAttiva)

                            bScrivi = True
                            ' The lazy group stops at the first whitespace after "stampante" or
                            ' "printer", so only the first word of a printer name is kept. For
                            ' example, "... printer Office1 was ..." gives stampante "Office1",
                            ' and "... printer Office 1 ..." gives "Office". These records leave
                            ' userName empty.
                            If InStr(msg, "I processi nella coda di stampa") > 0 Then
                                patternstampante = "stampante\s(.*?)\s"
                                stampante = Regex.Match(msg, patternstampante).Groups(1).Value
                            Else 'inglese
                                patternstampante = "printer\s(.*?)\s"
                                stampante = Regex.Match(msg, patternstampante).Groups(1).Value
                            End If
                        End If

                        ' A record is skipped when it is older than DataRiferimento or newer than
                        ' ultimaLettura. The dates pass through ToString and CDate, so a record with
                        ' no TimeCreated throws and ends the scan.
                        If CDate(DataRiferimento) > CDate(eventDetails.TimeCreated.ToString) Or ultimaLettura < CDate(eventDetails.TimeCreated.ToString) Then
                            bScrivi = False
                        End If
                        If bScrivi Then
                            ' The parsed printer name is passed in the argument slot where
                            ' LogPowerShell passes the host name and LogRDP passes the machine
                            ' name. isLogin stays 0 in all three file scans.
                            ScriviXml(eventDetails.Id, eventDetails.TaskDisplayName, eventDetails.LevelDisplayName, stampante, m_PC, userName,
                                  eventDetails.TimeCreated.Value, eventDetails.FormatDescription, lineeUtilita, isLogin, 0, "", eventDetails.ProviderId.ToString, eventRecordID, "", -1, nomeCompletoFile)
                        End If

                        ' Cancellation is checked after each record, so a cancel request stops the
                        ' scan once the current record has been written. The file written so far
                        ' is still moved to out after the loop.
                        If cts.Token.IsCancellationRequested = True Then
                            ScriviTxt("IsCancellationRequested", "RegPrint")
                            m_run = False
                            Exit While
                        End If
                    End Using
                    ' This second check runs after the record has been disposed and before the
                    ' next read, so no new record is fetched once cancellation has been requested.
                    If cts.Token.IsCancellationRequested = True Then
                        ScriviTxt("IsCancellationRequested", "RegPrint")
                        m_run = False
                        Exit While
                    End If
                    eventDetails = elog.ReadEvent()
                End While
            End Using

            ' No file exists when no record passed the filters, so nothing is moved. File.Move
            ' throws if a file of the same name is already in out; that error ends up in the Catch
            ' below.
            If IO.File.Exists(nomeCompletoFile) Then
                IO.File.Move(nomeCompletoFile, percorsoOut & nomeFile)
            End If

        Catch ex As Exception
            ' Any error, including a date conversion failure or a reader failure, stops the scan,
            ' leaves any partial file in tmp and sets m_run to False.
            m_run = False
            ScriviTxt("LogPrint: " + ex.Message, "RegPrint")
        End Try
    End Sub

    ''' <summary>
    ''' Scans the PowerShell operational log for id 4103 and takes the host name, user, command type
    ''' and invocation from the key = value lines of the message. It uses the same folder,
    ''' time-filter, cancellation and move steps as LogPrint.
    ''' </summary>
    Private Shared Sub LogPowerShell()
        Try
            Dim nomeFileLog As String = Environment.ExpandEnvironmentVariables("%SystemRoot%\System32\Winevt\Logs\Microsoft-Windows-PowerShell%4Operational.evtx")
            If Not IO.File.Exists(nomeFileLog) Then
                Exit Sub
            End If

            Dim percorsoTmp As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            If Not IO.Directory.Exists(percorsoTmp) Then IO.Directory.CreateDirectory(percorsoTmp)
            Dim percorsoOut As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not IO.Directory.Exists(percorsoOut) Then IO.Directory.CreateDirectory(percorsoOut)

            Dim nomeFile As String = CreaNomeFile(m_PC, "PWS--")
            Dim nomeCompletoFile As String = percorsoTmp & nomeFile

            'scrittura xml
            Using elog As New EventLogReader(nomeFileLog, PathType.FilePath)
                Dim ultimaLettura As Date = Date.Now
                Dim eventDetails As EventRecord = elog.ReadEvent
                Dim lineeUtilita As String = String.Empty
                Dim isLogin As Byte = 0

                While eventDetails IsNot Nothing
                    Using eventDetails
                        'scrittura xml
                        Dim idEvento As String = eventDetails.Id
                        Dim msg As String = eventDetails.FormatDescription
                        Dim userName As String = String.Empty
                        Dim nomeHost As String = String.Empty
                        ' The RecordId.HasValue check guards against a record that has no id.
                        Dim eventRecordID As String = If(eventDetails.RecordId.HasValue, eventDetails.RecordId.Value.ToString, "0")
                        Dim commandName As String = String.Empty
                        Dim commandInvocation As String = String.Empty
                        Dim bScrivi As Boolean = False

                        ' Only id 4103 is parsed and written; every other id leaves bScrivi False.
                        If idEvento = "4103" Then ' operational log , ricerca comando da eseguire

                            bScrivi = True


                            ' The word "Contesto" in the message selects the Italian key names;
                            ' any other message is parsed with the English keys.
                            If InStr(msg, "Contesto") > 0 Then 'se italiano
                                Dim params As New Dictionary(Of String, String) From {
                                    {"Gravità", "Gravità\s=\s(.+?)\n"},
                                    {"CommandInvocation", "CommandInvocation\((.+?)\):"},
                                    {"Nome host", "Nome host\s=\s(.+?)\n"},
                                    {"Tipo comando", "Tipo comando\s=\s(.+?)\n"},
                                    {"Nome comando", "Nome comando\s=\s(.+?)\n"},
                                    {"ID host", "ID host\s=\s(.+?)\n"},
                                    {"Applicazione host", "Applicazione host\s=\s(.+?)\n"},
                                    {"Utente", "Utente\s=\s(.+?)\n"},
                                    {"Numero di sequenza", "Numero di sequenza\s=\s(.+?)$"}
                                }

                                ' Each pattern is applied on its own, and a key that is not found
                                ' yields "". Because . does not match a newline, (.+?)\n takes the
                                ' rest of the line. With CRLF line ends a trailing carriage return
                                ' is captured, and TrimEnd removes it. Example: "Host Name =
                                ' ConsoleHost\r\n" gives "ConsoleHost". The sequence-number
                                ' pattern ends in $ and so takes the end of the text instead. Each
                                ' value is also echoed to the console.
                                For Each param In params
                                    Dim paramValue As String = Regex.Match(msg, param.Value).Groups(1).Value
                                    Console.WriteLine("{0}: {1}", param.Key, paramValue)
                                    If param.Key = "Nome host" Then
                                        nomeHost = paramValue.TrimEnd
                                    ElseIf param.Key = "Utente" Then
                                        userName = paramValue.TrimEnd
                                    ElseIf param.Key = "Tipo comando" Then
                                        commandName = paramValue.TrimEnd
                                    ElseIf param.Key = "CommandInvocation" Then
                                        commandInvocation = paramValue.TrimEnd
                                    ElseIf param.Key = "Nome comando" And commandInvocation = "" Then
                                        commandInvocation = paramValue.TrimEnd
                                    ElseIf param.Key = "Numero di sequenza" Then
                                        paramValue.TrimEnd()
                                    End If
                                Next

                                ' Left truncates the invocation to 50 characters. Host
                                ' "ConsoleHost" with invocation "Get-Process" gives "PowerShell:
                                ' ConsoleHost Get-Process".
                                lineeUtilita = "PowerShell: " & nomeHost & " " & Left(commandInvocation, 50)

                                'La stringa CommandInvocation è solitamente un po' più specificativa e precisa

                            Else

                                ' The English key set mirrors the Italian one entry for entry, and
                                ' the same assignments follow.
                                Dim params As New Dictionary(Of String, String) From {
                                    {"Severity", "Severity\s=\s(.+?)\n"},
                                    {"CommandInvocation", "CommandInvocation\((.+?)\):"},
                                    {"Host Name", "Host Name\s=\s(.+?)\n"},
                                    {"Command Type", "Command Type\s=\s(.+?)\n"},
                                    {"Command Name", "Command Name\s=\s(.+?)\n"},
                                    {"Host Id", "Host Id\s=\s(.+?)\n"},
                                    {"Host Application", "Host Application\s=\s(.+?)\n"},
                                    {"User", "User\s=\s(.+?)\n"},
                                    {"Sequence Number", "Sequence Number\s=\s(.+?)$"}
                                }

                                For Each param In params
                                    Dim paramValue As String = Regex.Match(msg, param.Value).Groups(1).Value
                                    Console.WriteLine("{0}: {1}", param.Key, paramValue)
                                    If param.Key = "Host Name" Then
                                        nomeHost = paramValue.TrimEnd
                                    ElseIf param.Key = "User" Then
                                        userName = paramValue.TrimEnd
                                    ElseIf param.Key = "Command Type" Then
                                        commandName = paramValue.TrimEnd
                                    ElseIf param.Key = "CommandInvocation" Then
                                        commandInvocation = paramValue.TrimEnd
                                    ElseIf param.Key = "Command Name" And commandInvocation = "" Then
                                        commandInvocation = paramValue.TrimEnd
                                    ElseIf param.Key = "Sequence Number" Then
                                        paramValue.TrimEnd()
                                    End If
                                Next


                                lineeUtilita = "PowerShell: " & nomeHost & " " & Left(commandInvocation, 50)
                                'La stringa CommandInvocation è solitamente un po' più specificativa e precisa

                            End If

                        End If
                        ' This is the same window as in LogPrint: a record is kept only when
                        ' DataRiferimento <= TimeCreated <= the start of the scan.
                        If CDate(DataRiferimento) > CDate(eventDetails.TimeCreated.ToString) Or ultimaLettura < CDate(eventDetails.TimeCreated.ToString) Then
                            bScrivi = False
                        End If
                        If bScrivi Then
                            ' The parsed host name takes the slot where LogPrint passes the
                            ' printer. The raw FormatDescription is written along with the short
                            ' summary in lineeUtilita.
                            ScriviXml(eventDetails.Id, eventDetails.TaskDisplayName, eventDetails.LevelDisplayName, nomeHost, m_PC, userName,
                                  eventDetails.TimeCreated.Value, eventDetails.FormatDescription, lineeUtilita, isLogin, 0, "", eventDetails.ProviderId.ToString, eventRecordID, "", -1, nomeCompletoFile)
                        End If


                        If cts.Token.IsCancellationRequested = True Then
                            ScriviTxt("IsCancellationRequested", "RegPS")
                            m_run = False
                            Exit While
                        End If
                    End Using
                    If cts.Token.IsCancellationRequested = True Then
                        ScriviTxt("IsCancellationRequested", "RegPS")
                        m_run = False
                        Exit While
                    End If
                    eventDetails = elog.ReadEvent()
                End While
            End Using

            ' The move follows the same rules as in LogPrint, and on error the partial file stays
            ' in tmp.
            If IO.File.Exists(nomeCompletoFile) Then
                IO.File.Move(nomeCompletoFile, percorsoOut & nomeFile)
            End If

        Catch ex As Exception
            m_run = False
            ScriviTxt("LogPowerShell: " + ex.Message, "RegPS")
        End Try
    End Sub

    ''' <summary>
    ''' Scans the remote-desktop local session log for ids 21, 23, 24 and 25, which are labelled as
    ''' connection, logoff, disconnection and reconnection through the translation keys. It uses the
    ''' same folders, time window and final move as the other scans but parses no message text.
    ''' </summary>
    Private Shared Sub LogRDP()

        Try
            Dim nomeFileLog As String = Environment.ExpandEnvironmentVariables("%SystemRoot%\System32\Winevt\Logs\Microsoft-Windows-TerminalServices-LocalSessionManager%4Operational.evtx")
            If Not IO.File.Exists(nomeFileLog) Then
                Exit Sub
            End If

            Dim percorsoTmp As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            If Not IO.Directory.Exists(percorsoTmp) Then IO.Directory.CreateDirectory(percorsoTmp)
            Dim percorsoOut As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not IO.Directory.Exists(percorsoOut) Then IO.Directory.CreateDirectory(percorsoOut)

            Dim nomeFile As String = CreaNomeFile(m_PC, "RT--")
            Dim nomeCompletoFile As String = percorsoTmp & nomeFile


            'scrittura xml
            Using elog As New EventLogReader(nomeFileLog, PathType.FilePath)
                Dim ultimaLettura As Date = Date.Now
                Dim eventDetails As EventRecord = elog.ReadEvent
                Dim lineeUtilita As String = String.Empty
                Dim isLogin As Byte = 0

                While eventDetails IsNot Nothing
                    Using eventDetails
                        'scrittura xml
                        Dim idEvento As String = eventDetails.Id
                        Dim bScrivi As Boolean = False


                        ' Each recognised id only selects a translated label; all other ids are
                        ' skipped.
                        If idEvento = "25" Then
                            'Riconnessione ad una sessione RDP 25
                            lineeUtilita = Traduzioni.Traduci("log.rdp.reconn", m_LinguaAttiva)
                            bScrivi = True
                        ElseIf idEvento = "24" Then
                            'Disconnessione da sessione RDP 24
                            lineeUtilita = Traduzioni.Traduci("log.rdp.disconn", m_LinguaAttiva)
                            bScrivi = True
                        ElseIf idEvento = "21" Then
                            'Connessione ad una sessione RDP 21
                            lineeUtilita = Traduzioni.Traduci("log.rdp.conn", m_LinguaAttiva)
                            bScrivi = True
                        ElseIf idEvento = "23" Then
                            'Disconnessione (logoff) da sessione RDP 23
                            lineeUtilita = Traduzioni.Traduci("log.rdp.logoff", m_LinguaAttiva)
                            bScrivi = True
                        End If

                        Dim eventRecordID As String = eventDetails.RecordId.ToString
                        If CDate(DataRiferimento) > CDate(eventDetails.TimeCreated.ToString) Or ultimaLettura < CDate(eventDetails.TimeCreated.ToString) Then
                            bScrivi = False
                        End If
                        If bScrivi Then
                            ' The task name is the fixed "rdp". The record's MachineName and
                            ' ProviderName go in the slots where LogPrint passes the printer and
                            ' the user name.
                            ScriviXml(eventDetails.Id, "rdp", eventDetails.LevelDisplayName, eventDetails.MachineName, m_PC, eventDetails.ProviderName,
                                  eventDetails.TimeCreated.Value, eventDetails.FormatDescription, lineeUtilita, isLogin, 0, "", eventDetails.ProviderId.ToString, eventRecordID, "", -1, nomeCompletoFile)
                        End If

                        If cts.Token.IsCancellationRequested = True Then
                            ScriviTxt("IsCancellationRequested", "RegRDP")
                            m_run = False
                            Exit While
                        End If
                    End Using
                    ' This scan has only the cancellation check inside the Using block; once that
                    ' Exit While has run, no next record is read.
                    eventDetails = elog.ReadEvent()
                End While
            End Using

            If IO.File.Exists(nomeCompletoFile) Then
                IO.File.Move(nomeCompletoFile, percorsoOut & nomeFile)
            End If

        Catch ex As Exception
            m_run = False
            ScriviTxt("LogRDP: " + ex.Message, "RegRDP")
        End Try
    End Sub

    ' Windows Application Logs
    Public Shared Sub ApplicationLog_OnEventRecordWritten(sender As Object, e As EventRecordWrittenEventArgs)

        ' Handles one live record per call. A null record is ignored, and nothing is written or
        ' logged for it.
        If e.EventRecord IsNot Nothing Then
            Try
                Dim eventRecord As EventRecord = e.EventRecord

                ' Cancellation is checked both before and after the record is processed, and
                ' either check sets m_run to False.
                If cts.IsCancellationRequested = True Then
                    ScriviTxt("IsCancellationRequested", "RegApplication")
                    m_run = False
                    Exit Sub
                End If
                Dim idEvento As String = eventRecord.Id
                ' The string id is converted to a number for this comparison, so records with id 0
                ' are skipped.
                If idEvento > 0 Then

                    Dim msg As String = eventRecord.FormatDescription

                    Dim userName As String = Nothing
                    If eventRecord.UserId IsNot Nothing Then
                        userName = eventRecord.UserId.Value
                    Else
                        userName = "Unknown"
                    End If

                    Dim categ As String = eventRecord.LevelDisplayName
                    Dim origine As String = eventRecord.ProviderName
                    Dim level As Integer = eventRecord.Level
                    Dim tStampEvento As Date = eventRecord.TimeCreated
                    Dim TimeMilli As String = String.Empty
                    Dim machineName As String = eventRecord.MachineName
                    Dim desclog As String = eventRecord.LevelDisplayName
                    Dim IdAccesso As String
                    Dim guidAccesso As String
                    Dim nomeWs As String
                    Dim bScrivi As Boolean = False
                    Dim m As String = String.Empty
                    ' Removing the spaces and tabs and lowercasing turns labels such as "Logon
                    ' ID:\t\t0x3E7" into "logonid:0x3e7", so one key covers any spacing. Every key
                    ' searched below is therefore written without spaces and in lower case.
                    If msg <> String.Empty Then
                        m = msg.Replace(" ", "").Replace(vbTab, "")
                        m = LCase(m)
                    End If

                    IdAccesso = ""
                    guidAccesso = ""
                    nomeWs = ""

                    ' Each field tries its keys in order: the Italian key, then the English one,
                    ' and for the workstation several network-address keys. The first non-empty
                    ' result wins.
                    If IdAccesso = "" Then
                        IdAccesso = CercaInMessaggio(m, "idaccesso:", ":")
                    End If
                    If IdAccesso = "" Then
                        IdAccesso = CercaInMessaggio(m, "logonid:", ":")
                    End If
                    If guidAccesso = "" Then
                        guidAccesso = CercaInMessaggio(m, "guidaccesso:", ":")
                    End If
                    If guidAccesso = "" Then
                        guidAccesso = CercaInMessaggio(m, "logonguid:", ":")
                    End If

                    If nomeWs = "" Then
                        nomeWs = CercaInMessaggio(m, "workstationname:", ":").TrimEnd()
                    End If
                    If nomeWs = "" Then
                        nomeWs = CercaInMessaggio(m, "nomeworkstation:", ":").TrimEnd()
                    End If
                    ' A workstation value of "-" is cleared, so the search moves on to the
                    ' network-address keys.
                    If nomeWs = "-" Then
                        nomeWs = ""
                    End If
                    ' The address keys are searched on the compacted, lowercased text like the
                    ' other fields.
                    If nomeWs = "" Then
                        nomeWs = CercaInMessaggio(m, "sourcenetworkaddress:", ":")
                    End If
                    If nomeWs = "" Then
                        nomeWs = CercaInMessaggio(m, "sourcenetwork:", ":")
                    End If
                    If nomeWs = "" Then
                        nomeWs = CercaInMessaggio(m, "indirizzoretediorigine:", ":")
                    End If
                    If nomeWs = "" Then
                        nomeWs = CercaInMessaggio(m, "indirizzodirete:", ":")
                    End If


                    ' The milliseconds are kept separately because the
                    ' CDate(tStampEvento.ToString) round trip at the ScriviXml call drops them. A
                    ' record without TimeCreated fails at the conversion of tStampEvento above,
                    ' and the error goes to the Catch.
                    TimeMilli = tStampEvento.Millisecond.ToString
                    Dim s_PC As String = My.Computer.Name
                    Dim percorsoTmp As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                    If Not IO.Directory.Exists(percorsoTmp) Then IO.Directory.CreateDirectory(percorsoTmp)
                    Dim percorsoOut As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
                    If Not IO.Directory.Exists(percorsoOut) Then IO.Directory.CreateDirectory(percorsoOut)
                    ' Every accepted record gets its own file built from My.Computer.Name and the
                    ' tag "RT---", and the file is moved at the end of this call.
                    Dim nomeFile As String = CreaNomeFile(s_PC, "RT---")
                    Dim nomeCompletoFile As String = percorsoTmp & nomeFile

                    ' Only the last of these three assignments decides bScrivi. CercaEccezioni
                    ' receives the result of IsLoginEvent as its last argument.
                    bScrivi = TransEvents.CercaNomeLog(msg, categ, 1, idEvento.ToString, -1)
                    bScrivi = IsLoginEvent(idEvento)
                    bScrivi = TransEvents.CercaEccezioni(idEvento, userName, 0, categ, msg, bScrivi)

                    Dim eventdesc As String = GetEventDescription(idEvento)

                    ' For this provider, ids 1, 2 and 3 are renamed with a CHR prefix and always
                    ' written. The client name is looked up with Italian and English keys in the
                    ' compacted text.
                    If origine.ToLower = "chromoting" Then
                        Select Case idEvento
                            Case "1"
                                idEvento = "CHR1"
                                bScrivi = True

                                userName = CercaInMessaggio(m, "clientconnesso:", ":")
                                If userName = "" Then
                                    userName = CercaInMessaggio(m, "clientconnected:", ":")
                                End If
                                ' When no client name is found, Exit Select skips GetStringa and
                                ' the record is written with an empty userName.
                                If userName = "" Then
                                    Exit Select
                                End If

                                userName = GetStringa(userName, "/")

                            Case "2"
                                idEvento = "CHR2"
                                bScrivi = True

                                userName = CercaInMessaggio(m, "clientscollegato:", ":")
                                If userName = "" Then
                                    userName = CercaInMessaggio(m, "clientdisconnected:", ":")
                                End If
                                If userName = "" Then
                                    Exit Select
                                End If

                                userName = GetStringa(userName, "/")

                            Case "3"
                                idEvento = "CHR3"
                                bScrivi = True

                                userName = CercaInMessaggio(m, "accessonegatoperclient:", ":")
                                If userName = "" Then
                                    userName = CercaInMessaggio(m, "accessdeniedforclient:", ":")
                                End If
                                ' For id 3 the record is written even when no client name is
                                ' found; GetStringa runs only on a non-empty value.
                                If userName <> "" Then
                                    userName = GetStringa(userName, "/")
                                End If
                        End Select
                    End If

                    ' Only the first line of the message is inspected. The first state word found
                    ' at a position greater than 0 sets stato and takes the trimmed text before it
                    ' as the user. Example: "tech1 Connected to session" gives userName "tech1"
                    ' and stato "Connected". A state word at position 0 is ignored.
                    If origine.ToLower = "screenconnect" Then
                        Dim riga1 As String = msg.Split(New String() {Environment.NewLine}, StringSplitOptions.None)(0)
                        Dim status() As String = {"Connected", "Disconnected", "Reconnected"}
                        Dim stato As String = ""
                        For Each state In status
                            Dim index As Integer = riga1.IndexOf(state)
                            If (index > 0) Then
                                stato = state
                                userName = riga1.Substring(0, index).Trim
                                Exit For
                            End If
                        Next

                        ' Ids 100, 101 and 102 get an SCC prefix and are always written, with
                        ' desclog replaced by the state word. An empty user falls back to the
                        ' fixed provider name.
                        Select Case idEvento
                            Case "100"
                                'Client Connected to Session
                                idEvento = "SCC100"
                                bScrivi = True
                                desclog = stato
                                If userName.TrimEnd = "" Then userName = "ScreenConnect"
                            Case "101"
                                'Client Disconnected from Session
                                idEvento = "SCC101"
                                bScrivi = True
                                desclog = stato
                                If userName.TrimEnd = "" Then userName = "ScreenConnect"
                            Case "102"
                                'Client Reconnected to Session
                                idEvento = "SCC102"
                                bScrivi = True
                                desclog = stato
                                If userName.TrimEnd = "" Then userName = "ScreenConnect"

                        End Select
                    End If

                    'non dichiarato da eset
                    If idEvento = "642" And desclog = "Application" Then
                        bScrivi = False
                    End If

                    'messaggio origine log sconosciuta
                    If idEvento = "1102" And userName = "%2" Then
                        bScrivi = False
                    End If

                    'messaggio origine log sconosciuta in windows server 2022
                    If idEvento = "258" Then
                        ' Id 258 is dropped when its level name is Information in Italian, English
                        ' or Spanish.
                        If {"Informazioni", "Information", "Información"}.Contains(categ) Then
                            bScrivi = False
                        End If
                    End If

                    'messaggio like bsod
                    If idEvento = "1001" AndAlso level = 4 Then
                        categ = "Windows Error Reporting"
                        eventdesc = Traduzioni.Traduci("bsod.appcrash.nomelog", m_LinguaAttiva)

                        Dim valore As String = InterpretaAppCrash(e.EventRecord)

                        If valore <> "" Then
                            msg = valore & Environment.NewLine & "Msg = " & msg
                            bScrivi = True
                            desclog = "Application"
                            idEvento = "AC1001"

                        Else
                            bScrivi = False
                        End If

                    End If

                    ' After a successful first block idEvento is "AC1001", so this block does not
                    ' run. It runs for levels up to 3, and runs again for a level 4 record whose
                    ' first attempt returned "". Example: level 2 with text "X" gives msg "X" &
                    ' NewLine & "Msg = " & msg.
                    If idEvento = "1001" AndAlso level <= 4 Then
                        categ = "Windows Error Reporting"
                        eventdesc = Traduzioni.Traduci("bsod.appcrash.nomelog", m_LinguaAttiva)
                        Dim valore As String = InterpretaAppCrash(eventRecord)
                        If Not String.IsNullOrEmpty(valore) Then
                            msg = valore & Environment.NewLine & "Msg = " & msg

                            bScrivi = True
                            desclog = "Application"
                            idEvento = "AC1001"

                        Else
                            bScrivi = False
                        End If
                    End If

                    ' Only written records reach ScriviXml, so isLogin is always 1 there.
                    Dim isLogin As Byte = If(bScrivi, 1, 0)

                    If bScrivi Then
                        ' IdAccesso and TimeMilli take the slots that the file scans fill with
                        ' ProviderId and the record id.
                        ScriviXml(idEvento, categ, desclog, origine, machineName, userName,
                          CDate(tStampEvento.ToString), msg, eventdesc, isLogin, 0, "", IdAccesso, TimeMilli, "", -1, nomeCompletoFile)

                        If IO.File.Exists(nomeCompletoFile) Then

                            ' File.Move fails when the target exists, so an existing out file is
                            ' overwritten by Copy with overwrite and the tmp copy is deleted.
                            If Not IO.File.Exists(percorsoOut & nomeFile) Then
                                IO.File.Move(nomeCompletoFile, percorsoOut & nomeFile)
                            Else        ' Handle cases where file has already uploaded.
                                IO.File.Copy(nomeCompletoFile, percorsoOut & nomeFile, True)
                                IO.File.Delete(nomeCompletoFile)
                            End If
                        End If
                    End If
                End If

                If cts.IsCancellationRequested = True Then
                    ScriviTxt("IsCancellationRequested", "RegApplication")
                    m_run = False
                    Exit Sub
                End If

            Catch ex As Exception
                ' An error in one record sets m_run to False and is logged with the RegApplication
                ' tag; the exception does not leave the handler.
                m_run = False
                ScriviTxt("Errore ApplicationLog_OnEventRecordWritten: " & ex.Message, "RegApplication")

            End Try
        End If

    End Sub

End Class
