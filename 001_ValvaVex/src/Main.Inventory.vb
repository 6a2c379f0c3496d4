' Collects an inventory of the local machine and writes each part as an XML file. Inventory runs
' the collectors in a fixed order, and each collector here catches and logs its own exceptions
' through ScriviTxt, so one failure does not stop the others. The info, update and hardware
' collectors first write to a tmp folder under the application base directory, then move the
' finished file into the sibling out folder. Share permissions are instead appended, encrypted,
' straight into OutFolder. MacchinaSelezionata passes the machine name from PrendiProgrammi and
' PrendiHardware to the loaders they call, and the update and hardware loops stop early when cts
' is cancelled, clearing m_run.
Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Security.Cryptography
Imports BlogTCP
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Security.AccessControl
Imports System.Diagnostics.Eventing.Reader
Imports System.ServiceProcess
Imports System.Management
Imports System.Threading.Tasks
Imports BlogEvents
Imports Microsoft.Win32.TaskScheduler
Imports Task = Microsoft.Win32.TaskScheduler.Task
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports ValvaVex.BlogEventsSQL
Imports WUApiLib
Imports System.Runtime.InteropServices
Imports System.Runtime
Imports Blog.Netsupport.Interop
Imports Blog.Localizer
Imports Kjs.AppLife.Update.Controller


Partial Public Class Main

    ''' <summary>
    ''' Destination folder for the share-permission XML. It is joined to the file name with plain
    ''' concatenation, so it must end with a path separator.
    ''' </summary>
    Private Shared OutFolder As String
    ''' <summary>
    ''' Machine name shared between the scan methods and the loaders they call. PrendiHardware sets
    ''' it before CaricaHardware reads it, and CaricaHardware throws (and logs) if it is Nothing.
    ''' </summary>
    Private Shared MacchinaSelezionata As String

    ''' <summary>
    ''' Held in a shared field so the watcher created by LogApplication stays referenced after that
    ''' method returns, and its handler keeps receiving records.
    ''' </summary>
    Private Shared eventWatcher As EventLogWatcher


#Region "Functions Pubbliche che richiamano sotto Log"

    ''' <summary>
    ''' Maps a three-letter month abbreviation, Italian or English, to its month number without a
    ''' leading zero. For example, both "Ago" and "Aug" give "8". Any other text, including a
    ''' different letter case, matches no Case and returns an empty string.
    ''' </summary>
    Private Shared Function ConvertiMese(m As String) As String

        Dim mese As String = String.Empty

        Select Case m

            Case "Gen"
                mese = "1"

            Case "Jan"
                mese = "1"

            Case "Feb"
                mese = "2"

            Case "Mar"
                mese = "3"

            Case "Apr"
                mese = "4"

            Case "Mag"
                mese = "5"

            Case "May"
                mese = "5"

            Case "Giu"
                mese = "6"

            Case "Jun"
                mese = "6"

            Case "Lug"
                mese = "7"

            Case "Jul"
                mese = "7"

            Case "Ago"
                mese = "8"

            Case "Aug"
                mese = "8"

            Case "Set"
                mese = "9"

            Case "Sep"
                mese = "9"

            Case "Ott"
                mese = "10"

            Case "Oct"
                mese = "10"

            Case "Nov"
                mese = "11"

            Case "Dic"
                mese = "12"

            Case "Dec"
                mese = "12"

        End Select

        Return mese

    End Function

#End Region


#Region "Registers function"

    ''' <summary>
    ''' Builds the arguments for the local machine and logs the start. It then runs machine info,
    ''' programs, hardware, updates, users, scheduled tasks and shares in that order. Programs runs
    ''' before hardware, and each sets MacchinaSelezionata itself, so the order does not leave a
    ''' stale name for the hardware loader.
    ''' </summary>
    Private Shared Sub Inventory()

        Dim Arguments As Args = New Args

        Arguments.ComputerName = Environment.MachineName
        ' Passed to InstalledProgram.GetInstalledPrograms as its second argument.
        Arguments.IncludeUpdates = True

        ScriviTxt("Inventory: " & Arguments.ComputerName, "Reg")

        PrendiInfoMacchina()
        PrendiProgrammi(Arguments)
        PrendiHardware(Arguments)
        PrendiUpdates(Environment.MachineName)
        PrendiUtenti(Environment.MachineName)
        PrendiAzioniSchedulate(Environment.MachineName)
        GetSharedFoldersAndPermissions(Environment.MachineName)

    End Sub

    ''' <summary>
    ''' Connects to WMI on the named computer and lists every Win32_Share. For each share it queries
    ''' Win32_LogicalShareSecuritySetting and reads the DACL from GetSecurityDescriptor. It adds one
    ''' row per ACE containing share name, path, trustee name, domain and translated rights. An
    ''' exception anywhere skips the save step, so either all rows are saved or none.
    ''' </summary>
    Private Shared Sub GetSharedFoldersAndPermissions(computerName As String)

        Try

            Dim scope As New ManagementScope("\\" & computerName & "\root\CIMV2")
            scope.Connect()

            Dim query As New ObjectQuery("SELECT * FROM Win32_Share")
            Dim searcher As New ManagementObjectSearcher(scope, query)
            Dim shares As New List(Of Object())

            For Each shareObj As ManagementObject In searcher.Get()
                Dim shareName As String = shareObj("Name").ToString()
                ' Some shares have no Path value, and those rows store an empty string instead.
                Dim localPath As String = If(shareObj("Path") IsNot Nothing, shareObj("Path").ToString(), "")

                ' Escapes the name for a WQL string literal. Backslashes are doubled first;
                ' escaping quotes first would double the backslash just added. For example, a'b
                ' becomes a\'b.
                Dim wqlShareName As String = shareName.Replace("\", "\\").Replace("'", "\'")
                Dim q As New ObjectQuery("SELECT * FROM Win32_LogicalShareSecuritySetting WHERE Name='" & wqlShareName & "'")
                Dim s As New ManagementObjectSearcher(scope, q)

                For Each sec As ManagementObject In s.Get()
                    ' The returned out-parameters object holds the Win32_SecurityDescriptor under
                    ' "Descriptor", whose "DACL" is an array of ACE objects. A null DACL adds no
                    ' rows for that share.
                    Dim acl As ManagementBaseObject = sec.InvokeMethod("GetSecurityDescriptor", Nothing, Nothing)
                    If acl IsNot Nothing Then
                        Dim dacl = CType(CType(acl("Descriptor"), ManagementBaseObject)("DACL"), ManagementBaseObject())
                        If dacl IsNot Nothing Then
                            For Each ace As ManagementBaseObject In dacl
                                Dim trustee = CType(ace("Trustee"), ManagementBaseObject)
                                ' Trustees without a resolvable name or domain are recorded as
                                ' "UNKNOWN" instead of failing the scan.
                                Dim user As String = If(trustee("Name") IsNot Nothing, trustee("Name").ToString(), "UNKNOWN")
                                Dim domain As String = If(trustee("Domain") IsNot Nothing, trustee("Domain").ToString(), "UNKNOWN")
                                Dim access As String = TraduciPermessiShares(Convert.ToInt32(ace("AccessMask")))

                                ' Row layout by position: 0 share, 1 path, 2 user, 3 domain, 4
                                ' rights. SaveSharePermissionsToXml reads the fields back by these
                                ' indexes.
                                shares.Add(New Object() {shareName, localPath, user, domain, access})
                            Next
                        End If
                    End If
                Next
            Next

            ' Se vuoi salvare in XML come per gli utenti
            SaveSharePermissionsToXml(computerName, shares)

        Catch ex As Exception
            ScriviTxt("GetSharedFoldersAndPermissions: " & ex.Message, "Reg")
        End Try
    End Sub

    ''' <summary>
    ''' Returns without touching disk when there are no rows. Otherwise it creates the file through
    ''' IniziaXml if it is missing, loads it, and appends one LogItem per row. Existing items are
    ''' kept, so repeated runs that produce the same CreaNomeFile name accumulate rows. The whole
    ''' document is then rewritten.
    ''' </summary>
    Private Shared Sub SaveSharePermissionsToXml(macchina As String, shares As List(Of Object()))
        Try
            If shares Is Nothing OrElse shares.Count = 0 Then Exit Sub

            macchina = macchina.TrimEnd()
            Dim outPath As String = OutFolder
            If Not Directory.Exists(outPath) Then Directory.CreateDirectory(outPath)

            Dim Outfile As String = CreaNomeFile(macchina, "SHR--")
            Dim OutputFileName As String = outPath & Outfile
            If Not File.Exists(OutputFileName) Then IniziaXml(OutputFileName)

            Dim doc As New XmlDocument()
            doc.Load(OutputFileName)
            ' New elements are created in the root's namespace so they do not get an empty xmlns
            ' and fall outside the document's default namespace.
            Dim ns = doc.DocumentElement.NamespaceURI

            For Each line As Object() In shares
                Dim shareName As String = line(0).ToString()
                Dim path As String = line(1).ToString()
                Dim user As String = line(2).ToString()
                Dim domain As String = line(3).ToString()
                Dim permissions As String = line(4).ToString()

                Dim xmlItem As XmlElement = doc.CreateElement("LogItem", ns)
                Dim xmlMacchina As XmlElement = doc.CreateElement("Nome", ns)
                Dim xmlShare As XmlElement = doc.CreateElement("Condivisione", ns)
                Dim xmlPath As XmlElement = doc.CreateElement("Percorso", ns)
                Dim xmlUtente As XmlElement = doc.CreateElement("Utente", ns)
                Dim xmlDominio As XmlElement = doc.CreateElement("Dominio", ns)
                Dim xmlPermessi As XmlElement = doc.CreateElement("Permessi", ns)

                ' Every field, including the machine name, is stored only as CryXml.EncryptData
                ' output. Readers of this file must decrypt each element.
                xmlMacchina.InnerText = CryXml.EncryptData(macchina)
                xmlShare.InnerText = CryXml.EncryptData(IfNull(shareName, ""))
                xmlPath.InnerText = CryXml.EncryptData(IfNull(path, ""))
                xmlUtente.InnerText = CryXml.EncryptData(IfNull(user, ""))
                xmlDominio.InnerText = CryXml.EncryptData(IfNull(domain, ""))
                xmlPermessi.InnerText = CryXml.EncryptData(IfNull(permissions, ""))

                xmlItem.AppendChild(xmlMacchina)
                xmlItem.AppendChild(xmlShare)
                xmlItem.AppendChild(xmlPath)
                xmlItem.AppendChild(xmlUtente)
                xmlItem.AppendChild(xmlDominio)
                xmlItem.AppendChild(xmlPermessi)

                doc.DocumentElement.AppendChild(xmlItem)
            Next

            doc.PreserveWhitespace = True

            ' Encoding.Unicode writes the file as UTF-16.
            Dim writer As New XmlTextWriter(OutputFileName, Encoding.Unicode)
            doc.WriteTo(writer)
            writer.Close()

        Catch ex As Exception
            ScriviTxt("SaveSharePermissionsToXml: " & ex.Message, "Reg")
        End Try
    End Sub

    ''' <summary>
    ''' Turns a share ACE access mask into a comma-separated list of translated labels. The labels
    ''' are looked up by the key "shared.H" plus the hex bit, in the active language. For example,
    ''' 0x1200A9 has bits 0x1, 0x8, 0x20, 0x80, 0x20000 and 0x100000, which contain all of 0x120089
    ''' but not 0x10000. That gives seven labels, ending with the H120089 one.
    ''' </summary>
    Public Shared Function TraduciPermessiShares(ByVal accessMask As Integer) As String

        Dim permissions As New List(Of String)

        If (accessMask And &H1F01FF) = &H1F01FF Then
            ' Full control returns a single label, so its individual bits are not listed as well.
            Return Traduzioni.Traduci("shared.H1F01FF", m_LinguaAttiva)
        End If

        If (accessMask And &H1) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H1", m_LinguaAttiva))
        If (accessMask And &H2) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H2", m_LinguaAttiva))
        If (accessMask And &H4) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H4", m_LinguaAttiva))
        If (accessMask And &H8) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H8", m_LinguaAttiva))
        If (accessMask And &H10) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H10", m_LinguaAttiva))
        If (accessMask And &H20) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H20", m_LinguaAttiva))
        If (accessMask And &H40) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H40", m_LinguaAttiva))
        If (accessMask And &H80) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H80", m_LinguaAttiva))
        If (accessMask And &H100) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H100", m_LinguaAttiva))
        If (accessMask And &H200) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H200", m_LinguaAttiva))
        If (accessMask And &H20000) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H20000", m_LinguaAttiva))
        If (accessMask And &H10000) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H10000", m_LinguaAttiva))
        If (accessMask And &H100000) <> 0 Then permissions.Add(Traduzioni.Traduci("shared.H100000", m_LinguaAttiva))
        ' These two composite masks add their label only when all their bits are set.
        If (accessMask And &H120089) = &H120089 Then permissions.Add(Traduzioni.Traduci("shared.H120089", m_LinguaAttiva))
        If (accessMask And &H1301BF) = &H1301BF Then permissions.Add(Traduzioni.Traduci("shared.H1301BF", m_LinguaAttiva))

        ' Returns a fallback when no checked bit is set. A mask of 0 gives "Sconosciuto (0)", and
        ' a mask of only 0x40000 gives "Sconosciuto (262144)".
        Return If(permissions.Count = 0, "Sconosciuto (" & accessMask.ToString() & ")", String.Join(", ", permissions))
    End Function

    ''' <summary>
    ''' Reads the OS caption and version, CPU name, a MAC address and the BIOS serial from local
    ''' WMI. It adds the domain role, disk space from CaricaInfoDisco and the program version.
    ''' ScriviInfoWindows writes these to the tmp INF file, which is then moved to out.
    ''' </summary>
    Private Shared Sub PrendiInfoMacchina()

        Try
            Dim macchina As String = Environment.MachineName
            Dim tempPath = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            If Not Directory.Exists(tempPath) Then
                Directory.CreateDirectory(tempPath)
            End If

            Dim outPath As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not Directory.Exists(outPath) Then
                Directory.CreateDirectory(outPath)
            End If

            Dim Outfile As String = CreaNomeFile(macchina, "INF--")
            Dim OutputFileName As String = tempPath & Outfile

            Dim scope As New ManagementScope("\\.\root\cimv2")
            scope.Connect()

            Dim qOS As New ObjectQuery("SELECT * FROM Win32_OperatingSystem")
            Dim qCpu As New ObjectQuery("SELECT * FROM Win32_Processor")
            Dim qMac As New ObjectQuery("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True")
            Dim qSN As New ObjectQuery("SELECT * FROM Win32_BIOS")

            Dim osSearcher As New ManagementObjectSearcher(scope, qOS)
            Dim cpuSearcher As New ManagementObjectSearcher(scope, qCpu)
            Dim macSearcher As New ManagementObjectSearcher(scope, qMac)
            Dim sNumberSearcher As New ManagementObjectSearcher(scope, qSN)

            Dim win As String = String.Empty
            Dim ver As String = String.Empty
            Dim cpu As String = String.Empty
            Dim address As String = String.Empty
            Dim sNumber As String = String.Empty

            ' When WMI returns several instances, each loop keeps the last one's values. A null
            ' Caption, Version, Name or SerialNumber throws in ToString, is logged below, and no
            ' INF file is produced.
            For Each queryObj As ManagementObject In osSearcher.Get()
                win = queryObj("Caption").ToString()
                ver = queryObj("Version").ToString()
            Next

            For Each queryObj As ManagementObject In cpuSearcher.Get()
                cpu = queryObj("Name").ToString()
            Next

            ' Only adapters with IP enabled are queried, and the first one reporting a MAC address
            ' is used.
            For Each queryObj As ManagementObject In macSearcher.Get()
                If Not IsNothing(queryObj("MACAddress")) Then
                    address = queryObj("MACAddress").ToString()
                    Exit For
                End If
            Next

            For Each queryObj As ManagementObject In sNumberSearcher.Get()
                sNumber = queryObj("SerialNumber").ToString()
            Next

            Dim tipo As String = PrendiTipoMacchina(macchina)
            Dim spazio As Long = CaricaInfoDisco(macchina)

            Dim sVer As String = Application.ProductVersion

            ScriviInfoWindows(macchina, win, ver, cpu, address, sNumber, tipo, spazio, sVer, OutputFileName)

            ' File.Move fails if the destination exists, so an existing out file is overwritten by
            ' copy and the tmp file is then deleted. Either way, out receives the file only after
            ' it has been fully written.
            If File.Exists(OutputFileName) Then

                Dim destfile As String = outPath & Outfile
                If Not File.Exists(destfile) Then
                    File.Move(OutputFileName, destfile)
                Else
                    File.Copy(OutputFileName, destfile, True)
                    File.Delete(OutputFileName)
                End If

            End If

        Catch ex As Exception
            ScriviTxt("PrendiInfoLocale: " & ex.Message, "RegInfo")
        End Try


    End Sub

    ''' <summary>
    ''' Maps Win32_ComputerSystem.DomainRole values 0 to 5 to a label. Any other value, or a WMI
    ''' failure (which is logged with the computer name), leaves "ND".
    ''' </summary>
    Private Shared Function PrendiTipoMacchina(m As String) As String

        Dim tipoMacchina As String = "ND"

        Try
            Dim scope As New ManagementScope("\\" & m & "\root\CIMV2")
            Dim query As New ObjectQuery("SELECT * FROM Win32_ComputerSystem")
            Dim searcher As New ManagementObjectSearcher(scope, query)
            Dim collection As ManagementObjectCollection = searcher.Get()

            For Each obj As ManagementObject In collection
                Select Case Convert.ToInt32(obj("DomainRole"))
                    Case 0
                        tipoMacchina = "Workstation: StandAlone"
                    Case 1
                        tipoMacchina = "Workstation: Domain"
                    Case 2
                        tipoMacchina = "Server: StandAlone"
                    Case 3
                        tipoMacchina = "Server: Domain"
                    Case 4
                        tipoMacchina = "Backup DC"
                    Case 5
                        tipoMacchina = "Domain Controller"
                End Select
            Next


        Catch ex As Exception
            ScriviTxt("PrendiTipoMacchine: " & ex.Message & " pc: " & m, "RegInfo")
        End Try

        Return tipoMacchina

    End Function

    ''' <summary>
    ''' Searches the Windows Update Agent for both installed and not installed updates, which covers
    ''' every update the searcher knows. It writes one XML entry per update with m_PC as the machine
    ''' value, while m names the file. The staged file is then moved to out.
    ''' </summary>
    Private Shared Sub PrendiUpdates(m As String)

        Try

            Dim tempPath = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            If Not Directory.Exists(tempPath) Then
                Directory.CreateDirectory(tempPath)
            End If

            Dim outPath As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not Directory.Exists(outPath) Then
                Directory.CreateDirectory(outPath)
            End If

            Dim Outfile As String = CreaNomeFile(m, "UPD--")
            Dim OutputFileName As String = tempPath & Outfile

            Dim updateSession As New UpdateSession

            Dim searchResult As ISearchResult = updateSession.CreateUpdateSearcher().Search("IsInstalled=0 OR IsInstalled=1")
            For Each update As IUpdate In searchResult.Updates

                ScriviUpdateXml(m_PC, update.Title, update.Description, update.SupportUrl, CStr(update.LastDeploymentChangeTime), update.MsrcSeverity, CStr(update.IsInstalled), CStr(update.IsDownloaded), update.Identity.UpdateID, OutputFileName)

                ' The check follows the write, so the current update is saved before stopping. The
                ' partial file is still moved to out, and the logged count is the total found, not
                ' the number written.
                If cts.Token.IsCancellationRequested Then
                    ScriviTxt("IsCancellationRequested", "RegInfo")
                    m_run = False
                    Exit For
                End If

            Next

            ScriviTxt("UPD: Count " & searchResult.Updates.Count & " - " & m, "RegInfo")

            If File.Exists(OutputFileName) Then

                Dim destfile As String = outPath & Outfile
                If Not File.Exists(destfile) Then
                    File.Move(OutputFileName, destfile)
                Else
                    File.Copy(OutputFileName, destfile, True)
                    File.Delete(OutputFileName)
                End If

            End If


        Catch ex As Exception
            ScriviTxt("PrendiUpdates: " & ex.Message & " pc: " & m, "RegInfo")
        End Try

    End Sub

    ''' <summary>
    ''' Casts the argument to Args (a failed cast is caught and logged) and scans installed programs
    ''' for its ComputerName. The list is handed to CaricaProgrammi. MacchinaSelezionata is set
    ''' before the scan, so the failure message still names the machine.
    ''' </summary>
    Private Shared Sub PrendiProgrammi(ByVal Arguments As Object)

        Try

            Dim globalArguments As Args = CType(Arguments, Args)

            MacchinaSelezionata = globalArguments.ComputerName
            Dim listaprogrammiInst = InstalledProgram.GetInstalledPrograms(MacchinaSelezionata, globalArguments.IncludeUpdates)

            CaricaProgrammi(listaprogrammiInst)

        Catch ex As Exception
            ScriviTxt(Traduzioni.Traduci("taskmachine.autolog.scanfallito", m_LinguaAttiva) & MacchinaSelezionata & " - " & ex.Message, "RegInfo")
        End Try

    End Sub

    ''' <summary>
    ''' Always scans the local machine, whatever ComputerName the arguments carry, and sets
    ''' MacchinaSelezionata to match before CaricaHardware reads it.
    ''' </summary>
    Private Shared Sub PrendiHardware(ByVal Arguments As Object)

        Try

            Dim globalArguments As Args = CType(Arguments, Args)

            MacchinaSelezionata = Environment.MachineName

            Dim listaprogrammiInst = InstalledProgram.GetHardware(MacchinaSelezionata)

            CaricaHardware(listaprogrammiInst)

        Catch ex As Exception
            ScriviTxt(Traduzioni.Traduci("taskmachine.autolog.scanhardwarefallito", m_LinguaAttiva) & MacchinaSelezionata & " - " & ex.Message, "RegInfo")
        End Try

    End Sub

    ''' <summary>
    ''' Writes each entry of the hardware list to the tmp HWD file, then moves it to out. A Nothing
    ''' list writes nothing and logs nothing. The name is cleaned with PreparaStringaDB, the date is
    ''' reformatted with FormattaData, Circa is always "C", and the type is "S" for the
    ''' Services/Servizi group and "H" otherwise.
    ''' </summary>
    Private Shared Sub CaricaHardware(InstalledPrograms As List(Of InstalledProgram))

        Try

            If InstalledPrograms IsNot Nothing Then

                Dim macchina As String = MacchinaSelezionata.TrimEnd()

                Dim tempPath = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                If Not Directory.Exists(tempPath) Then
                    Directory.CreateDirectory(tempPath)
                End If

                Dim outPath As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
                If Not Directory.Exists(outPath) Then
                    Directory.CreateDirectory(outPath)
                End If

                Dim Outfile As String = CreaNomeFile(macchina, "HWD--")
                Dim OutputFileName As String = tempPath & Outfile

                For i As Integer = 0 To InstalledPrograms.Count - 1 Step 1

                    Dim Programma As String = PreparaStringaDB(InstalledPrograms(i).DisplayName)

                    Dim Version As String = InstalledPrograms(i).Version

                    Dim Group As String = InstalledPrograms(i).Group

                    Dim Installato As String = InstalledPrograms(i).Installed

                    If Installato <> "" Then
                        Installato = FormattaData(Installato)
                        ' CDate throws if the reformatted value is not a date. That aborts the
                        ' loop through the outer Catch and leaves the tmp file unmoved.
                        Dim DateInstSql As DateTime = CDate(Installato)
                    End If

                    Dim Circa As String = "C"
                    Dim TipoHW = "H"
                    If Group = "Services" Or Group = "Servizi" Then
                        TipoHW = "S"
                    End If

                    ScriviProgrammaXml(m_PC, Programma, Version, Group, Installato, Circa, OutputFileName, TipoHW)

                    If cts.Token.IsCancellationRequested Then
                        ScriviTxt("IsCancellationRequested", "RegInfo")
                        m_run = False
                        Exit For
                    End If

                Next

                ' Logs the list size even when cancellation stopped the loop early.
                ScriviTxt("HWD: Count " & InstalledPrograms.Count & " - " & macchina, "RegInfo")

                If File.Exists(OutputFileName) Then

                    Dim destfile As String = outPath & Outfile
                    If Not File.Exists(destfile) Then
                        File.Move(OutputFileName, destfile)
                    Else
                        File.Copy(OutputFileName, destfile, True)
                        File.Delete(OutputFileName)
                    End If

                End If

            End If

        Catch ex As Exception
            ScriviTxt(Traduzioni.Traduci("taskextra.autolog.impcaricareinfohardware", m_LinguaAttiva) & MacchinaSelezionata & " - " & ex.Message, "RegInfo")
        End Try

    End Sub

    ''' <summary>
    ''' Retries only on IOException, sleeping delay milliseconds between attempts. With the defaults
    ''' that is 3 tries and at most 1 second of waiting. Other exceptions propagate to the caller.
    ''' When the final try fails, the error is logged and IsTransfer is cleared. A retryCount below
    ''' 1 makes no attempt at all.
    ''' </summary>
    Private Shared Sub DeleteFileWithRetry(filePath As String, Optional retryCount As Integer = 3, Optional delay As Integer = 500)
        ' Tenta di cancellare il file fino a un numero massimo di volte
        For i As Integer = 1 To retryCount
            Try
                ' Cerca di cancellare il file
                File.Delete(filePath)
                ' Se va bene esci dal ciclo
                Exit For
            Catch ex As IOException
                ' Se il file è ancora in uso, aspetta e ritenta
                If i = retryCount Then
                    ' Se siamo all'ultimo tentativo, logghiamo l'errore
                    ScriviTxt("Error deleting file after retries: " & ex.Message, "Reg")
                    IsTransfer = False
                Else
                    Threading.Thread.Sleep(delay)
                End If
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Starts watching the Application event log, so each newly written record is passed to
    ''' ApplicationLog_OnEventRecordWritten. If setup fails, m_run is cleared and the error is
    ''' logged.
    ''' </summary>
    Private Shared Sub LogApplication()

        Try

            Dim application As New EventLogQuery("Application", PathType.LogName)
            eventWatcher = New EventLogWatcher(application)

            AddHandler eventWatcher.EventRecordWritten, AddressOf ApplicationLog_OnEventRecordWritten

            ' The handler is attached before enabling, so no record can arrive while no handler is
            ' attached.
            eventWatcher.Enabled = True
            ScriviTxt("Start Application con EventLogWatcher", "RegApplication")

        Catch ex As Exception
            m_run = False
            ScriviTxt("Errore RegApplication: " & ex.Message, "RegApplication")
        End Try

    End Sub

#End Region


End Class
