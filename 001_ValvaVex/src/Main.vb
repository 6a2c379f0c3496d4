' Gathers facts about Windows machines and saves them as XML records whose values are passed
' through CryXml.EncryptData: local users with their groups, scheduled tasks, free space on C:,
' and total disk throughput. Each record writer reloads the whole target file, appends one LogItem
' and rewrites it as UTF-16. The CaricaTask and CaricaUtentiMacchina methods build a file under
' "tmp" and then move it to "out". A timer handler stops the process during the 01:00 minute,
' starts worker threads once the routine time has passed, and starts BlogTransfer.exe if it is not
' already running. A second timer reloads folder and process name lists from XML files beside the
' executable.
Imports System.IO
Imports System.Xml
Imports System.Timers
Imports System.Management
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.Win32.TaskScheduler

Imports System.Threading

Partial Public Class Main
#Region "Property"
    ''' <summary>
    ''' Cleared during the 01:00 minute just before the process exits; the end of OnTimedEvent reads
    ''' it to log "AutoClose".
    ''' </summary>
    Private Shared m_run As Boolean
    ''' <summary>
    ''' Folder names read from the CARTELLA column of CartelleExport.xml; rebuilt on each reload.
    ''' </summary>
    Private Shared cartelleList As List(Of String)
    ''' <summary>
    ''' Process names read from the PROCESSO column of ProcessExport.xml; rebuilt the same way as
    ''' cartelleList.
    ''' </summary>
    Private Shared processiList As List(Of String)
    ''' <summary>
    ''' Shared timer driving the list reloads; StartFileMonitor attaches the handler and enables it.
    ''' </summary>
    Private Shared WithEvents updateTimer As Timers.Timer
#End Region

    ''' <summary>
    ''' Returns read plus write throughput of the "_Total" logical disk instance in MB/s. If the
    ''' query fails or no row has both counters, it returns 0, because the exception is swallowed.
    ''' </summary>
    Public Shared Function GetDiskUsage_WMI() As Double
        Try
            ' Calcola l'utilizzo totale del disco
            Dim searcher As New ManagementObjectSearcher("SELECT Name, DiskReadBytesPerSec, DiskWriteBytesPerSec FROM Win32_PerfFormattedData_PerfDisk_LogicalDisk WHERE Name='_Total'")
            ' The WHERE clause keeps only the aggregate row, so the first usable row decides the
            ' result.
            For Each obj As ManagementObject In searcher.Get()
                If obj("DiskReadBytesPerSec") IsNot Nothing AndAlso obj("DiskWriteBytesPerSec") IsNot Nothing Then
                    Dim readBytes As Double = Convert.ToDouble(obj("DiskReadBytesPerSec"))
                    Dim writeBytes As Double = Convert.ToDouble(obj("DiskWriteBytesPerSec"))

                    ' Conversione in MB/s
                    Dim totalUsageMB As Double = (readBytes + writeBytes) / (1024.0 * 1024.0)

                    ' Visualizzazione
                    Console.WriteLine("💾 Disk Usage (WMI): " & totalUsageMB & " MB/s")
                    Return totalUsageMB
                End If
            Next
        Catch ex As Exception
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Appends one energy LogItem to an existing XML file; Load throws if the file is absent, and
    ''' the exception is logged under "RegEnergy".
    ''' </summary>
    Private Shared Sub ScriviXmlEnergy(filename As String, pc As String, xcpu As Double, xgpu As Double, xram As Double, xdisk As Double, xtotal As Double)
        Try
            Dim xmlDoc As XmlDocument = New XmlDocument()
            xmlDoc.Load(filename)
            ' Child elements are created in the root's namespace, so they do not get an empty
            ' xmlns declaration when the root has one.
            Dim xmlns As String = xmlDoc.DocumentElement.NamespaceURI
            Dim xmlItem As XmlElement = xmlDoc.CreateElement("LogItem", xmlns)
            Dim xmlMacchina As XmlElement = xmlDoc.CreateElement("Macchina", xmlns)
            Dim xmlcpu As XmlElement = xmlDoc.CreateElement("Cpu", xmlns)
            Dim xmlgpu As XmlElement = xmlDoc.CreateElement("Gpu", xmlns)
            Dim xmlram As XmlElement = xmlDoc.CreateElement("Ram", xmlns)
            Dim xmldisk As XmlElement = xmlDoc.CreateElement("Disk", xmlns)
            Dim xmltot As XmlElement = xmlDoc.CreateElement("Total", xmlns)
            Dim xmlDate As XmlElement = xmlDoc.CreateElement("DataRilevazione", xmlns)

            ' Every field, including the numbers, is sent through EncryptData before it goes into
            ' the element text.
            xmlMacchina.InnerText = CryXml.EncryptData(pc)
            xmlcpu.InnerText = CryXml.EncryptData(xcpu)
            xmlgpu.InnerText = CryXml.EncryptData(xgpu)
            xmlram.InnerText = CryXml.EncryptData(xram)
            xmldisk.InnerText = CryXml.EncryptData(xdisk)
            xmltot.InnerText = CryXml.EncryptData(xtotal)
            ' The detection time is fixed here as "yyyy-MM-dd HH:mm:ss", so it does not depend on
            ' the culture.
            xmlDate.InnerText = CryXml.EncryptData(Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))

            xmlItem.AppendChild(xmlMacchina)
            xmlItem.AppendChild(xmlcpu)
            xmlItem.AppendChild(xmlgpu)
            xmlItem.AppendChild(xmlram)
            xmlItem.AppendChild(xmldisk)
            xmlItem.AppendChild(xmltot)
            xmlItem.AppendChild(xmlDate)
            xmlDoc.DocumentElement.AppendChild(xmlItem)

            xmlDoc.PreserveWhitespace = True
            ' Opening the writer truncates the file, so the document must already be fully built
            ' in memory at this point.
            Dim tw As XmlTextWriter = New XmlTextWriter(filename, System.Text.Encoding.Unicode)

            xmlDoc.WriteTo(tw)
            tw.Close()
        Catch ex As Exception
            ScriviTxt("ScriviNotificaXml: " & ex.Message, "RegEnergy")
        End Try
    End Sub


    ''' <summary>
    ''' When the file is missing, the existing list is left as it is. A failure in ReadXml also
    ''' leaves it unchanged, but a missing CARTELLA column throws after Clear and leaves it empty.
    ''' </summary>
    Private Shared Sub CaricaCartelleDaFile()
        Try
            Dim filePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CartelleExport.xml")

            If Not File.Exists(filePath) Then Exit Sub

            Dim ds As New DataSet()
            ' ReadXml infers the schema from the file, so only the first inferred table is read.
            ds.ReadXml(filePath)

            cartelleList.Clear()
            If ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim cartella As String = row("CARTELLA").ToString()
                    cartelleList.Add(cartella)
                Next
            End If
        Catch ex As Exception
            ScriviTxt("Error On loading file XML: " & ex.Message, "Reg")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as CaricaCartelleDaFile, but for ProcessExport.xml and the PROCESSO column.
    ''' </summary>
    Private Shared Sub CaricaProcessiDaFile()
        Try
            Dim filePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProcessExport.xml")

            If Not File.Exists(filePath) Then Exit Sub

            Dim ds As New DataSet()
            ds.ReadXml(filePath)

            processiList.Clear()
            If ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim cartella As String = row("PROCESSO").ToString()
                    processiList.Add(cartella)
                Next
            End If
        Catch ex As Exception
            ScriviTxt("Error On loading file XML: " & ex.Message, "Reg")
        End Try
    End Sub

    ''' <summary>
    ''' Both lists and updateTimer must already be created, or Clear and AddHandler fail. Loading
    ''' once here fills the lists before the first Elapsed tick.
    ''' </summary>
    Public Shared Sub StartFileMonitor()
        ' Calling this method twice would attach the handler twice, so each tick would reload both
        ' files twice.
        AddHandler updateTimer.Elapsed, AddressOf AggiornaCartelle
        updateTimer.AutoReset = True
        updateTimer.Enabled = True
        CaricaCartelleDaFile()
        CaricaProcessiDaFile()
    End Sub

    ''' <summary>
    ''' Handles every tick; AutoReset = True keeps it repeating at the timer's interval.
    ''' </summary>
    Private Shared Sub AggiornaCartelle(source As Object, e As ElapsedEventArgs)
        CaricaCartelleDaFile()
        CaricaProcessiDaFile()
    End Sub

    ' Function to retrieve and display scheduled tasks
    Private Shared Sub PrendiAzioniSchedulate(m As String)
        ' Connects to the Task Scheduler of machine m with the current credentials. It walks every
        ' folder from the root, then writes the results in one pass.
        Try
            Using ts As New TaskService(m, Nothing, Nothing, Nothing, False)
                Dim taskList As New List(Of TaskInfo)()
                LeggiCartellaSchedulazioni(ts.RootFolder, m, taskList)
                CaricaTask(m, taskList)
            End Using
        Catch ex As Exception
            ScriviTxt("Error PrendiAzioniSchedulate for: " & m & ": " & ex.Message, "Reg")
        End Try
    End Sub

    ''' <summary>
    ''' Walks depth-first: the tasks of this folder are added first, then each subfolder is visited
    ''' recursively, so the list order follows the folder tree.
    ''' </summary>
    Private Shared Sub LeggiCartellaSchedulazioni(cartella As TaskFolder, macchina As String, ByRef taskList As List(Of TaskInfo))
        ' Legge le schedulazioni nella cartella corrente
        For Each task As Microsoft.Win32.TaskScheduler.Task In cartella.Tasks
            ' The try is per task, so a task whose definition can't be read is logged and skipped,
            ' and the remaining tasks are still collected.
            Try
                ' Recupera le informazioni necessarie sul task
                Dim taskName As String = task.Name
                Dim nextRunTime As DateTime = task.NextRunTime
                Dim LastRunTime As DateTime = task.LastRunTime
                Dim statoTask As String = task.State.ToString()
                Dim utenteTask As String = task.Definition.Principal.UserId
                ' Stored as 1 when the task is enabled and 0 when disabled.
                Dim StatoAttivo As Byte = If(task.Definition.Settings.Enabled, 1, 0)
                Dim categoria As String = task.Folder.Path

                ' Ottiene l'elenco delle azioni eseguibili associte al task
                Dim actionsList As New List(Of String)()
                ' Only ExecAction entries add their program path; other action types are ignored.
                For Each action As Microsoft.Win32.TaskScheduler.Action In task.Definition.Actions
                    If TypeOf action Is ExecAction Then
                        Dim execAction As ExecAction = DirectCast(action, ExecAction)
                        actionsList.Add(execAction.Path)
                    End If
                Next

                ' Example: two exec actions give "a.exe, b.exe"; no exec actions give "No Action".
                Dim AzioniEseguibili As String = If(actionsList.Count > 0, String.Join(", ", actionsList), "No Action")

                ' Crea il TaskInfo e lo aggiunge alla lista
                Dim taskInfo As New TaskInfo() With {.TaskName = taskName, .StatoTask = statoTask, .NextRunTime = nextRunTime,
                .TaskUser = utenteTask, .AzioniEseguibili = AzioniEseguibili, .StatoAttivo = StatoAttivo, .LastRunTime = LastRunTime,
                .Categoria = categoria}
                taskList.Add(taskInfo)
            Catch ex As Exception
                ScriviTxt("Task Error " & task.Name & " on " & macchina & ": " & ex.Message, "Reg")
            End Try
        Next

        ' Legge le sottocartelle ricorsivamente
        For Each sottoCartella As TaskFolder In cartella.SubFolders
            LeggiCartellaSchedulazioni(sottoCartella, macchina, taskList)
        Next
    End Sub

    ''' <summary>
    ''' Does nothing when m is empty or the list is empty or Nothing, so no empty TSK file is
    ''' produced.
    ''' </summary>
    Public Shared Sub CaricaTask(m As String, taskList As List(Of TaskInfo))
        If m <> "" Then
            If taskList IsNot Nothing AndAlso taskList.Count > 0 Then
                ' Trailing spaces are removed so that the machine name is the same in the file
                ' name and in each record.
                Dim pc As String = m.TrimEnd()
                Dim tmpFol = AppDomain.CurrentDomain.BaseDirectory + "\tmp\"
                If Not Directory.Exists(tmpFol) Then
                    Directory.CreateDirectory(tmpFol)
                End If
                Dim outFol = AppDomain.CurrentDomain.BaseDirectory + "\out\"
                If Not Directory.Exists(outFol) Then
                    Directory.CreateDirectory(outFol)
                End If
                ' The file name comes from CreaNomeFile with the "TSK--" prefix. The file is
                ' written in tmp first, so the out folder only receives a finished file.
                Dim fileOutput As String = CreaNomeFile(pc, "TSK--")
                Dim fName As String = tmpFol + fileOutput
                If Not File.Exists(fName) Then
                    IniziaXml(fName)
                End If

                ' Itero ogni oggetto TaskInfo nella lista taskList e lo salvo nel file XML
                For Each taskInfo As TaskInfo In taskList
                    ' A Nothing task user is replaced with "" through IfNull before it is written.
                    ' Each call reloads and rewrites the whole file.
                    ScriviMacchinaTaskXML(pc, taskInfo.TaskName, taskInfo.StatoTask, taskInfo.NextRunTime, IfNull(taskInfo.TaskUser, ""),
                                          taskInfo.AzioniEseguibili, taskInfo.StatoAttivo, taskInfo.LastRunTime, taskInfo.Categoria, fName)
                Next

                If File.Exists(fName) Then
                    ' File.Move throws if the destination exists. An existing file in out is
                    ' therefore overwritten by Copy, and the tmp file is then deleted.
                    If Not File.Exists(outFol + fileOutput) Then
                        File.Move(fName, outFol + fileOutput)
                    Else
                        File.Copy(fName, outFol + fileOutput, True)
                        File.Delete(fName)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the file through IniziaXml if it is missing, so it can also be called on its own.
    ''' Each call adds one LogItem with nine fields.
    ''' </summary>
    Public Shared Sub ScriviMacchinaTaskXML(macchina As String, xTask As String, statoTask As String, prossimaEsecuzione As DateTime,
                                            utenteTask As String, azioneEseguibile As String, statoAttivo As Byte, ultimaEsecuzione As DateTime,
                                            categoria As String, filename As String)
        Try
            If Not File.Exists(filename) Then
                IniziaXml(filename)
            End If

            Dim xmlDoc As XmlDocument = New XmlDocument()
            xmlDoc.Load(filename)
            Dim xmlns As String = xmlDoc.DocumentElement.NamespaceURI
            Dim xmlItem As XmlElement = xmlDoc.CreateElement("LogItem", xmlns)
            Dim xmlMacchina As XmlElement = xmlDoc.CreateElement("Nome", xmlns)
            Dim xmlTaskName As XmlElement = xmlDoc.CreateElement("NomeTask", xmlns)
            Dim xmlStatoTask As XmlElement = xmlDoc.CreateElement("StatoTask", xmlns)
            Dim xmlProssimaEsecuzione As XmlElement = xmlDoc.CreateElement("ProssimaEsecuzione", xmlns)
            Dim xmlUtenteTask As XmlElement = xmlDoc.CreateElement("UtenteTask", xmlns)
            Dim xmlAzioneEseguibile As XmlElement = xmlDoc.CreateElement("AzioneEseguibile", xmlns)
            Dim xmlstatoAttivo As XmlElement = xmlDoc.CreateElement("StatoAttivo", xmlns)
            Dim xmlUltimaEsecuzione As XmlElement = xmlDoc.CreateElement("UltimaEsecuzione", xmlns)
            Dim xmlCategoria As XmlElement = xmlDoc.CreateElement("Categoria", xmlns)

            xmlMacchina.InnerText = CryXml.EncryptData(macchina)
            xmlTaskName.InnerText = CryXml.EncryptData(xTask)
            xmlStatoTask.InnerText = CryXml.EncryptData(statoTask)
            ' DateTime and Byte values go to EncryptData directly, without any formatting by this
            ' code.
            xmlProssimaEsecuzione.InnerText = CryXml.EncryptData(prossimaEsecuzione)
            xmlUtenteTask.InnerText = CryXml.EncryptData(utenteTask)
            xmlAzioneEseguibile.InnerText = CryXml.EncryptData(azioneEseguibile)
            xmlstatoAttivo.InnerText = CryXml.EncryptData(statoAttivo)
            xmlUltimaEsecuzione.InnerText = CryXml.EncryptData(ultimaEsecuzione)
            xmlCategoria.InnerText = CryXml.EncryptData(categoria)

            xmlItem.AppendChild(xmlMacchina)
            xmlItem.AppendChild(xmlTaskName)
            xmlItem.AppendChild(xmlStatoTask)
            xmlItem.AppendChild(xmlProssimaEsecuzione)
            xmlItem.AppendChild(xmlUtenteTask)
            xmlItem.AppendChild(xmlAzioneEseguibile)
            xmlItem.AppendChild(xmlstatoAttivo)
            xmlItem.AppendChild(xmlUltimaEsecuzione)
            xmlItem.AppendChild(xmlCategoria)
            xmlDoc.DocumentElement.AppendChild(xmlItem)

            xmlDoc.PreserveWhitespace = True
            ' The rewrite uses UTF-16, the same encoding as the energy log.
            Dim tw As XmlTextWriter = New XmlTextWriter(filename, System.Text.Encoding.Unicode)
            xmlDoc.WriteTo(tw)
            tw.Close()
        Catch ex As Exception
            ScriviTxt("ScriviMacchinaTaskXML: " & ex.Message, "Reg")
        End Try
    End Sub


    ''' <summary>
    ''' Lists the local accounts of machine m through WMI, then looks each one up in the machine's
    ''' account store to get password and group data.
    ''' </summary>
    Private Shared Sub PrendiUtenti(m As String)
        Try
            ' Definizione della query WMI per ottenere gli utenti
            Dim query As String = "SELECT * FROM Win32_UserAccount WHERE LocalAccount = TRUE"

            ' Creazione del ManagementObjectSearcher per eseguire la query WMI
            Dim searcher As New ManagementObjectSearcher("\\" & m & "\root\CIMV2", query)

            ' Creazione del PrincipalContext per interrogare i gruppi di amministrazione locale
            Dim context As New PrincipalContext(ContextType.Machine, m)

            ' Creiamo una lista di tuple per l'utenteList
            Dim utenteList As New List(Of Tuple(Of String, String, Byte, Date, Date, Boolean))

            ' Eseguire la query WMI e recuperare i risultati
            For Each queryObj As ManagementObject In searcher.Get()
                ' Recupera il nome dell'utente
                Dim Utente As String = queryObj("Name").ToString()
                ' A disabled account is stored as 0 and an enabled one as 2; the value 1 is never
                ' produced here.
                Dim isAttivo As Byte = If(CBool(queryObj("Disabled")) = True, 0, 2)

                ' Ricerca l'utente nel PrincipalContext
                Dim user As UserPrincipal = UserPrincipal.FindByIdentity(context, IdentityType.SamAccountName, Utente)
                ' Accounts that WMI lists but the principal lookup cannot find are only logged and
                ' get no record.
                If user IsNot Nothing Then
                    ' Recupera le informazioni specifiche dell'utente
                    Dim lastPassword As Date = user.LastPasswordSet.GetValueOrDefault(CDate("01/01/1900"))
                    Dim badPassword As Date = user.LastBadPasswordAttempt.GetValueOrDefault(CDate("01/01/1900"))
                    Dim passwordNeverExpires As Boolean = user.PasswordNeverExpires

                    ' Aggiunge l'utente e il gruppo alla lista utenteList
                    For Each group As Principal In user.GetGroups()
                        ' Produces one tuple per group, so an account in three groups gives three
                        ' rows with the same account data.
                        utenteList.Add(Tuple.Create(Utente, group.Name, isAttivo, lastPassword, badPassword, passwordNeverExpires))
                    Next

                    ' An account with no groups still gets a single row, with an empty group name.
                    If user.GetGroups().Count = 0 Then
                        utenteList.Add(Tuple.Create(Utente, "", isAttivo, lastPassword, badPassword, passwordNeverExpires))
                    End If
                Else
                    ScriviTxt(Utente & " not found on: " & m, "Reg")
                End If
            Next

            ' Carica gli utenti nella lista
            CaricaUtentiMacchina(m, utenteList)

        Catch ex As ManagementException
            ' WMI failures are logged apart from other errors. In both cases nothing is written
            ' for this machine, because CaricaUtentiMacchina is never reached.
            ScriviTxt("WMI Error: " & ex.Message & " pc: " & m, "Reg")
        Catch ex As Exception
            ScriviTxt("General Error: " & ex.Message & " pc: " & m, "Reg")
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors CaricaTask for user tuples, using the "USR--" file prefix. Item1 to Item6 hold user,
    ''' group, active flag, last password set, last bad attempt, and never-expires.
    ''' </summary>
    Public Shared Sub CaricaUtentiMacchina(m As String, utenti As List(Of Tuple(Of String, String, Byte, Date, Date, Boolean)))
        If m <> "" Then
            If utenti IsNot Nothing AndAlso utenti.Count > 0 Then
                ' Trimmed for the same reason as in CaricaTask: file name and records must carry
                ' the same machine name.
                Dim pc As String = m.TrimEnd()
                Dim tmpFol = AppDomain.CurrentDomain.BaseDirectory + "\tmp\"
                If Not Directory.Exists(tmpFol) Then
                    Directory.CreateDirectory(tmpFol)
                End If
                Dim outFol = AppDomain.CurrentDomain.BaseDirectory + "\out\"
                If Not Directory.Exists(outFol) Then
                    Directory.CreateDirectory(outFol)
                End If
                ' The same machine name and prefix give the same file name, so a later run
                ' replaces the file in out.
                Dim fileOutput As String = CreaNomeFile(pc, "USR--")
                Dim fName As String = tmpFol + fileOutput
                If Not File.Exists(fName) Then
                    IniziaXml(fName)
                End If

                ' Itero ogni oggetto Utente nella lista utenti e lo salvo nel file XML
                For Each utente As Tuple(Of String, String, Byte, Date, Date, Boolean) In utenti
                    ' The tuple fields are passed in order, so changing the tuple layout means
                    ' changing this call and the XML writer together.
                    ScriviMacchinaUtenteXML(pc, utente.Item1, utente.Item2, utente.Item3, utente.Item4, utente.Item5, utente.Item6, fName)
                Next

                ' Sposta il file avviso nella cartella "out" e se già presente copia il file per sovrascriverlo
                If File.Exists(fName) Then
                    ' The move and copy logic is the same as in CaricaTask.
                    If Not File.Exists(outFol + fileOutput) Then
                        File.Move(fName, outFol + fileOutput)
                    Else
                        File.Copy(fName, outFol + fileOutput, True)
                        File.Delete(fName)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one user-and-group pair per LogItem, with seven fields.
    ''' </summary>
    Public Shared Sub ScriviMacchinaUtenteXML(macchina As String, utente As String, gruppo As String, IsAttivo As Byte, LastPassword As Date, BadPassword As Date, PasswordNeverExpire As Boolean, filename As String)
        Try
            If Not File.Exists(filename) Then
                IniziaXml(filename)
            End If
            Dim xmlDoc As XmlDocument = New XmlDocument()
            xmlDoc.Load(filename)
            Dim xmlns As String = xmlDoc.DocumentElement.NamespaceURI
            Dim xmlItem As XmlElement = xmlDoc.CreateElement("LogItem", xmlns)
            Dim xmlMacchina As XmlElement = xmlDoc.CreateElement("Nome", xmlns)

            Dim xmlUtente As XmlElement = xmlDoc.CreateElement("Utente", xmlns)
            Dim xmlGruppo As XmlElement = xmlDoc.CreateElement("Gruppo", xmlns)
            Dim xmlAttivo As XmlElement = xmlDoc.CreateElement("Attivo", xmlns)
            Dim xmlLastPassword As XmlElement = xmlDoc.CreateElement("LastPassword", xmlns)
            Dim xmlBadPassword As XmlElement = xmlDoc.CreateElement("BadPassword", xmlns)
            Dim xmlPasswordNeverExpire As XmlElement = xmlDoc.CreateElement("PasswordNeverExpire", xmlns)

            xmlMacchina.InnerText = CryXml.EncryptData(macchina)
            xmlUtente.InnerText = CryXml.EncryptData(utente)
            xmlGruppo.InnerText = CryXml.EncryptData(gruppo)
            ' The active flag is written as its Byte value: 0 or 2, as set in PrendiUtenti.
            xmlAttivo.InnerText = CryXml.EncryptData(IsAttivo)
            xmlLastPassword.InnerText = CryXml.EncryptData(LastPassword)
            xmlBadPassword.InnerText = CryXml.EncryptData(BadPassword)
            xmlPasswordNeverExpire.InnerText = CryXml.EncryptData(PasswordNeverExpire)

            xmlItem.AppendChild(xmlMacchina)
            xmlItem.AppendChild(xmlUtente)
            xmlItem.AppendChild(xmlGruppo)
            xmlItem.AppendChild(xmlAttivo)
            xmlItem.AppendChild(xmlLastPassword)
            xmlItem.AppendChild(xmlBadPassword)
            xmlItem.AppendChild(xmlPasswordNeverExpire)
            xmlDoc.DocumentElement.AppendChild(xmlItem)

            xmlDoc.PreserveWhitespace = True
            ' As in the other writers, the whole document is written back over the file.
            Dim tw As XmlTextWriter = New XmlTextWriter(filename, System.Text.Encoding.Unicode)
            xmlDoc.WriteTo(tw)
            tw.Close()
        Catch ex As Exception
            ScriviTxt("ScriviMacchinaUtenteXML: " & ex.Message, "Reg")
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback. It stops the process at 01:00, starts the worker threads once the routine
    ''' time has passed, and then always tries to start the transfer program.
    ''' </summary>
    Private Shared Sub OnTimedEvent(source As Object, e As System.Timers.ElapsedEventArgs)
        Dim pathRT As String = ""
        Try
            ' The check matches the whole minute 01:00, so any tick in that minute ends the
            ' process with exit code 1.
            If DateTime.Now.Hour = 1 And DateTime.Now.Minute = 0 Then
                m_run = False
                ScriviTxt("RT AutoStop", "Reg")
                Environment.Exit(1)
            End If

            Dim setupRoutine As DateTime = GetDataRoutineOrDefault()
            Dim parsedRoutine As DateTime

            ' The routine DateTime is turned back into a string and parsed again; the threads
            ' start only if parsing succeeds and the current time is later.
            If Date.TryParse(setupRoutine, parsedRoutine) = True Then
                If DateTime.Now > setupRoutine Then
                    ScriviTxt("Start Routine " & parsedRoutine, "Reg")
                    If m_AbilitaInventari Then
                        ' The four threads are background threads, so they do not keep the process
                        ' alive when Environment.Exit runs or the foreground threads end.
                        Dim InventoryThread As New Thread(AddressOf Inventory)
                        InventoryThread.IsBackground = True
                        InventoryThread.Start()

                        Dim RemoteApplicationThread As New Thread(AddressOf RemoteApplication)
                        RemoteApplicationThread.IsBackground = True
                        RemoteApplicationThread.Start()

                        Dim LogPrintThread As New Thread(AddressOf LogPrint)
                        LogPrintThread.IsBackground = True
                        LogPrintThread.Start()

                        Dim LogPowerShellThread As New Thread(AddressOf LogPowerShell)
                        LogPowerShellThread.IsBackground = True
                        LogPowerShellThread.Start()
                    End If

                    ' Stores the current time plus one hour. A routine that runs at 14:20 stores
                    ' 15:20.
                    ConfigStateManager.UltimaRoutine = DateTime.Now.AddHours(1).ToString()
                End If
            End If

        Catch ex As Exception
            ScriviTxt("OnTimedEvent " & ex.Message, "Reg")
        End Try

        ' This part is outside the first try, so it runs on every tick even if the routine part
        ' failed.
        pathRT = AppDomain.CurrentDomain.BaseDirectory + "\BlogTransfer.exe"

        If File.Exists(pathRT) = True Then
            ' The exe is started only when no process with its name is running, which prevents
            ' duplicate copies.
            If ControllaAltreIstanze("BlogTransfer.exe") = False Then
                Process.Start(pathRT)
                ScriviTxt("RT Tranfer Start", "Reg")
            Else
                ScriviTxt("RT Tranfer already running", "Reg")
            End If
        Else
            ScriviTxt("RT Tranfer not found", "Reg")
        End If

        Try
            ' m_run can only be False here if the process has not already exited at 01:00.
            If Not m_run Then ScriviTxt("AutoClose", "Reg")
        Catch ex As Exception
            ScriviTxt("Errore: " & ex.Message, "Reg")
            Environment.Exit(1)
        End Try
    End Sub

    ''' <summary>
    ''' "BlogTransfer.exe" becomes "blogtransfer", which is the form GetProcessesByName expects: no
    ''' extension.
    ''' </summary>
    Private Shared Function ControllaAltreIstanze(modulo As String) As Boolean
        Return Process.GetProcessesByName(LCase((Path.GetFileNameWithoutExtension(LCase(modulo))))).Length > 0
    End Function

    ''' <summary>
    ''' Returns the free space on drive C: of machine m in whole GB, using an encrypted
    ''' (PacketPrivacy) connection that impersonates the caller.
    ''' </summary>
    Private Shared Function CaricaInfoDisco(m As String) As Long
        Dim diskSpace As Long = 0

        Try
            Dim hostname As String = m
            Dim deviceID As String = "C:"

            ' Creazione della connessione al namespace della macchina remota
            Dim scope As New ManagementScope(String.Format("\\{0}\root\cimv2", hostname))
            scope.Options.Authentication = AuthenticationLevel.PacketPrivacy
            scope.Options.Impersonation = ImpersonationLevel.Impersonate
            ' Connect is called explicitly, so authentication or network errors are raised here
            ' and logged below.
            scope.Connect()

            ' Creazione della query per recuperare il disco C:
            Dim query As New SelectQuery(String.Format("SELECT * FROM Win32_LogicalDisk WHERE DeviceID='{0}'", deviceID))

            ' Esecuzione della query
            Dim searcher As New ManagementObjectSearcher(scope, query)
            ' The DeviceID filter matches one disk; if no disk matches, the value stays 0.
            For Each disk As ManagementObject In searcher.Get()
                ' Calcolo della dimensione del disco in GB
                diskSpace = CLng(disk("FreeSpace")) / 1024 / 1024 / 1024
            Next
            ' The result is returned only from inside the try.
            Return diskSpace
        Catch ex As Exception
            ' Gestione delle eccezioni
            ScriviTxt("CaricaInfoDisco: " & ex.Message, "Reg")
        End Try
    End Function

End Class
