' ProcessaEvento reads one event record, pulls ids, user, workstation, process and logon fields
' from its properties or from its flattened message text, and runs a chain of filter rules to set
' AllowRegisters. Kept events become LogEventData entries in the shared bufferEventi, guarded by
' bufferLock, which is flushed at 200 entries; EventTimer is restarted on each addition. ScriviXml
' splits a date into formatted text, month, year, week and day, and passes them to VaieCripta.
' VaieCripta appends one LogItem of encrypted values to an XML file, creating the file first when
' it is missing. DeserializeBase64ToBookmark rebuilds an EventBookmark from base64 through a
' binder that accepts no other type.
Imports System.Diagnostics.Eventing.Reader
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Threading
Imports System.Timers
Imports System.Xml
Imports Microsoft.Win32
Imports TcpComm

Partial Public Class Main



    ''' <summary>
    ''' Only EventLogRecord instances are handled; any other record returns at once. Every exception
    ''' inside is caught and written under "Reg", so a bad record is dropped and the caller never
    ''' sees the failure. Tipo is the log name and is compared with "security" ignoring case.
    ''' </summary>
    Private Shared Sub ProcessaEvento(eventInstance As Eventing.Reader.EventRecord, Tipo As String)
        Try

            Dim eventoLog = TryCast(eventInstance, EventLogRecord)
            If eventoLog Is Nothing Then
                Return
            End If

            ' The record id is tried through the base record first and then through the cast
            ' record; a null or a failure gives 0. A zero left here is replaced further down by
            ' the creation time's milliseconds.
            Dim recId As Long = 0L
            Try
                recId = CLng(IfNull(eventInstance.RecordId, 0))
            Catch
                recId = 0L
            End Try
            If recId = 0 Then
                Try
                    recId = CLng(IfNull(eventoLog.RecordId, 0))
                Catch
                    recId = 0L
                End Try
            End If
            Dim pcName = IfNull(eventoLog.MachineName, "")
            Dim message As String = String.Empty
            Try
                ' The message falls back in order: the formatted description, a second formatting
                ' attempt, then the first property's value as text. If all three fail, message
                ' stays empty and the event is discarded at the tipoMess check.
                message = IfNull(eventInstance.FormatDescription(), "")
            Catch
                message = ""
            End Try
            If String.IsNullOrEmpty(message) Then
                Try
                    message = IfNull(eventoLog.FormatDescription(), "")
                Catch
                    message = ""
                End Try
            End If
            If String.IsNullOrEmpty(message) Then
                Try
                    message = IfNull(eventoLog.Properties(0).Value.ToString(), "")
                Catch
                End Try
            End If
            Dim tipoMess As String = ""
            Try
                If Not String.IsNullOrEmpty(message) Then
                    ' tipoMess is the message lowercased with spaces and tabs removed, but line
                    ' breaks kept. "Logon ID:  0x3E7" becomes "logonid:0x3e7". For that reason
                    ' every label searched below is written lowercase without spaces, in Italian
                    ' and in English.
                    tipoMess = LCase(message.Replace(" ", "").Replace(vbTab, ""))
                End If
            Catch

            End Try
            ' An empty tipoMess skips all further processing, with no log entry.
            If Not String.IsNullOrEmpty(tipoMess) Then
                Dim idEv As Integer = eventoLog.Id
                Dim idEvento = IfNull(idEv.ToString, "")
                ' When the event itself yields no user, CercaUserLog looks for one in the
                ' flattened message. A result starting with "idsicurezza:s" is treated as no user
                ' at all.
                Dim userLog As String = LogEventData.GetUserLogFromEvent(eventInstance)
                Dim lType As Integer = -1
                ' Logon type is read only for 4624/4625, from property index 8 (4624) or 10 (4625).
                ' It stays -1 for other events, and when the index is missing.
                If idEvento = "4625" Or idEvento = "4624" Then
                    Dim iType As Integer = If(idEvento = "4625", 10, 8)
                    If eventInstance.Properties.Count > iType Then
                        If eventInstance.Properties(iType).Value IsNot Nothing Then
                            Integer.TryParse(eventInstance.Properties(iType).Value.ToString(), lType)
                        End If
                    End If
                End If

                If String.IsNullOrEmpty(userLog) Then
                    userLog = BlogEvents.TransEvents.CercaUserLog(userLog, tipoMess)
                End If
                If userLog.StartsWith("idsicurezza:s") Then
                    userLog = ""
                End If
                Dim nomeLog As String = String.Empty
                Dim IsLogin As Boolean = False
                ' When OttieniCategoriaAttivita returns nothing, the level display name is used as
                ' the category.
                Dim Categoria As String = OttieniCategoriaAttivita(eventoLog)
                If String.IsNullOrEmpty(Categoria) Then Categoria = eventoLog.LevelDisplayName
                Dim IdAccesso As String = String.Empty
                Dim threadId As String = String.Empty
                Try
                    ' idEv is reused here to hold the thread id. A record with no thread id throws
                    ' on .Value, and the catch leaves threadId empty so the message fallback below
                    ' can fill it.
                    idEv = eventoLog.ThreadId.Value
                    threadId = IfNull(idEv.ToString, "")
                Catch

                End Try
                Try
                    ' Property index 3 is read as the logon id. A missing index leaves IdAccesso
                    ' empty, and the message labels are tried instead.
                    IdAccesso = IfNull(eventoLog.Properties(3).Value.ToString, "")
                Catch

                End Try
                Dim nomeWs As String = String.Empty
                Dim AllowRegisters As Boolean = False
                Try
                    ' Mode 0 of CercaNomeLog returns the event name. The lookup runs when the
                    ' message has no "login", and again when the name is still empty and the
                    ' message has no "logoff". Mode 1 sets IsLogin. Any failure here is logged
                    ' under "Reg" and processing continues.
                    If InStr(tipoMess, "login") < 1 Then nomeLog = BlogEvents.TransEvents.CercaNomeLog(tipoMess, eventoLog.ContainerLog, 0, idEvento, lType)
                    If String.IsNullOrEmpty(nomeLog) And InStr(tipoMess, "logoff") < 1 Then nomeLog = BlogEvents.TransEvents.CercaNomeLog(tipoMess, eventoLog.ContainerLog, 0, idEvento, lType)
                    IsLogin = BlogEvents.TransEvents.CercaNomeLog(tipoMess, eventoLog.ContainerLog, 1, idEvento, lType)
                    If userLog Is Nothing Then userLog = String.Empty
                Catch ex As Exception
                    ScriviTxt("CercaNome " & ex.Message, "Reg")
                End Try
                If idEvento = "4625" Then
                    ' These indexes are not guarded. A record with fewer properties throws into
                    ' the outer handler, so the event is logged as an error and not buffered.
                    nomeWs = eventInstance.Properties(19).Value.ToString()
                ElseIf idEvento = "4624" Then
                    nomeWs = eventInstance.Properties(18).Value.ToString()
                End If

                ' Both logon-id labels are searched only when the property read produced nothing.
                ' The Italian label is tried before the English one.
                If String.IsNullOrEmpty(IdAccesso) Then
                    IdAccesso = CercaInMessaggio(tipoMess, "idaccesso:", ":")
                End If

                If String.IsNullOrEmpty(IdAccesso) Then
                    IdAccesso = CercaInMessaggio(tipoMess, "logonid:", ":")
                End If

                ' ///////////////// Guid Login
                If String.IsNullOrEmpty(threadId) Then
                    threadId = CercaInMessaggio(tipoMess, "guidaccesso:", ":")
                End If

                If String.IsNullOrEmpty(threadId) Then
                    threadId = CercaInMessaggio(tipoMess, "logonguid:", ":")
                End If
                ' ///////////////// Workstation
                If String.IsNullOrEmpty(nomeWs) Then
                    ' The workstation chain tries the name labels first. A "-" value is cleared so
                    ' that the network-address labels, English and then Italian, are tried after
                    ' it.
                    nomeWs = CercaInMessaggio(tipoMess, "workstationname:", ":").TrimEnd()
                End If

                If String.IsNullOrEmpty(nomeWs) Then
                    nomeWs = CercaInMessaggio(tipoMess, "nomeworkstation:", ":").TrimEnd()
                End If

                If nomeWs = "-" Then nomeWs = ""

                If String.IsNullOrEmpty(nomeWs) Then
                    nomeWs = CercaInMessaggio(tipoMess, "sourcenetworkaddress:", ":") ' SourceNetworkAddress:		
                End If

                If String.IsNullOrEmpty(nomeWs) Then
                    nomeWs = CercaInMessaggio(tipoMess, "sourcenetwork:", ":") ' SourceNetwork		
                End If
                If String.IsNullOrEmpty(nomeWs) Then
                    nomeWs = CercaInMessaggio(tipoMess, "indirizzoretediorigine:", ":")
                End If

                If String.IsNullOrEmpty(nomeWs) Then
                    nomeWs = CercaInMessaggio(tipoMess, "indirizzodirete:", ":")
                End If
                Dim IsAdminAccess As Byte = 0
                If IsLogin Then
                    AllowRegisters = True
                End If

                ' For security-log events other than 4624, IsLoginEvent replaces the value set
                ' from IsLogin.
                If Tipo.ToLower = "security" AndAlso Not idEvento = "4624" Then
                    AllowRegisters = IsLoginEvent(idEvento)
                    If Not Tipo.ToLower = "security" Then IsLogin = True
                End If

                ' GetEventDescription supplies a name only when CercaNomeLog found none.
                If String.IsNullOrEmpty(nomeLog) Then
                    nomeLog = GetEventDescription(idEvento)
                End If

                ' CercaEccezioni takes the current value and returns the new one, so its rules can
                ' turn recording on or off. Event-specific rules below can still override it.
                AllowRegisters = BlogEvents.TransEvents.CercaEccezioni(idEvento, IfNull(userLog, ""), IsAdminAccess, IfNull(Categoria, ""), tipoMess, IfNull(AllowRegisters, False))


                Dim tagProcesso As String
                Dim tagDestinatario As String
                ' Event 4648 is dropped when the process id reads "0x4" or when the account name
                ' contains "$".
                If idEvento = "4648" Then
                    tagProcesso = CercaInMessaggio(tipoMess, "idprocesso:", ":")
                    If String.IsNullOrEmpty(tagProcesso) Then tagProcesso = CercaInMessaggio(tipoMess, "processid:", ":")
                    tagDestinatario = CercaInMessaggio(tipoMess, "nomeaccount:", ":")
                    If String.IsNullOrEmpty(tagDestinatario) Then tagDestinatario = CercaInMessaggio(tipoMess, "accountname:", ":")
                    If tagProcesso = "0x4" OrElse tagDestinatario.ToLower.Contains("$") Then AllowRegisters = False

                End If
                ' When the activity id equals Guid.Empty, the correlation id is stored as "N/A".
                Dim CorrelationId As String = If(eventInstance.ActivityId <> Guid.Empty, eventInstance.ActivityId.ToString(), "N/A")
                Dim OrEsterno As Boolean = False
                Dim oriDomain As String = String.Empty
                Dim oriAccount As String = String.Empty
                Dim oriLuid As String = String.Empty
                Dim targUser As String = String.Empty
                Dim targDomain As String = String.Empty
                Dim targAccount As String = String.Empty
                Dim targID As String = String.Empty
                Dim PProcessId As String = String.Empty
                Dim PProcessName As String = String.Empty
                Dim PProcessNameExt As String = String.Empty
                Dim PCreatorProcessId As String = String.Empty
                Dim PCreatorProcessName As String = String.Empty
                Dim PTokenElevationType As String = String.Empty
                ' For 4688/4689, the origin and target fields search the same labels: the origin in the
                ' whole message, the target after the creator's logon id, where the target subject stands.
                If idEvento = "4688" OrElse idEvento = "4689" Then  ' nome processo	ProcessName
                    OrEsterno = True
                    Dim oriSid As String = CercaInMessaggio(tipoMess, "idsicurezza:", ":")
                    If String.IsNullOrEmpty(oriSid) Then oriSid = CercaInMessaggio(tipoMess, "securityid:", ":")
                    oriDomain = CercaInMessaggio(tipoMess, "dominioaccount:", ":")
                    If String.IsNullOrEmpty(oriDomain) Then oriDomain = CercaInMessaggio(tipoMess, "accountdomain:", ":")
                    oriAccount = CercaInMessaggio(tipoMess, "nomeaccount:", ":")
                    If String.IsNullOrEmpty(oriAccount) Then oriAccount = CercaInMessaggio(tipoMess, "accountname:", ":")
                    oriLuid = CercaInMessaggio(tipoMess, "idaccesso:", ":")
                    If String.IsNullOrEmpty(oriLuid) Then oriLuid = CercaInMessaggio(tipoMess, "logonid:", ":")
                    ' InStr is 1-based and returns 0 when a label is missing. If "logonid:" sits
                    ' at position 120, tipoTarget starts at 121, so that label has lost its first
                    ' letter and the searches below find the next occurrence. When neither label
                    ' exists, Mid starts at 1 and the whole message is searched.
                    Dim tipoTarget As String = Mid(tipoMess, Math.Max(InStr(tipoMess, "idaccesso:"), InStr(tipoMess, "logonid:")) + 1)
                    targUser = CercaInMessaggio(tipoTarget, "idsicurezza:", ":")
                    If String.IsNullOrEmpty(targUser) Then targUser = CercaInMessaggio(tipoTarget, "securityid:", ":")
                    targDomain = CercaInMessaggio(tipoTarget, "dominioaccount:", ":")
                    If String.IsNullOrEmpty(targDomain) Then targDomain = CercaInMessaggio(tipoTarget, "accountdomain:", ":")
                    targAccount = CercaInMessaggio(tipoTarget, "nomeaccount:", ":")
                    If String.IsNullOrEmpty(targAccount) Then targAccount = CercaInMessaggio(tipoTarget, "accountname:", ":")
                    targID = CercaInMessaggio(tipoTarget, "idaccesso:", ":")
                    If String.IsNullOrEmpty(targID) Then targID = CercaInMessaggio(tipoTarget, "logonid:", ":")
                    PProcessId = CercaInMessaggio(tipoMess, "idnuovoprocesso:", ":")
                    If String.IsNullOrEmpty(PProcessId) Then PProcessId = CercaInMessaggio(tipoMess, "newprocessid:", ":")
                    If String.IsNullOrEmpty(PProcessId) Then PProcessId = CercaInMessaggio(tipoMess, "idprocesso:", ":")
                    If String.IsNullOrEmpty(PProcessId) Then PProcessId = CercaInMessaggio(tipoMess, "processid:", ":")
                    PProcessName = CercaInMessaggio(tipoMess, "nomenuovoprocesso:", ":")
                    ' These fallbacks pass "e:" or "o:" as the end marker and then strip the label
                    ' text from the result, leaving only the value.
                    If String.IsNullOrEmpty(PProcessName) Then PProcessName = CercaInMessaggio(tipoMess, "newprocessname:", "e:").Replace("newprocessname:", "")
                    If String.IsNullOrEmpty(PProcessName) Then PProcessName = CercaInMessaggio(tipoMess, "nomeprocesso:", "o:").Replace("nomeprocesso:", "")
                    If String.IsNullOrEmpty(PProcessName) Then PProcessName = CercaInMessaggio(tipoMess, "processname:", "e:").Replace("processname:", "")
                    ' GetStringaLeft's result is what CercaExeSistema checks below.
                    If Not String.IsNullOrEmpty(PProcessName) Then PProcessNameExt = GetStringaLeft(PProcessName, "\")
                    PCreatorProcessId = CercaInMessaggio(tipoMess, "idprocessocreatore:", ":")
                    If String.IsNullOrEmpty(PCreatorProcessId) Then PCreatorProcessId = CercaInMessaggio(tipoMess, "creatorprocessid:", ":")
                    PCreatorProcessName = CercaInMessaggio(tipoMess, "nomeprocessocreatore:", ":")
                    If String.IsNullOrEmpty(PCreatorProcessName) Then PCreatorProcessName = CercaInMessaggio(tipoMess, "creatorprocessname:", ":")
                    PTokenElevationType = CercaInMessaggio(tipoMess, "tipoelevazionetoken:", ":")
                    If String.IsNullOrEmpty(PTokenElevationType) Then PTokenElevationType = CercaInMessaggio(tipoMess, "tokenelevationtype:", ":")
                    ' For 4688/4689, AllowRegisters is rebuilt from scratch, discarding the
                    ' earlier rules. A user containing "$", or named "serviziolocale" or
                    ' "localservice", starts as off, and CercaExeSistema then makes the final
                    ' decision.
                    If userLog.Contains("$") Then AllowRegisters = False Else AllowRegisters = True
                    If userLog = "serviziolocale" OrElse userLog = "localservice" Then AllowRegisters = False
                    AllowRegisters = CercaExeSistema(PProcessNameExt, AllowRegisters)
                End If
                ' A record without a creation time gives "" here. CDate then throws, and the event
                ' is dropped through the outer handler.
                Dim DataOra As DateTime = CDate(IfNull(eventoLog.TimeCreated.ToString, ""))
                ' These fixed rules run after the process rules and override them: network logoffs
                ' and 4625 messages containing "86400" are off, while 4719, 4659 and 4740 are
                ' forced on.
                If idEvento = "4634" AndAlso (nomeLog = "Logoff: Rete" Or nomeLog = "Logoff: Network") Then AllowRegisters = False
                If idEvento = "4625" AndAlso InStr(tipoMess, "86400") > 0 Then AllowRegisters = False
                If idEvento = "4719" Then AllowRegisters = True
                If idEvento = "4659" OrElse idEvento = "4740" Then AllowRegisters = True
                ' Only the lowercased file name of the process path is compared.
                ' "C:\Windows\DFSRs.exe" becomes "dfsrs.exe" and is dropped.
                Dim ExeName As String = PProcessName
                If Not String.IsNullOrWhiteSpace(ExeName) Then
                    ExeName = System.IO.Path.GetFileName(ExeName).ToLower
                End If
                If ExeName = "dfsrs.exe" OrElse ExeName = "dfsr.exe" OrElse ExeName = "winreupdateinstaller.exe" Then AllowRegisters = False
                ' processiList entries match as substrings, so an entry "svc" also drops
                ' "mysvc.exe".
                If processiList.Any(Function(processo) ExeName.Contains(processo)) Then AllowRegisters = False
                ' This fallback is only a value from 0 to 999, so two records created in the same
                ' millisecond get the same id.
                If recId = 0 Then recId = eventoLog.TimeCreated.Value.Millisecond
                ' For file-access events, the property indexes are fixed at 6 (object path), 11
                ' (process) and 8 (access flag), 15 and 9 for a 4656. If one is missing, the path
                ' resets to "" but fields already read keep their values.
                If {"4663", "4656", "4670", "4659"}.Contains(idEvento) Then
                    ' File-access events replace the category and name set earlier. A path
                    ' containing "\Device\HarddiskVolume" is relabelled as removable storage.
                    Categoria = "File System"
                    nomeLog = "Login: File Access"
                    Dim cartella As String = ""
                    Dim File_Share As String = ""
                    Dim flagNum = ""
                    Try

                        cartella = eventoLog.Properties(6).Value.ToString
                        File_Share = eventoLog.Properties(If(idEvento = "4656", 15, 11)).Value.ToString
                        flagNum = eventoLog.Properties(If(idEvento = "4656", 9, 8)).Value.ToString().TrimEnd()
                    Catch ex As Exception
                        cartella = ""
                        ScriviTxt("Error Properties(6): " & ex.Message, "Reg")
                    End Try
                    If cartella.Contains("\Device\HarddiskVolume") Then
                        Categoria = "Removable Storage"
                        nomeLog = "Login: Removable Access"
                    End If

                    ' This assignment overwrites every earlier decision, including the forced-on
                    ' 4659. An empty cartelleList keeps every file event. Otherwise an event is
                    ' kept only when its path contains one of the listed entries.
                    If cartelleList.Count > 0 Then
                        AllowRegisters = cartelleList.Any(Function(voce) cartella.Contains(voce))
                    Else
                        AllowRegisters = True
                    End If
                    ' For file events, the object path is stored as the source and the accessing
                    ' process as the process name.
                    If cartella <> "" Then nomeWs = cartella
                    If File_Share <> "" Then PProcessName = File_Share
                    ' Accesses by explorer.exe carrying one of these flag values are not recorded.
                    ' The 4656 check uses its own flag index.
                    If idEvento = "4663" AndAlso Not String.IsNullOrEmpty(cartella) AndAlso flagNum = "%%1538" AndAlso File_Share.ToLower.Contains("explorer.exe") Then
                        AllowRegisters = False
                    End If
                    If idEvento = "4663" AndAlso Not String.IsNullOrEmpty(cartella) AndAlso flagNum = "%%4416" AndAlso File_Share.ToLower.Contains("explorer.exe") Then
                        AllowRegisters = False
                    End If
                    If idEvento = "4656" AndAlso Not String.IsNullOrEmpty(cartella) AndAlso flagNum = "%%1538" AndAlso File_Share.ToLower.Contains("explorer.exe") Then
                        AllowRegisters = False
                    End If
                    ' Accounts ending in "$" are excluded for file events, after the folder check
                    ' has run.
                    If Microsoft.VisualBasic.Right(userLog, 1) = "$" Then AllowRegisters = False

                End If

                ' A user containing "dwm" or "umfd" clears the user, login flag and recording flag
                ' together. InStr here is case-sensitive under the default compare mode.
                If userLog <> String.Empty Then
                    If InStr(userLog, "dwm") > 0 Then
                        IsLogin = False
                        AllowRegisters = False
                        userLog = String.Empty
                    End If
                    If InStr(userLog, "umfd") > 0 Then
                        IsLogin = False
                        AllowRegisters = False
                        userLog = String.Empty
                    End If
                End If
                If AllowRegisters Then
                    ' Tipo is filled from the record's level display name, not from the Tipo
                    ' parameter. Filename takes whatever currentFilename holds at this moment.
                    Dim datiEvento As New LogEventData() With {
                            .EventRecord = eventInstance,
                            .IdEvento = idEvento,
                            .DataOra = DataOra,
                            .PC = pcName,
                            .Message = message,
                            .UserLog = userLog,
                            .Tipo = eventoLog.LevelDisplayName,
                            .TaskCategory = Categoria,
                            .CorrelationId = CorrelationId,
                            .LogonType = lType,
                            .IsTracking = OrEsterno,
                            .Origine = nomeWs,
                            .NomeLog = nomeLog,
                            .OrigineDominio = oriDomain,
                            .OrigineAccount = oriAccount,
                            .IdAccesso = IdAccesso,
                            .ProcessoId = PProcessId,
                            .ProcessoNome = PProcessName,
                            .TargetUtente = targUser,
                            .TargetDominio = targDomain,
                            .TargetAccount = targAccount,
                            .TargetID = targID,
                            .RecordId = recId.ToString,
                            .Filename = currentFilename}

                    ' bufferLock protects bufferEventi, so the add, the flush at 200 entries and
                    ' the timer restart happen as one step. Stop followed by Start restarts the
                    ' countdown, so EventTimer elapses only after a full interval passes with no
                    ' new events.
                    SyncLock bufferLock
                        If AllowRegisters = True Then
                            bufferEventi.Add(datiEvento)

                            If bufferEventi.Count >= 200 Then
                                FlushBuffer()
                            End If

                            EventTimer.Stop()
                            EventTimer.Start()

                        End If

                    End SyncLock
                End If
            End If
        Catch ex As Exception
            ScriviTxt("ProcessaEvento error: " & ex.Message, "Reg")
        End Try
    End Sub

    ''' <summary>
    ''' An unparseable string returns Nothing, which for a DateTime is DateTime.MinValue, not an
    ''' error.
    ''' </summary>
    Private Shared Function ConvertiData(dataStr As String) As DateTime
        Dim dataOut As DateTime
        If DateTime.TryParse(dataStr, dataOut) Then
            Return dataOut
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Invalid base64 throws FormatException, and any type other than EventBookmark throws from the
    ''' binder. Neither exception is caught here.
    ''' </summary>
    Private Shared Function DeserializeBase64ToBookmark(base64String As String) As EventBookmark
        Dim binaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        binaryFormatter.Binder = New BookmarkBinder()
        Dim bytes As Byte() = Convert.FromBase64String(base64String)

        Using memoryStream As New MemoryStream(bytes)
            Dim bookmark As EventBookmark = DirectCast(binaryFormatter.Deserialize(memoryStream), EventBookmark)
            Return bookmark
        End Using
    End Function

    ' Accetta in deserializzazione solo il tipo EventBookmark
    Private NotInheritable Class BookmarkBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' Only the type name is compared; assemblyName is ignored.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            If typeName = GetType(EventBookmark).FullName Then Return GetType(EventBookmark)
            Throw New System.Runtime.Serialization.SerializationException("Tipo non consentito: " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' The name parameter becomes the target file in VaieCripta. The byte flags reach its string
    ''' parameters as their digits, for example "1" and "0".
    ''' </summary>
    Public Shared Sub ScriviXml(id As String, cat As String, tipo As String, orig As String, pc As String, utente As String _
                                , d As Date, mess As String, nome As String, IsLogin As Byte, IsAdmin As Byte, NomeAdmin As String _
                                , idaccesso As String, EventRecord As String, cID As String, lType As Integer, name As String)

        ' In a custom format, ":" prints the culture's time separator. Where that separator is
        ' ".", a time like "12.30.45" is turned back into "12:30:45".
        Dim mydate As String = Format(d, "yyyy-MM-dd HH:mm:ss").Replace(".", ":")
        Dim myMonth = d.Month
        Dim myYear = d.Year
        ' Seven-day weeks counted from 1 January: days 1 to 7 are week 1, day 8 starts week 2.
        Dim myWeek = (d.DayOfYear - 1) \ 7 + 1
        Dim MyDay = d.Day
        ' Week 53 holds only day 365, plus day 366 in leap years, since 364\7+1 and 365\7+1 both
        ' give 53. The source is cut to its first 50 characters.
        VaieCripta(id, cat, tipo, Microsoft.VisualBasic.Left(orig, 50), pc, utente, mydate, mess, nome, IsLogin, IsAdmin, NomeAdmin, idaccesso, myMonth, myYear, myWeek, MyDay, EventRecord, cID, lType, name)
    End Sub

    ''' <summary>
    ''' Each call loads the whole file, adds one LogItem and rewrites the file, so the cost of each
    ''' write grows with the file's size. Each value is passed through CryXml.EncryptData, and
    ''' numeric values are converted to text first.
    ''' </summary>
    Private Shared Sub VaieCripta(xID As String, xCat As String, xTipo As String, xOrigine As String, xPC As String, xUtente As String _
                                  , xData As String, xMsg As String, xNome As String, xlogin As String, xadmin As String _
                                  , xnomeadmin As String, xidaccesso As String, xMese As Integer, xAnno As Integer, xWeek As Integer _
                                  , xGiorno As Integer, xRecord As String, xCid As String, xTypeLogon As Integer, filename As String)
        ' There are at most three attempts, one second apart, and only IOException is retried. The
        ' third attempt's IOException, like any other exception, is logged under "RegInfo". In both
        ' cases the entry is not written.
        Dim maxRetries = 3
        Dim retryDelayMs = 1000
        Dim attempt = 0

        Do

            Try
                ' IniziaXml runs only when the file is missing, so an existing file's root element
                ' and namespace are kept.
                If Not File.Exists(filename) Then
                    IniziaXml(filename)
                End If

                Dim doc As XmlDocument = New XmlDocument()
                doc.Load(filename)

                ' New elements take the root's namespace URI; otherwise they would be written with
                ' an empty namespace under the root.
                Dim Namespace_URI = doc.DocumentElement.NamespaceURI

                Dim xElemRoot = doc.CreateElement("LogItem", Namespace_URI)
                Dim xelemId = doc.CreateElement("IDEvent", Namespace_URI)
                Dim xElemCat = doc.CreateElement("Category", Namespace_URI)
                Dim xElemTipo = doc.CreateElement("Type", Namespace_URI)
                Dim xElemOrigine = doc.CreateElement("Source", Namespace_URI)
                Dim xElemPC = doc.CreateElement("Host", Namespace_URI)
                Dim xElemUtente = doc.CreateElement("User", Namespace_URI)
                Dim xElemMsg = doc.CreateElement("Message", Namespace_URI)
                Dim xElemNome = doc.CreateElement("Name", Namespace_URI)
                Dim xElemData = doc.CreateElement("Date", Namespace_URI)
                Dim xElemlogin = doc.CreateElement("IsLogin", Namespace_URI)
                Dim xElemadmin = doc.CreateElement("IsAdmin", Namespace_URI)
                Dim xElemnomeadmin = doc.CreateElement("NomeAdmin", Namespace_URI)
                Dim xElemidaccesso = doc.CreateElement("IdAccesso", Namespace_URI)
                Dim xElemMonth = doc.CreateElement("Month", Namespace_URI)
                Dim xElemYear = doc.CreateElement("Year", Namespace_URI)
                Dim xElemWeek = doc.CreateElement("Week", Namespace_URI)
                Dim xElemDay = doc.CreateElement("Day", Namespace_URI)
                Dim xElemRecord = doc.CreateElement("RecordId", Namespace_URI)
                Dim xElemCid = doc.CreateElement("CorrelationId", Namespace_URI)
                Dim xElemType = doc.CreateElement("LogonType", Namespace_URI)

                xelemId.InnerText = CryXml.EncryptData(xID)
                xElemCat.InnerText = CryXml.EncryptData(xCat)
                xElemTipo.InnerText = CryXml.EncryptData(xTipo)
                xElemOrigine.InnerText = CryXml.EncryptData(xOrigine)
                xElemPC.InnerText = CryXml.EncryptData(xPC)
                xElemUtente.InnerText = CryXml.EncryptData(xUtente)
                xElemMsg.InnerText = CryXml.EncryptData(xMsg)
                xElemNome.InnerText = CryXml.EncryptData(xNome)
                xElemData.InnerText = CryXml.EncryptData(xData)
                xElemlogin.InnerText = CryXml.EncryptData(xlogin)
                xElemadmin.InnerText = CryXml.EncryptData(xadmin)
                xElemnomeadmin.InnerText = CryXml.EncryptData(xnomeadmin)
                xElemidaccesso.InnerText = CryXml.EncryptData(IfNull(xidaccesso, ""))
                xElemMonth.InnerText = CryXml.EncryptData(xMese)
                xElemYear.InnerText = CryXml.EncryptData(xAnno)
                xElemWeek.InnerText = CryXml.EncryptData(xWeek)
                xElemDay.InnerText = CryXml.EncryptData(xGiorno)
                xElemRecord.InnerText = CryXml.EncryptData(xRecord)
                xElemCid.InnerText = CryXml.EncryptData(IfNull(xCid, ""))
                xElemType.InnerText = CryXml.EncryptData(IfNull(xTypeLogon, 0))

                xElemRoot.AppendChild(xelemId)
                xElemRoot.AppendChild(xElemCat)
                xElemRoot.AppendChild(xElemTipo)
                xElemRoot.AppendChild(xElemOrigine)
                xElemRoot.AppendChild(xElemPC)
                xElemRoot.AppendChild(xElemUtente)
                xElemRoot.AppendChild(xElemMsg)
                xElemRoot.AppendChild(xElemNome)
                xElemRoot.AppendChild(xElemData)
                xElemRoot.AppendChild(xElemlogin)
                xElemRoot.AppendChild(xElemadmin)
                xElemRoot.AppendChild(xElemnomeadmin)
                xElemRoot.AppendChild(xElemidaccesso)
                xElemRoot.AppendChild(xElemMonth)
                xElemRoot.AppendChild(xElemYear)
                xElemRoot.AppendChild(xElemWeek)
                xElemRoot.AppendChild(xElemDay)
                xElemRoot.AppendChild(xElemRecord)
                xElemRoot.AppendChild(xElemCid)
                xElemRoot.AppendChild(xElemType)

                doc.DocumentElement.AppendChild(xElemRoot)
                doc.PreserveWhitespace = True

                ' The writer recreates the file from the in-memory document and encodes it as
                ' UTF-16.
                Using wr As XmlTextWriter = New XmlTextWriter(filename, System.Text.Encoding.Unicode)

                    ' Save the document to a file.
                    doc.WriteTo(wr)
                End Using
            Catch ex As IOException When attempt < maxRetries - 1
                ' Continue Do jumps to the Loop While test. attempt is at most 2 here, so the loop
                ' always runs again.
                attempt += 1

                Thread.Sleep(retryDelayMs)
                Continue Do
            Catch ex As Exception
                ScriviTxt("VaieCripta: " & ex.Message, "RegInfo")
            End Try
            ' Reached after a successful write or a logged failure. Only the IOException branch
            ' skips it.
            Exit Do
        Loop While attempt < maxRetries
    End Sub

End Class
