' Turns Windows event log entries into records in XML log files: print-service entries arrive
' through an event handler, and Security log entries are read by a time-bounded query.
' PrintServiceLog_OnEntryWritten keeps only print events 305 and 307 and pulls user and printer
' names from the message text with regular expressions. It writes one record through ScriviXml
' into a file under \tmp\ and then moves that file to \out\. ScriviTRack splits a date into month,
' year, week and day and passes everything to CriptaTrack, which appends one LogItem of values,
' each passed through CryXml.EncryptData, by loading and rewriting the whole XML file.
' PrendiMacchina reads the local Security log from the shared DataRiferimento onward, hands each
' record to ProcessaEvento, and catches and logs its errors through ScriviTxt instead of throwing
' them.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography
Imports System.Diagnostics.Eventing.Reader
Imports System.Text.RegularExpressions
Imports System.DirectoryServices.AccountManagement

Partial Public Class Main

    ''' <summary>
    ''' Shared by every caller of the class; PrendiMacchina clears it when it ends, whether the read
    ''' succeeded or failed.
    ''' </summary>
    Private Shared IsLoading As Boolean


    ''------------------------------------------------------------------------------------------------
    ''---------QUESTA SOTTO LA USA PER PROCESSO STAMPA
    ''------------------------------------------------------------------------------------------------
    Public Shared Sub PrintServiceLog_OnEntryWritten(ByVal source As Object, ByVal e As System.Diagnostics.EntryWrittenEventArgs)

        Try
            Dim messaggio As String = e.Entry.Message
            Dim useridrif As String = e.Entry.UserName
            Dim tipo As String = e.Entry.EntryType.ToString
            Dim categoria As String = e.Entry.Source
            Dim idEvento As Long = e.Entry.EventID
            Dim idEvtInt As Integer = CInt(idEvento)
            ' When EventID is 0, InstanceId is used instead. CInt throws an OverflowException for
            ' an InstanceId above Integer.MaxValue, and that ends in the Catch below.
            If idEvtInt = 0 Then idEvtInt = CInt(e.Entry.InstanceId)
            Dim datagen As DateTime = e.Entry.TimeGenerated
            Dim computerName As String = e.Entry.MachineName
            Dim severity As String = e.Entry.EntryType.ToString
            Dim bScrivi As Boolean = False
            Dim objName As String = String.Empty
            ' Milliseconds are taken here as text because the date handed to ScriviXml passes
            ' through CDate(datagen.ToString), which keeps only whole seconds. For 10:15:30.482
            ' the date goes on as 10:15:30 and "482" is passed separately.
            Dim milliSecond As String = e.Entry.TimeGenerated.Millisecond.ToString
            Dim compName As String = My.Computer.Name
            ' The record is written in \tmp\ and moved to \out\ only after ScriviXml has returned,
            ' so a file reaches \out\ only after it has been written.
            Dim percorsoTmp As String = AppDomain.CurrentDomain.BaseDirectory + "\tmp\"
            If Not IO.Directory.Exists(percorsoTmp) Then
                IO.Directory.CreateDirectory(percorsoTmp)
            End If
            Dim percorsoOut As String = AppDomain.CurrentDomain.BaseDirectory + "\out\"
            If Not IO.Directory.Exists(percorsoOut) Then
                IO.Directory.CreateDirectory(percorsoOut)
            End If

            Dim nomeFile As String = CreaNomeFile(compName, "PRT--")
            Dim nomeCompletoFile As String = percorsoTmp + nomeFile

            Dim Utente As String = String.Empty
            Dim ScriviLivello As Byte = 0
            Dim lineeUtilita As String = String.Empty
            Dim patternuserid As String = String.Empty
            Dim patternstampante As String = String.Empty
            Dim stampante As String

            ' The string literal is converted for the comparison with the integer id, so this
            ' branch runs for event id 307.
            If idEvtInt = "307" Then

                bScrivi = True
                lineeUtilita = Blog.Localizer.Traduzioni.Traduci("ideventi.307", m_LinguaAttiva)

                ' The Italian and English wordings of the message are told apart by this phrase
                ' alone; any message without it goes through the English patterns.
                If InStr(messaggio, "di proprietà di ") > 0 Then
                    patternuserid = "proprietà\sdi\s(\S+)\s"
                    patternstampante = "stampato\ssu\s(.*?)\sattraverso"
                    ' The user capture is \S+, so it stops at the first space. When
                    ' nothing matches, Groups(1).Value is an empty string, not Nothing.
                    useridrif = Regex.Match(messaggio, patternuserid).Groups(1).Value
                Else
                    ' Example: "... owned by user1 on \\PC1 was printed on Printer1 through port
                    ' ..." gives useridrif "user1" and stampante "Printer1". The lazy capture
                    ' stops at the first " through", so printer names containing spaces are kept
                    ' whole.
                    patternuserid = "\bowned\sby\s(\S+)\s"
                    patternstampante = "printed\son\s(.*?)\sthrough"
                    useridrif = Regex.Match(messaggio, patternuserid).Groups(1).Value
                    stampante = Regex.Match(messaggio, patternstampante).Groups(1).Value
                End If

            End If

            'pulitura
            If idEvtInt = "305" Then

                bScrivi = True
                ' A 305 record carries an empty user in place of the UserName read from the entry
                ' above.
                useridrif = ""
                lineeUtilita = Blog.Localizer.Traduzioni.Traduci("ideventi.305", m_LinguaAttiva)
                If InStr(messaggio, "I processi nella coda di stampa") > 0 Then
                    patternstampante = "stampante\s(.*?)\s"
                    stampante = Regex.Match(messaggio, patternstampante).Groups(1).Value
                Else
                    ' The lazy capture must be followed by whitespace, so it ends at the first
                    ' space after "printer ": "printer Office Laser was ..." yields "Office".
                    patternstampante = "printer\s(.*?)\s"
                    stampante = Regex.Match(messaggio, patternstampante).Groups(1).Value
                End If

            End If

            ' Only events 305 and 307 set bScrivi. For every other event id nothing is written
            ' here.
            If bScrivi Then
                ' The record goes into nomeCompletoFile under \tmp\, not straight into \out\.
                ' CDate(datagen.ToString) round-trips the time through current-culture text, so
                ' the value ScriviXml receives has no sub-second part.
                ScriviXml(idEvento, tipo, severity, categoria, m_PC, useridrif, CDate(datagen.ToString), messaggio, lineeUtilita, 1, ScriviLivello, Utente, objName, milliSecond, _
                          "", -1, nomeCompletoFile)
            End If

            ' SPOSTO IL FILE DA \TMP A \OUT
            If System.IO.File.Exists(nomeCompletoFile) Then
                ' File.Move throws when the target already exists. In that case the existing file
                ' in \out\ is overwritten by Copy and the temp file is deleted, so either path
                ' leaves nothing of that name in \tmp\.
                If Not System.IO.File.Exists(percorsoOut + nomeFile) Then
                    System.IO.File.Move(nomeCompletoFile, percorsoOut + nomeFile)
                Else
                    System.IO.File.Copy(nomeCompletoFile, percorsoOut + nomeFile, True)
                    System.IO.File.Delete(nomeCompletoFile)
                End If
            End If

        Catch ex As Exception
            ' Any exception, including one from the directory or file moves above, clears m_run
            ' and is logged under "RegPrint". The handler never rethrows to the event source.
            m_run = False
            ScriviTxt(ex.Message + " PrintServiceLog_OnEntryWritten", "RegPrint")
        End Try

    End Sub


    ''' <summary>
    ''' Derives the calendar parts of d and forwards all fields unchanged to CriptaTrack, which does
    ''' the writing. The month, year, week and day parts let a reader group records without parsing
    ''' the date again.
    ''' </summary>
    Public Shared Sub ScriviTRack(ByVal id As String, ByVal cat As String, _
                                  ByVal pc As String, _
                                  ByVal OrigineUtente As String, _
                                  ByVal OrigineDominio As String, _
                                  ByVal OrigineAccount As String, _
                                  ByVal OrigineID As String, _
                                  ByVal ProcessoId As String, _
                                  ByVal ProcessoNome As String, _
                                  ByVal ProcessoEseguibile As String, _
                                  ByVal CreazioneId As String, _
                                  ByVal CreazioneNome As String, _
                                  ByVal TargetUtente As String, _
                                  ByVal TargetDominio As String, _
                                  ByVal TargetAccount As String, _
                                  ByVal TargetID As String, _
                                  ByVal etoken As String, _
                                  ByVal d As Date, _
                                  ByVal mess As String, _
                                  ByVal NomeLog As String, _
                                  ByVal fname As String)

        ' Seconds are kept and milliseconds dropped.
        Dim DataMatch As String = Format(d, "yyyy-MM-dd HH:mm:ss")
        Dim vMese As Integer = d.Month
        Dim vAnno As Integer = d.Year
        ' Seven-day weeks counted from 1 January: days 1 to 7 are week 1, days 8 to 14 week 2, and
        ' days 365 and 366 week 53.
        Dim vWeek As Integer = (d.DayOfYear - 1) \ 7 + 1
        ' For a time of 14:05:07.250 on 9 February: DayOfYear is 40, the week is (40 - 1) \ 7 + 1
        ' = 6, the month is 2 and the day is 9, and the date passed on reads 14:05:07.
        Dim vGiorno As Integer = d.Day

        ' DataMatch is turned back into a Date by CDate, so this relies on CDate accepting the
        ' yyyy-MM-dd HH:mm:ss form under the current culture.
        CriptaTrack(id, cat, pc, _
                    OrigineUtente, OrigineDominio, OrigineAccount, OrigineID, _
                    ProcessoId, ProcessoNome, ProcessoEseguibile, CreazioneId, CreazioneNome, _
                    TargetUtente, TargetDominio, TargetAccount, TargetID, etoken, _
                    CDate(DataMatch), mess, NomeLog, vMese, vAnno, vWeek, vGiorno, fname)


    End Sub

    ''' <summary>
    ''' Appends exactly one LogItem to the XML file named by filename. Each of the 24 fields becomes
    ''' a child element holding the output of CryXml.EncryptData for that value.
    ''' </summary>
    Private Shared Sub CriptaTrack(ByVal id As String, ByVal cat As String, _
                                   ByVal pc As String, _
                                   ByVal OrigineUtente As String, _
                                   ByVal OrigineDominio As String, _
                                   ByVal OrigineAccount As String, _
                                   ByVal OrigineID As String, _
                                   ByVal ProcessoId As String, _
                                   ByVal ProcessoNome As String, _
                                   ByVal ProcessoEseguibile As String, _
                                   ByVal CreazioneId As String, _
                                   ByVal CreazioneNome As String, _
                                   ByVal TargetUtente As String, _
                                   ByVal TargetDominio As String, _
                                   ByVal xTargetAccount As String, _
                                   ByVal xTargetID As String, _
                                   ByVal etoken As String, _
                                   ByVal xData As Date, _
                                   ByVal mess As String, _
                                   ByVal NomeLog As String, _
                                   ByVal xMese As Integer, _
                                   ByVal xAnno As Integer, _
                                   ByVal xWeek As Integer, _
                                   ByVal xGiorno As Integer, _
                                   ByVal filename As String)

        Try
            ' IniziaXml is called only when the file is absent, so that Load below has a document
            ' with a root element to append to.
            If Not File.Exists(filename) Then IniziaXml(filename)

            Dim xmldoc As New XmlDocument
            xmldoc.Load(filename)

            ' Every new element is created in the root's namespace URI, so the appended items stay
            ' in the same namespace as the existing document.
            Dim nms As String = xmldoc.DocumentElement.NamespaceURI
            Dim newlogitem As XmlElement = xmldoc.CreateElement("LogItem", nms)

            Dim xidEvent As XmlElement = xmldoc.CreateElement("IDEvent", nms)
            Dim xCategory As XmlElement = xmldoc.CreateElement("Category", nms)
            Dim xHost As XmlElement = xmldoc.CreateElement("Host", nms)
            Dim xOUtente As XmlElement = xmldoc.CreateElement("OriginalUser", nms)
            Dim xODominio As XmlElement = xmldoc.CreateElement("OriginalDomain", nms)
            Dim xOAccount As XmlElement = xmldoc.CreateElement("OriginalAccount", nms)
            Dim xOID As XmlElement = xmldoc.CreateElement("OriginalID", nms)
            Dim xTUtente As XmlElement = xmldoc.CreateElement("TargetUser", nms)
            Dim xTDominio As XmlElement = xmldoc.CreateElement("TargetDomain", nms)
            Dim xTAccount As XmlElement = xmldoc.CreateElement("TargetAccount", nms)
            Dim xTID As XmlElement = xmldoc.CreateElement("TargetID", nms)
            Dim xProcID As XmlElement = xmldoc.CreateElement("ProcessID", nms)
            Dim xProcNome As XmlElement = xmldoc.CreateElement("ProcessName", nms)
            Dim xProcEXE As XmlElement = xmldoc.CreateElement("ProcessExe", nms)
            Dim xCreaID As XmlElement = xmldoc.CreateElement("CreatorID", nms)
            Dim xCreaNome As XmlElement = xmldoc.CreateElement("CreatorName", nms)
            Dim xToken As XmlElement = xmldoc.CreateElement("Token", nms)
            Dim xMessage As XmlElement = xmldoc.CreateElement("Message", nms)
            Dim xNome As XmlElement = xmldoc.CreateElement("Name", nms)
            Dim xxData As XmlElement = xmldoc.CreateElement("Date", nms)
            Dim xxMonth As XmlElement = xmldoc.CreateElement("Month", nms)
            Dim xxYear As XmlElement = xmldoc.CreateElement("Year", nms)
            Dim xxWeek As XmlElement = xmldoc.CreateElement("Week", nms)
            Dim xxDay As XmlElement = xmldoc.CreateElement("Day", nms)

            ' Each value is encrypted as text, including the numbers and the date. The date text
            ' comes from CStr, so its form follows the current culture, not a fixed format.
            xidEvent.InnerText = CryXml.EncryptData(id)
            xCategory.InnerText = CryXml.EncryptData(cat)
            xHost.InnerText = CryXml.EncryptData(pc)
            xOUtente.InnerText = CryXml.EncryptData(OrigineUtente)
            xODominio.InnerText = CryXml.EncryptData(OrigineDominio)
            xOAccount.InnerText = CryXml.EncryptData(OrigineAccount)
            xOID.InnerText = CryXml.EncryptData(OrigineID)
            xTUtente.InnerText = CryXml.EncryptData(TargetUtente)
            xTDominio.InnerText = CryXml.EncryptData(TargetDominio)
            xTAccount.InnerText = CryXml.EncryptData(xTargetAccount)
            xTID.InnerText = CryXml.EncryptData(xTargetID)
            xProcID.InnerText = CryXml.EncryptData(ProcessoId)
            xProcNome.InnerText = CryXml.EncryptData(ProcessoNome)
            xProcEXE.InnerText = CryXml.EncryptData(ProcessoEseguibile)
            xCreaID.InnerText = CryXml.EncryptData(CreazioneId)
            xCreaNome.InnerText = CryXml.EncryptData(CreazioneNome)
            xToken.InnerText = CryXml.EncryptData(etoken)
            xMessage.InnerText = CryXml.EncryptData(mess)
            xNome.InnerText = CryXml.EncryptData(NomeLog)
            xxData.InnerText = CryXml.EncryptData(CStr(xData))
            xxMonth.InnerText = CryXml.EncryptData(CStr(xMese))
            xxYear.InnerText = CryXml.EncryptData(CStr(xAnno))
            xxWeek.InnerText = CryXml.EncryptData(CStr(xWeek))
            xxDay.InnerText = CryXml.EncryptData(CStr(xGiorno))

            ' The 24 children are appended in one fixed order, matching the order in which they
            ' are created above.
            newlogitem.AppendChild(xidEvent)
            newlogitem.AppendChild(xCategory)
            newlogitem.AppendChild(xHost)
            newlogitem.AppendChild(xOUtente)
            newlogitem.AppendChild(xODominio)
            newlogitem.AppendChild(xOAccount)
            newlogitem.AppendChild(xOID)
            newlogitem.AppendChild(xTUtente)
            newlogitem.AppendChild(xTDominio)
            newlogitem.AppendChild(xTAccount)
            newlogitem.AppendChild(xTID)
            newlogitem.AppendChild(xProcID)
            newlogitem.AppendChild(xProcNome)
            newlogitem.AppendChild(xProcEXE)
            newlogitem.AppendChild(xCreaID)
            newlogitem.AppendChild(xCreaNome)
            newlogitem.AppendChild(xToken)
            newlogitem.AppendChild(xMessage)
            newlogitem.AppendChild(xNome)
            newlogitem.AppendChild(xxData)
            newlogitem.AppendChild(xxMonth)
            newlogitem.AppendChild(xxYear)
            newlogitem.AppendChild(xxWeek)
            newlogitem.AppendChild(xxDay)
            ' Each new LogItem becomes the last child of the root, so items in the file follow the
            ' order of the calls.
            xmldoc.DocumentElement.AppendChild(newlogitem)

            xmldoc.PreserveWhitespace = True
            Dim xmlWriter As XmlTextWriter
            ' XmlTextWriter with Encoding.Unicode writes UTF-16 and replaces the file. Because
            ' each call loads and rewrites the whole document, one append costs more as the file
            ' grows.
            xmlWriter = New XmlTextWriter(filename, Encoding.Unicode)
            xmldoc.WriteTo(xmlWriter)
            xmlWriter.Close()

        Catch ex As Exception
            ' On any failure the item is not written and the caller is not told; only the message
            ' is logged under "RegSecurity".
            ScriviTxt(ex.Message, "RegSecurity")
        End Try

    End Sub

    ''' <summary>
    ''' Returns ok unchanged unless nome equals one of the 18 listed executable names, in which case
    ''' it returns False. Each listed name is lower case with its .exe extension, and nome is
    ''' compared exactly as given, with no trimming or path removal.
    ''' </summary>
    Private Shared Function CercaExeSistema(ByVal nome As String, ByVal ok As Boolean) As Boolean

        CercaExeSistema = ok

        Select Case nome
            Case "svchost.exe" : CercaExeSistema = False
            Case "backgroundtaskhost.exe" : CercaExeSistema = False
            Case "runtimebroker.exe" : CercaExeSistema = False
            Case "searchprotocolhost.exe" : CercaExeSistema = False
            Case "dllhost.exe" : CercaExeSistema = False
            Case "g2mupdate.exe" : CercaExeSistema = False
            Case "onedrivestandaloneupdater.exe" : CercaExeSistema = False
            Case "taskhostw.exe" : CercaExeSistema = False
            Case "asusupdatechecker.exe" : CercaExeSistema = False
            Case "backgrounddownload.exe" : CercaExeSistema = False
            Case "perfwatson2.exe" : CercaExeSistema = False
            Case "smartscreen.exe" : CercaExeSistema = False
            Case "audiodg.exe" : CercaExeSistema = False
            Case "identity_helper.exe" : CercaExeSistema = False
            Case "rundll32.exe" : CercaExeSistema = False
            Case "rrdtool.exe" : CercaExeSistema = False
            Case "conhost.exe" : CercaExeSistema = False
            Case "avp.exe" : CercaExeSistema = False
        End Select

    End Function

    'RICERCA NEL MESSAGGIO DELL'ACCESSO AL FILE DI INTERESSE
    Public Shared Function CercaAccessoFile(ByVal idEvento As String, ByVal msg As String, ByVal okscrivi As Boolean) As String

        CercaAccessoFile = String.Empty

        Try
            If 0 Then
                Dim vObjectName As String = CercaInMessaggio(msg, "nomeoggetto:", """")
                If vObjectName.Length > 11 Then vObjectName = Right(vObjectName, Len(vObjectName) - 12)
                If vObjectName = "" Then
                    vObjectName = CercaInMessaggio(msg, "objectname:", " ")
                    If vObjectName.Length > 10 Then vObjectName = Right(vObjectName, Len(vObjectName) - 11)
                End If
                If InStr(vObjectName, ".") > 0 Then

                    Dim vAccesso2 As String = CercaInMessaggio(msg, "accessi:", ":")
                    If vAccesso2 = "" Then vAccesso2 = CercaInMessaggio(msg, "accesses:", ":")
                    Dim vProcessName As String = CercaInMessaggio(msg, "nomeprocesso:", ":")
                    If vProcessName = "" Then vProcessName = CercaInMessaggio(msg, "processname:", ":")
                    If vProcessName <> "" Then vProcessName = GetStringaLeft(vProcessName, "\")

                    If idEvento = "4663" And (vAccesso2 = "%%1537" Or vAccesso2.ToUpper = "DELETE") Then
                        CercaAccessoFile = Blog.Localizer.Traduzioni.Traduci("cercauno", m_LinguaAttiva)
                    End If

                    If idEvento = "4663" And (vAccesso2.ToUpper = "%%4417" Or vAccesso2.ToUpper = "WRITEDATA (O ADDFILE)") Then
                        CercaAccessoFile = Blog.Localizer.Traduzioni.Traduci("cercadue", m_LinguaAttiva)
                    End If


                    If idEvento = "4656" And (vAccesso2.ToUpper = "%%1538" Or vAccesso2.ToUpper = "READ_CONTROL") _
                    And vProcessName.ToLower <> "explorer.exe" Then
                        CercaAccessoFile = Blog.Localizer.Traduzioni.Traduci("cercatre", m_LinguaAttiva)
                    End If


                    If idEvento = "4663" And (vAccesso2.ToUpper = "%%1538" Or vAccesso2.ToUpper = "READ_CONTROL") _
                    And vProcessName.ToLower <> "explorer.exe" Then
                        CercaAccessoFile = Blog.Localizer.Traduzioni.Traduci("cercatre", m_LinguaAttiva)
                    End If

                End If
            End If

        Catch ex As Exception
            ScriviTxt(ex.Message & Blog.Localizer.Traduzioni.Traduci("scrivitxt.errorecercaaccfile", m_LinguaAttiva), "Reg")
        End Try

    End Function


    '------------------------------------------------------------------------------------------------
    ' PRENDE I LOG DAL REGISTRO EVENTI SECURITY DEL PC LOCALE
    Private Shared Sub PrendiMacchina()

        ' The session below opens on this machine's own name, so the Security log read is the
        ' local one.
        Dim macchina As String = Environment.MachineName

        Try

            ' A target file name is created only when currentFilename is still empty, so
            ' successive runs keep writing to the same file.
            If String.IsNullOrEmpty(currentFilename) Then currentFilename = RicreaNomeFile()

            ' The moment reading begins, the next run's reference once this one has read to the end.
            Dim DataInizioLettura As DateTime = DateTime.Now
            ' ConvertiData turns the shared DataRiferimento text into a DateTime. ToUniversalTime
            ' then treats a Local or Unspecified value as local time, so 10:00 in a zone at UTC+1
            ' becomes 09:00:00.000Z in the filter.
            Dim dataRif As DateTime = ConvertiData(DataRiferimento)

            'ISO 8601
            Dim isoDate As String = dataRif.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fff") & "Z"

            Dim logName As String = "Security"
            Dim queryXml As String = String.Empty

            Dim xPathFilterQueryID As String = "0"
            Dim xPathFilterPath As String = logName
            Dim xPathFilterSystemTimeCreated As String = isoDate 'Esempio: '2015-09-21T16:57.563Z'

            ' The XPath selects every record whose TimeCreated is strictly later than the
            ' reference, so an event stamped exactly at the reference instant is not read again.
            queryXml = "<QueryList>" &
               "<Query Id=""" & xPathFilterQueryID & """ Path=""" & xPathFilterPath & """>" &
               "<Select Path=""" & xPathFilterPath & """>" &
               "*[System[TimeCreated[@SystemTime>'" & xPathFilterSystemTimeCreated & "']]]" &
               "</Select></Query></QueryList>"

            Dim query As New EventLogQuery(logName, PathType.LogName, queryXml)
            ' With this setting the reader is still created when only part of the query fails, and
            ' reading goes on with the results that are available.
            query.TolerateQueryErrors = True

            ' The Using blocks dispose the reader and then the session, even when ProcessaEvento
            ' throws, before control reaches the Catch.
            Using session As New EventLogSession(macchina)

                query.Session = session

                Using logReader As New EventLogReader(query)

                    Dim evento As EventRecord = logReader.ReadEvent()

                    ' Reading goes on until ReadEvent returns Nothing. Records written during the
                    ' loop and stamped after DataInizioLettura can be read now and again in the
                    ' next run, so none are skipped but some may repeat.
                    While Not evento Is Nothing

                        ' Each record is handed over one at a time together with the log name. An
                        ' exception from it stops the whole read and leaves DataRiferimento
                        ' unchanged.
                        ProcessaEvento(evento, logName)

                        evento = logReader.ReadEvent()

                    End While

                End Using

            End Using

            ' In a custom format, "/" is the culture's date separator, so ConvertiData must read
            ' back the same form. After a failure the reference stays, and the next run reads again.
            DataRiferimento = DataInizioLettura.ToString("dd/MM/yyyy HH:mm:ss")
            ' This end-of-task line is logged only after a complete read; the closing line in
            ' Finally follows it in every case.
            ScriviTxt(Blog.Localizer.Traduzioni.Traduci("taskmachine.finetask", m_LinguaAttiva) + macchina, "Reg")

        Catch ex As Exception

            ScriviTxt(Blog.Localizer.Traduzioni.Traduci("taskmachine.errorda", m_LinguaAttiva) + macchina & ": " & ex.Message, "Reg")

            ' IsLoading is also cleared in Finally, so it ends False on both paths.
            IsLoading = False

        Finally

            ' Finally runs after success and after failure, so every run ends with this closing
            ' line, after either the end-of-task line or the error line.
            ScriviTxt(Blog.Localizer.Traduzioni.Traduci("taskmachine.chisuratask", m_LinguaAttiva) + macchina, "Reg")
            IsLoading = False

        End Try

    End Sub

End Class
