' Collects remote-access session records from the local logs of Iperius Remote, TeamViewer and
' Supremo, turns each record into an event through ScriviXml, and then archives the log that was
' read. Each reader follows the same path. It finds the log with a Verifica or Cerca helper and
' parses it with TextFieldParser. It writes events into a time-stamped RT--*.xml work file under
' tmp and moves that file into out. Finally it copies the source log to a suffixed name and
' deletes the original once the copy exists. The readers share the cancellation source cts, the
' flag m_run (cleared on cancellation or on an error reaching the outer Catch), m_PC and
' m_LinguaAttiva. Malformed lines are logged and skipped, while any other exception raised while
' reading ends the whole reader.
Imports Blog.Localizer
Imports Microsoft.Win32
Imports System.DirectoryServices
Imports System.Management
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Xml
Imports Task = System.Threading.Tasks.Task
Imports System.IO
Imports System.Windows.Forms
Imports BlogEvents
Imports Microsoft.Win32.TaskScheduler
Imports System.DirectoryServices.AccountManagement
Imports TcpComm
Imports Kjs.AppLife.Update.Controller

Partial Public Class Main

    ''' <summary>
    ''' Reads every file in the Iperius log folder line by line and turns each line that holds one
    ''' of five markers into an event. After each file is read, it is moved into an Archivio
    ''' subfolder.
    ''' </summary>
    Private Shared Sub PrendiIperius()
        Try
            ' VerificaPathIperius returns an empty string when the folder is absent, and then the
            ' whole body is skipped.
            Dim Path As String = VerificaPathIperius(Environment.MachineName)

            Dim IdEvento As Integer = 0
            ' Utente is declared outside both loops. A name taken from a "Username:" line is
            ' therefore reused for every later line and file until another such line appears.
            Dim Utente As String = String.Empty


            ' Time parts are not zero-padded, so at 9:05:03.007 the name is "RT--9537.xml". One
            ' work file collects the events of all files read in this call.
            Dim fileOutput As String = "RT--" & DateTime.Now.Hour & DateTime.Now.Minute & DateTime.Now.Second & DateTime.Now.Millisecond & ".xml"
            Dim PathLavoro As String = AppDomain.CurrentDomain.BaseDirectory + "\tmp\"
            Dim PathOUT As String = AppDomain.CurrentDomain.BaseDirectory + "\out\"
            If Not IO.Directory.Exists(PathOUT) Then
                IO.Directory.CreateDirectory(PathOUT)
            End If

            Dim pathcompleto As String = PathLavoro + fileOutput

            If Path <> "" Then
                If Not IO.Directory.Exists(Path) Then Exit Sub
                For Each fileName As String In IO.Directory.GetFiles(Path)

                    Using MyReader As New FileIO.TextFieldParser(fileName)
                        MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.FixedWidth
                        Do While MyReader.EndOfData = False
                            Try
                                Dim testo As String = MyReader.ReadLine()

                                ' tempo is later converted with CDate. A line that yields no valid
                                ' date makes CDate throw, and the inner Catch takes only
                                ' MalformedLineException. The exception therefore reaches the
                                ' outer Catch, which ends the run and clears m_run.
                                Dim tempo As String = Globals.GetStringa(testo, ";")
                                Dim messaggio As String = Globals.GetStringaLeft(testo, "]").TrimStart
                                ' The ID is only the current millisecond, 0 to 999, so it can
                                ' repeat between lines.
                                Dim eventRecordID = DateTime.Now.Millisecond.ToString
                                Dim scrivi As Boolean = False
                                Dim operazione As Byte = 0

                                ' These checks are independent and the last match wins. For
                                ' example, a line with both "logged in" and "Remote user" is sent
                                ' as operazione 3.
                                If InStr(messaggio, "Username:") > 0 Then
                                    Utente = Globals.GetStringaLeft(messaggio, ":").TrimStart
                                    scrivi = True
                                End If
                                If InStr(messaggio, "Process") > 0 Then
                                    scrivi = True
                                End If
                                If InStr(messaggio, "logged in") > 0 Then
                                    scrivi = True
                                    operazione = 1
                                End If
                                If InStr(messaggio, "logged out") > 0 Then
                                    scrivi = True
                                    operazione = 2
                                End If
                                If InStr(messaggio, "Remote user") > 0 Then
                                    scrivi = True
                                    operazione = 3
                                End If
                                ' Each operazione value picks an event code and label: 0 gives I0
                                ' Process, 1 gives I1 Login, 2 gives I2 Logoff, 3 gives I3 Remote.
                                ' All other arguments are identical, with Utente passed both as
                                ' user and as the thirteenth argument.
                                If scrivi Then
                                    If operazione = 0 Then
                                        ScriviXml("I0", "IperiusRemote", "8", m_PC, m_PC, Utente, CDate(tempo), messaggio, "Process: Iperius", 1, 0, "", Utente, eventRecordID, "", -1, pathcompleto)
                                    Else
                                        If operazione = 1 Then
                                            ScriviXml("I1", "IperiusRemote", "8", m_PC, m_PC, Utente, CDate(tempo), messaggio, "Login: Iperius", 1, 0, "", Utente, eventRecordID, "", -1, pathcompleto)
                                        Else
                                            If operazione = 2 Then
                                                ScriviXml("I2", "IperiusRemote", "8", m_PC, m_PC, Utente, CDate(tempo), messaggio, "Logoff: Iperius", 1, 0, "", Utente, eventRecordID, "", -1, pathcompleto)
                                            Else
                                                If operazione = 3 Then
                                                    ScriviXml("I3", "IperiusRemote", "8", m_PC, m_PC, Utente, CDate(tempo), messaggio, "Remote: Iperius", 1, 0, "", Utente, eventRecordID, "", -1, pathcompleto)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                IdEvento += 1

                                ' Exit For leaves the file loop. The partly read file is not
                                ' archived, so it is read again, and no later file is opened.
                                If cts.Token.IsCancellationRequested Then
                                    ScriviTxt("IsCancellationRequested", "RegRemote")
                                    m_run = False
                                    Exit For
                                End If
                            Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                                ' A malformed line is logged and skipped, and reading goes on with
                                ' the next line.
                                ScriviTxt("Err Iperius: " & ex.Message, "RegRemote")
                            End Try
                        Loop
                    End Using
                    Try
                        ' The suffix joins day, month, year, hour, minute and second without
                        ' padding, so two archives made in the same second get the same name.
                        ' File.Copy without overwrite then throws, the Catch logs it, and the
                        ' source file stays in place for the next run.
                        Dim AppendoFile As String = DateTime.Now.Day & DateTime.Now.Month & DateTime.Now.Year & DateTime.Now.Hour & DateTime.Now.Minute & DateTime.Now.Second
                        Dim PathArchivio As String = Path & "\Archivio\"
                        If Not IO.Directory.Exists(PathArchivio) Then IO.Directory.CreateDirectory(PathArchivio)
                        Dim nomeFile = Globals.GetStringaLeft(fileName, "\")
                        ' The source file is deleted only after its copy is seen on disk, so a
                        ' failed copy never loses the log.
                        System.IO.File.Copy(fileName, PathArchivio & "\" & nomeFile & "_" & AppendoFile)
                        If System.IO.File.Exists(PathArchivio & "\" & nomeFile & "_" & AppendoFile) Then
                            System.IO.File.Delete(fileName)
                        End If
                    Catch ex As Exception
                        ScriviTxt(Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
                    End Try
                Next fileName
                ' The work file is handed on only if it exists. File.Move does not replace an
                ' existing file, so when out already holds that name the file is copied with
                ' overwrite and the work copy is deleted.
                If System.IO.File.Exists(pathcompleto) Then
                    If Not System.IO.File.Exists(PathOUT & fileOutput) Then
                        System.IO.File.Move(pathcompleto, PathOUT & fileOutput)
                    Else
                        System.IO.File.Copy(pathcompleto, PathOUT & fileOutput, True)
                        System.IO.File.Delete(pathcompleto)
                    End If
                End If
            End If

        Catch ex As Exception
            m_run = False
            ScriviTxt(Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
        End Try
    End Sub
    Private Shared Sub PrendiTeamViewerServer()
        Dim Message As String
        Dim macchina As String = Environment.MachineName
        Try
            Dim Path As String = "C:\users\"


            Dim fileOutput As String = "RT--" & DateTime.Now.Hour & DateTime.Now.Minute & DateTime.Now.Second & DateTime.Now.Millisecond & ".xml"
            Dim PathLavoro As String = AppDomain.CurrentDomain.BaseDirectory + "\tmp\"
            Dim PathOUT As String = AppDomain.CurrentDomain.BaseDirectory + "\out\"
            If Not IO.Directory.Exists(PathOUT) Then
                IO.Directory.CreateDirectory(PathOUT)
            End If

            Dim pathcompleto As String = PathLavoro + fileOutput


            If IO.Directory.Exists(Path) Then
                Dim cartelleUtente() As String = IO.Directory.GetDirectories(Path)
                For Each cartellaUtente As String In cartelleUtente
                    Dim fileName = cartellaUtente & "\appdata\roaming\teamviewer\Connections.txt"
                    If IO.File.Exists(fileName) Then
                        Using MyReader As New FileIO.TextFieldParser(fileName)
                            MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.FixedWidth
                            ' Columns are used by position: 0 PC, 1 start time, 2 end time, 3
                            ' user, 4 source machine, 5 session code.
                            MyReader.SetFieldWidths(32, 32, 32, 32, 32, 32)
                            Dim currentRowFields As String()
                            Do While MyReader.EndOfData = False
                                Try
                                    currentRowFields = MyReader.ReadFields()


                                    Dim PC As String = currentRowFields(0)
                                    Dim User As String = currentRowFields(3)
                                    Dim Pcfrom As String = currentRowFields(4)

                                    Dim dalle As String = currentRowFields(1)
                                    Dim alle As String = currentRowFields(2)

                                    Dim codice As String = currentRowFields(5)
                                    Message = Traduci("tasktv.teamviewer.server", m_LinguaAttiva) & PC & Traduci("tasktv.teamviewer.utente", m_LinguaAttiva) & User & Traduci("tasktv.dalle", m_LinguaAttiva) & dalle & Traduci("tasktv.alle", m_LinguaAttiva) & alle & " " & Traduci("tasktv.sessioneunivoca", m_LinguaAttiva) & " " & codice

                                    ' An empty user column gives Tipo 0 and any other value gives
                                    ' Tipo 1. User is passed both as user and as the twelfth
                                    ' ScriviXml argument, and codice as the thirteenth.
                                    Dim Tipo As Byte = 1
                                    If User = "" Then Tipo = 0
                                    Dim eventRecordID = DateTime.Now.Millisecond.ToString
                                    ' CDate(dalle) throws on a start column that is not a date.
                                    ' That exception escapes the inner Catch and stops the scan of
                                    ' all remaining profiles.
                                    ScriviXml("TV", Pcfrom, "8", PC, m_PC, User, CDate(dalle), Message, "Login: TeamViewer Remote", 1, Tipo, User, codice, eventRecordID, "", -1, pathcompleto)
                                    If cts.Token.IsCancellationRequested Then
                                        ScriviTxt("IsCancellationRequested", "RegRemote")
                                        m_run = False
                                        ' Exit For leaves the profile loop. The current file is
                                        ' therefore not renamed, and later profiles are not read.
                                        Exit For
                                    End If
                                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                                    ScriviTxt("Err TeamViewer Remote: " & ex.Message, "RegRemote")

                                End Try
                            Loop
                        End Using
                        Try
                            Dim AppendoFile As String = DateTime.Now.Day & DateTime.Now.Month & DateTime.Now.Year & DateTime.Now.Hour & DateTime.Now.Minute & DateTime.Now.Second
                            ' The renamed copy stays beside the log. Only a file named exactly
                            ' Connections.txt is looked for, so archived copies are never read
                            ' again.
                            System.IO.File.Copy(fileName, fileName & "_" & AppendoFile)
                            If System.IO.File.Exists(fileName & "_" & AppendoFile) Then
                                System.IO.File.Delete(fileName)
                            End If
                        Catch ex As Exception
                            ScriviTxt(Traduci("Err TeamViewer Remote", m_LinguaAttiva) & ex.Message, "RegRemote")
                        End Try


                    End If

                Next cartellaUtente
                ' Same hand-off of the work file to out as in PrendiIperius, with overwrite when
                ' the name is taken.
                If System.IO.File.Exists(pathcompleto) Then
                    If Not System.IO.File.Exists(PathOUT & fileOutput) Then
                        System.IO.File.Move(pathcompleto, PathOUT & fileOutput)
                    Else
                        System.IO.File.Copy(pathcompleto, PathOUT & fileOutput, True)
                        System.IO.File.Delete(pathcompleto)
                    End If
                End If

            End If
        Catch ex As Exception
            m_run = False
            ScriviTxt(Traduzioni.Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
        End Try
    End Sub
    ''' <summary>
    ''' Finds the TeamViewer incoming-connections log by trying version folders from 10 down to 5,
    ''' then reads it as tab-separated rows and writes one client-login event per row. It moves the
    ''' work file to out and archives the log beside itself with a time-stamp suffix. The Finally
    ''' line is logged on every exit, errors included.
    ''' </summary>
    Public Shared Sub CaricaTeamViewer()
        Dim macchina As String = Environment.MachineName
        Dim PathLavoro As String = AppDomain.CurrentDomain.BaseDirectory + "\tmp\"
        If Not IO.Directory.Exists(PathLavoro) Then
            IO.Directory.CreateDirectory(PathLavoro)
        End If
        Dim PathOUT As String = AppDomain.CurrentDomain.BaseDirectory + "\out\"
        If Not IO.Directory.Exists(PathOUT) Then
            IO.Directory.CreateDirectory(PathOUT)
        End If

        Dim pathcompleto As String = PathLavoro & "RT--" & DateTime.Now.Hour & DateTime.Now.Minute & DateTime.Now.Second & DateTime.Now.Millisecond & ".xml"
        Dim percorsoLog As String = String.Empty

        Try
            ' The first version that yields an existing file wins. Version 10 is the unversioned
            ' teamviewer folder, so it is preferred over the Version9 to Version5 folders.
            percorsoLog = VerificaPathTeam(macchina, 10)
            If percorsoLog = "" Then percorsoLog = VerificaPathTeam(macchina, 9)
            If percorsoLog = "" Then percorsoLog = VerificaPathTeam(macchina, 8)
            If percorsoLog = "" Then percorsoLog = VerificaPathTeam(macchina, 7)
            If percorsoLog = "" Then percorsoLog = VerificaPathTeam(macchina, 6)
            If percorsoLog = "" Then percorsoLog = VerificaPathTeam(macchina, 5)
            ScriviTxt("ApriFileTV=" & percorsoLog, "RegRemote")
            If percorsoLog <> "" Then
                Using MyReader As New FileIO.TextFieldParser(percorsoLog)
                    MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    MyReader.Delimiters = New String() {vbTab}
                    Dim currentRowFields As String()
                    Do While MyReader.EndOfData = False
                        Try
                            currentRowFields = MyReader.ReadFields()
                            ' Fields are used by position: 0 and 1 name the partner (1 is also the
                            ' twelfth ScriviXml argument), 2 and 3 are start and end, 4 is the
                            ' user, 5 is the source, and 6 is the session code. A row with fewer
                            ' than seven fields throws IndexOutOfRangeException, which only the
                            ' outer Catch takes, so the run stops.
                            Dim Message As String = Traduci("tasktv.teamviewer", m_LinguaAttiva) & currentRowFields(0) & " (" & currentRowFields(1) & ") " & Traduci("tasktv.teamviewer.utente", m_LinguaAttiva) & currentRowFields(4) & Traduci("tasktv.dalle", m_LinguaAttiva) & currentRowFields(2) & Traduci("tasktv.alle", m_LinguaAttiva) & currentRowFields(3) & Traduci("tasktv.sessioneunivoca", m_LinguaAttiva) & currentRowFields(6)
                            ScriviTxt(Traduci("tasktv.mes", m_LinguaAttiva) & Message, "RegRemote")
                            Dim Tipo As Byte = 1
                            ' An empty user field gives Tipo 0; any other value keeps Tipo 1.
                            If currentRowFields(4) = "" Then
                                Tipo = 0
                            End If
                            Dim eventRecordID = DateTime.Now.Millisecond.ToString
                            ScriviXml("TV", currentRowFields(5), "8", currentRowFields(0), m_PC, currentRowFields(4), CDate(currentRowFields(2)), Message, "Login: TeamViewer Client", 1, Tipo, currentRowFields(1), currentRowFields(6), eventRecordID, "", -1, pathcompleto)
                            If cts.Token.IsCancellationRequested Then
                                ScriviTxt("IsCancellationRequested", "RegRemote")
                                m_run = False
                                ' Exit Do stops reading, but the work file is still moved to out
                                ' below. The archive step then checks the token again and leaves
                                ' the log in place.
                                Exit Do
                            End If
                        Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                            ScriviTxt("Err TeamViewer: " & ex.Message, "RegRemote")

                        End Try
                    Loop
                    If System.IO.File.Exists(pathcompleto) Then
                        ' File.Move does not overwrite, so a same-named file already in out throws
                        ' into the outer Catch. The log is then not archived.
                        System.IO.File.Move(pathcompleto, PathOUT & IO.Path.GetFileName(pathcompleto))
                    End If
                End Using
                ScriviTxt(Traduci("tasktv.finetv", m_LinguaAttiva) & macchina, "RegRemote")
                Dim AppendoFile As String = DateTime.Now.Day & DateTime.Now.Month & DateTime.Now.Year & DateTime.Now.Hour & DateTime.Now.Minute & DateTime.Now.Second
                Try
                    ' A log whose reading was cancelled is not archived, so it is read again.
                    If cts.Token.IsCancellationRequested Then Exit Try
                    ' The original log is deleted only after its time-stamped copy is seen, so a
                    ' failed copy leaves it to be read again.
                    System.IO.File.Copy(percorsoLog, percorsoLog & "_" & AppendoFile)
                    If System.IO.File.Exists(percorsoLog & "_" & AppendoFile) Then
                        System.IO.File.Delete(percorsoLog)
                    End If
                Catch ex As Exception
                    ScriviTxt(Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
                End Try
            End If


        Catch ex As Exception
            m_run = False
            ScriviTxt(Traduzioni.Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message & "Path=" & percorsoLog, "RegRemote")
        Finally
            ScriviTxt(Traduzioni.Traduci("tasktv.chiusuratv", m_LinguaAttiva) & macchina, "RegRemote")
        End Try

    End Sub
    ''' <summary>
    ''' Builds the TeamViewer log path for one version. Below 10 it is
    ''' ProgramFiles\teamviewer\VersionN\Connections_incoming.txt, and 10 or more uses the
    ''' teamviewer folder itself. If that file is missing, the same path with "Program Files (x86)"
    ''' in place of "Program Files" is tried. For versione 7 this tests Program
    ''' Files\teamviewer\Version7 first, then Program Files (x86)\teamviewer\Version7. The result is
    ''' the first existing path, or an empty string.
    ''' </summary>
    Public Shared Function VerificaPathTeam(ByVal m As String, ByVal versione As Integer) As String
        Dim Path As String = String.Empty

        Dim percorso As String = String.Empty

        If versione < 10 Then
            percorso = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\teamviewer\Version" & versione & "\Connections_incoming.txt"
        Else
            percorso = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\teamviewer\Connections_incoming.txt"
        End If

        If System.IO.File.Exists(percorso) Then
            Path = percorso

        End If
        If Path = "" Then
            percorso = percorso.Replace("Program Files", "Program Files (x86)")
            If System.IO.File.Exists(percorso) Then
                Path = percorso
            End If

        End If


        Return Path
    End Function
    ''' <summary>
    ''' Reads the Supremo incoming log, split on "[", and writes one login event per row. It then
    ''' hands the work file to out and archives the log beside itself with a time-stamp suffix,
    ''' logging the closing line in Finally on every exit.
    ''' </summary>
    Public Shared Sub CaricaSupremo()
        Dim macchina As String = Environment.MachineName
        Dim PathLavoro As String = AppDomain.CurrentDomain.BaseDirectory + "\tmp\"
        If Not IO.Directory.Exists(PathLavoro) Then
            IO.Directory.CreateDirectory(PathLavoro)
        End If
        Dim PathOUT As String = AppDomain.CurrentDomain.BaseDirectory + "\out\"
        If Not IO.Directory.Exists(PathOUT) Then
            IO.Directory.CreateDirectory(PathOUT)
        End If

        Dim pathcompleto As String = PathLavoro & "RT--" & DateTime.Now.Hour & DateTime.Now.Minute & DateTime.Now.Second & DateTime.Now.Millisecond & ".xml"


        Dim percorsoLog As String = String.Empty

        Try


            ' An empty result means the log is absent, and nothing is read or archived.
            percorsoLog = VerificaPathSupremo("")
            ' aggiuntaRiga is the index of the field that holds the timestamp. It lives outside
            ' the loop and only ever grows, so once a row shifts it, the new offset applies to
            ' every later row.
            Dim aggiuntaRiga As Integer = 0
            If percorsoLog <> "" Then
                Using MyReader As New FileIO.TextFieldParser(percorsoLog)
                    MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    MyReader.Delimiters = New String() {"["}
                    Dim currentRow As String()
                    Do While MyReader.EndOfData = False
                        Try
                            currentRow = MyReader.ReadFields()
                            ' A line that begins with "[" splits into an empty field 0 followed by
                            ' the timestamp. The "20" check fails on the empty field and the
                            ' offset moves to 1. Every later row whose field at the offset does
                            ' not start with "20" moves it on again.
                            If Not Strings.Left(currentRow(aggiuntaRiga).TrimEnd, 2) = "20" Then aggiuntaRiga += 1
                            Dim PCFrom As String = currentRow(aggiuntaRiga + 1).Trim
                            ' Right with Length - 4 drops the first four characters of the source
                            ' field. A field shorter than four gives a negative length, so Right
                            ' throws and the outer Catch ends the run.
                            PCFrom = Right(PCFrom, PCFrom.Length - 4)


                            PCFrom = Globals.GetStringa(PCFrom, " ")
                            Dim Utente As String = Globals.GetStringaLeft(currentRow(aggiuntaRiga + 2).TrimEnd, "]").TrimStart
                            ' The first 19 characters are exactly a timestamp written as
                            ' year-month-day hours:minutes:seconds. If they are not a valid date,
                            ' CDate throws into the outer Catch.
                            Dim data As DateTime = CDate(Left(currentRow(aggiuntaRiga).TrimEnd, 19))

                            Dim Messaggio As String = Traduci("tasktv.connsupremo", m_LinguaAttiva) & PCFrom & " . " & Traduci("tasktv.lutente", m_LinguaAttiva) & Utente & Traduci("tasktv.dataora", m_LinguaAttiva) & currentRow(aggiuntaRiga).TrimEnd

                            Dim eventRecordID = DateTime.Now.Millisecond.ToString
                            ' PCFrom fills the argument slot that the other readers use for the
                            ' user name, Tipo is always 0, and only the first word of Utente is
                            ' kept, through Globals.GetStringa, as the thirteenth argument.
                            ScriviXml("Supremo", "Supremo", "8", m_PC, macchina, PCFrom, data, Messaggio, "Login: Supremo", 1, 0, "", Globals.GetStringa(Utente, " "), eventRecordID, "", -1, pathcompleto)
                            If cts.Token.IsCancellationRequested Then
                                ScriviTxt("IsCancellationRequested", "RegRemote")
                                m_run = False
                                Exit Do
                            End If

                        Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                            ScriviTxt("Err Supremo: " & ex.Message, "RegRemote")
                        End Try
                    Loop

                    ' Same hand-off of the work file to out, copying with overwrite when the name
                    ' is already taken there.
                    If System.IO.File.Exists(pathcompleto) Then
                        If Not System.IO.File.Exists(PathOUT & IO.Path.GetFileName(pathcompleto)) Then
                            System.IO.File.Move(pathcompleto, PathOUT & IO.Path.GetFileName(pathcompleto))
                        Else
                            System.IO.File.Copy(pathcompleto, PathOUT & IO.Path.GetFileName(pathcompleto), True)
                            System.IO.File.Delete(pathcompleto)
                        End If
                    End If

                End Using
                Dim AppendoFile As String = DateTime.Now.Day & DateTime.Now.Month & DateTime.Now.Year & DateTime.Now.Hour & DateTime.Now.Minute & DateTime.Now.Second
                Try
                    ' The log is deleted only after its copy is confirmed. If the copy fails, or
                    ' its reading was cancelled, the log stays and is re-read next time.
                    If cts.Token.IsCancellationRequested Then Exit Try
                    System.IO.File.Copy(percorsoLog, percorsoLog & "_" & AppendoFile)
                    If System.IO.File.Exists(percorsoLog & "_" & AppendoFile) Then
                        System.IO.File.Delete(percorsoLog)
                    End If
                Catch ex As Exception
                    ScriviTxt(Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
                End Try
                ScriviTxt(Traduci("tasktv.finesupremo", m_LinguaAttiva) & macchina, "RegRemote")
            End If
        Catch ex As Exception
            m_run = False
            ScriviTxt(Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message & "Path=" & percorsoLog, "RegRemote")
        Finally
            ' Runs in Finally, so the closing message is logged even after an error.
            ScriviTxt(Traduci("taskv.chiusurasup", m_LinguaAttiva) & macchina, "RegRemote")
        End Try

    End Sub
    ''' <summary>
    ''' Returns the Supremo incoming log path under the folder from CercaPathSupremo when that file
    ''' exists, otherwise an empty string.
    ''' </summary>
    Public Shared Function VerificaPathSupremo(ByVal m As String) As String
        Dim Path As String = String.Empty

        Dim percorso As String = String.Empty

        ' CercaPathSupremo's result ends with a backslash, and the appended "log\..." part depends
        ' on that.
        percorso = CercaPathSupremo(m) + "log\Supremo.00.Incoming.log"

        If System.IO.File.Exists(percorso) Then
            Path = percorso
        End If
        If Path = "" Then
            If System.IO.File.Exists(percorso) Then
                Path = percorso
            End If
        End If


        Return Path
    End Function
    ''' <summary>
    ''' Returns the fixed Supremo data folder, ending with a backslash.
    ''' </summary>
    Public Shared Function CercaPathSupremo(ByVal macchina As String) As String
        Dim Path As String = String.Empty

        Try

            Path = "C:\ProgramData\SupremoRemoteDesktop\"
        Catch ex As Exception

        End Try

        Return Path
    End Function
    ''' <summary>
    ''' Returns the Iperius log folder when it exists as a directory, otherwise an empty string,
    ''' which PrendiIperius treats as nothing to read.
    ''' </summary>
    Public Shared Function VerificaPathIperius(ByVal m As String) As String
        Dim Path As String = String.Empty

        Dim percorso As String = String.Empty

        percorso = CercaPathIperius(m)

        If System.IO.Directory.Exists(percorso) Then
            Path = percorso
        End If


        Return Path
    End Function
    ''' <summary>
    ''' Returns the fixed Iperius log folder, ending with a backslash.
    ''' </summary>
    Public Shared Function CercaPathIperius(ByVal macchina As String) As String
        Dim Path As String = String.Empty

        Try

            Path = "C:\ProgramData\IperiusRemote\Logs\"
        Catch ex As Exception

        End Try

        Return Path
    End Function
    ''' <summary>
    ''' Builds the Splashtop server log path under Program Files, then switches it to the Program
    ''' Files (x86) form before the existence check. Only that form is tested, and an empty string
    ''' is returned when the file is absent.
    ''' </summary>
    Public Shared Function VerificaPathSplashTopServer(ByVal m As String) As String
        Dim Path As String = String.Empty

        Dim percorso As String = String.Empty

        percorso = CercaPath(m) & "\splashtop\splashtop remote\server\log\SPlog.txt"
        percorso = percorso.Replace("Program Files", "Program Files (x86)")
        If System.IO.File.Exists(percorso) Then
            Path = percorso
        End If


        Return Path
    End Function
    ''' <summary>
    ''' Returns the path of win_client.txt in the folder from CercaPathSplashClient when the file
    ''' exists, otherwise an empty string.
    ''' </summary>
    Public Shared Function VerificaPathSplashTopClient(ByVal m As String) As String
        Dim Path As String = String.Empty

        Dim percorso As String = String.Empty

        percorso = CercaPathSplashClient(m) & "win_client.txt"
        percorso = percorso.Replace("Program Files", "Program Files (x86)")
        If System.IO.File.Exists(percorso) Then
            Path = percorso
        End If


        Return Path
    End Function
    ''' <summary>
    ''' The folder includes Environment.UserName, the account this process runs under, so only that
    ''' account's client log is found.
    ''' </summary>
    Public Shared Function CercaPathSplashClient(ByVal macchina As String) As String
        Dim Path As String = String.Empty

        Try

            Path = "C:\ProgramData\Splashtop\Splashtop Remote Client for STB\" & Environment.UserName & "\log\"
        Catch ex As Exception

        End Try

        Return Path
    End Function
    Public Shared Function CercaPath(ByVal macchina As String) As String
        Dim Path As String = String.Empty

        Try

            Path = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
        Catch ex As Exception

        End Try

        Return Path
    End Function
    ''' <summary>
    ''' Reads a named registry value as text. A missing value yields the empty default, and any
    ''' exception, such as one from a Nothing key, is swallowed and also gives an empty string.
    ''' </summary>
    Private Shared Function GetInfo(ByVal Key As RegistryKey, ByVal KeyName As String) As String
        Dim s As String = ""
        Try
            s = Key.GetValue(KeyName, String.Empty).ToString
        Catch ex As Exception

        End Try
        Return s
    End Function


End Class
