' Builds XML report files about a machine and keeps the application itself updated. A report file
' starts as an empty table document, and every writer reloads it, appends one LogItem whose child
' values all pass through CryXml.EncryptData, and rewrites the whole file as UTF-16.
' CaricaProgrammi drives this for a list of installed programs: it writes one record per program
' into a tmp folder under a unique name, then moves the finished file into an out folder.
' CaricaInfoDisco reads the free space on drive C: over WMI, and UpdateManager chains an
' asynchronous update check, download and apply. Most methods catch their own exceptions and log
' them through ScriviTxt.
Imports Kjs.AppLife.Update.Controller
Imports System.Xml
Imports System.IO
Imports System.Management
Imports System.Globalization
Imports Blog.Localizer

Partial Public Class Main

    ''' <summary>
    ''' Creates or overwrites filename with an XML declaration and an empty table root that declares
    ''' the xsi and xsd prefixes but no default namespace. The writers call it only when the file is
    ''' missing, so an existing report keeps its earlier records.
    ''' </summary>
    Public Shared Sub IniziaXml(filename As String)


        Dim sw As StreamWriter = File.CreateText(filename)
        sw.WriteLine("<?xml version=""1.0""?><table xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">")
        sw.WriteLine("</table>")
        sw.Flush()
        sw.Close()


    End Sub

    ''' <summary>
    ''' Writes one record per installed program into a temporary report, then publishes it to the
    ''' out folder. Nothing happens for a Nothing list. An empty list runs no iterations, so no file
    ''' is created and nothing is moved, though the count of 0 is still logged.
    ''' </summary>
    Private Shared Sub CaricaProgrammi(InstalledPrograms As List(Of InstalledProgram))
        Try
            If InstalledPrograms IsNot Nothing Then

                Dim PC As String = MacchinaSelezionata.TrimEnd

                Dim TempDir As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                If Not Directory.Exists(TempDir) Then Directory.CreateDirectory(TempDir)

                Dim OutDir As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
                If Not Directory.Exists(OutDir) Then Directory.CreateDirectory(OutDir)

                Dim FileName As String
                ' The name comes from the trimmed selected machine name and the "PRG--" prefix.
                ' The same name is used in both tmp and out, so the move below keeps it.
                FileName = CreaNomeFile(PC, "PRG--")
                Dim MyFile As String = TempDir & FileName

                For i As Integer = 0 To InstalledPrograms.Count - 1
                    ' A program whose DisplayName is Nothing makes PreparaStringaDB throw. Control
                    ' then jumps to the outer Catch, which skips the remaining programs and the
                    ' move to the out folder.
                    Dim NomeProgramma = PreparaStringaDB(InstalledPrograms(i).DisplayName)
                    Dim Versione = InstalledPrograms(i).Version
                    Dim Gruppi = InstalledPrograms(i).Group
                    Dim Installato = InstalledPrograms(i).Installed

                    ' Only a non-empty value is converted. Text that does not parse as a date is
                    ' kept as it is, and the loop goes on with the rest of this machine's list.
                    If Installato <> "" Then
                        Installato = FormattaData(Installato)
                        Dim DataInstallazione As Date
                        Date.TryParse(Installato, DataInstallazione)
                    End If

                    ' Every program record gets the same Controllo "C" and Tipo "P" values.
                    Dim Controllo = "C"
                    Dim tipo As String = "P"
                    ' Each call reloads and rewrites MyFile, so the file on disk is complete after
                    ' every program.
                    ScriviProgrammaXml(m_PC, NomeProgramma, Versione, Gruppi, Installato, Controllo, MyFile, tipo)
                    ' Cancellation is checked only after the current program has been written, so
                    ' that record is kept. Clearing m_run and leaving the loop still lets the
                    ' partial file be logged and moved below.
                    If cts.Token.IsCancellationRequested Then
                        ScriviTxt("IsCancellationRequested", "RegInfo")
                        m_run = False
                        Exit For
                    End If
                Next i
                ScriviTxt("PRG: Count " & InstalledPrograms.Count & " - " & PC, "RegInfo")

                ' File.Move throws when the destination exists. A file already in out under this
                ' name is therefore overwritten by a copy, and the temporary file is deleted
                ' afterwards.
                If File.Exists(MyFile) Then
                    If Not File.Exists(OutDir & FileName) Then
                        File.Move(MyFile, OutDir & FileName)
                    Else
                        File.Copy(MyFile, OutDir & FileName, True)
                        File.Delete(MyFile)
                    End If
                End If

            End If
        Catch ex As Exception
            ' The message combines the translated text for the active language, the selected
            ' machine and the exception message.
            ScriviTxt(Traduzioni.Traduci("taskextra.autolog.impcaricareinfomacchine", m_LinguaAttiva) & MacchinaSelezionata & " - " & ex.Message, "RegInfo")
        End Try

    End Sub

    ''' <summary>
    ''' Appends one program record with seven children: Nome, Programma, Versione, Gruppi,
    ''' Inserimento, Controllo and Tipo. Their order is fixed and every value is passed through
    ''' CryXml.EncryptData. Any failure while loading, building or writing is logged, and the call
    ''' returns normally.
    ''' </summary>
    Public Shared Sub ScriviProgrammaXml(nome As String, Programma As String, Versione As String, Gruppi As String, Inserimento As String, Controllo As String, filename As String, tipo As String)
        Try
            If Not File.Exists(filename) Then
                IniziaXml(filename)
            End If

            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(filename)


            ' New elements take the root's namespace so that they sit in the same namespace as
            ' their parent. For files made by IniziaXml this namespace is empty.
            Dim mynamespace As String = xmlDoc.DocumentElement.NamespaceURI

            Dim lItem As XmlElement
            lItem = xmlDoc.CreateElement("LogItem", mynamespace)
            Dim Nomeitem As XmlElement
            Nomeitem = xmlDoc.CreateElement("Nome", mynamespace)

            Dim Programmaitem As XmlElement
            Programmaitem = xmlDoc.CreateElement("Programma", mynamespace)
            Dim Versioneitem As XmlElement
            Versioneitem = xmlDoc.CreateElement("Versione", mynamespace)

            Dim Gruppiitem As XmlElement
            Gruppiitem = xmlDoc.CreateElement("Gruppi", mynamespace)

            Dim Inserimentoitem As XmlElement
            Inserimentoitem = xmlDoc.CreateElement("Inserimento", mynamespace)

            Dim Controlloitem As XmlElement
            Controlloitem = xmlDoc.CreateElement("Controllo", mynamespace)

            Dim tipoItem As XmlElement
            tipoItem = xmlDoc.CreateElement("Tipo", mynamespace)

            ' Here the values go to CryXml.EncryptData as given, whereas the update and Windows
            ' writers first pass them through IfNull with an empty-string fallback.
            Nomeitem.InnerText = CryXml.EncryptData(nome)
            Programmaitem.InnerText = CryXml.EncryptData(Programma)
            Versioneitem.InnerText = CryXml.EncryptData(Versione)
            Gruppiitem.InnerText = CryXml.EncryptData(Gruppi)
            Inserimentoitem.InnerText = CryXml.EncryptData(Inserimento)
            Controlloitem.InnerText = CryXml.EncryptData(Controllo)
            tipoItem.InnerText = CryXml.EncryptData(tipo)

            lItem.AppendChild(Nomeitem)
            lItem.AppendChild(Programmaitem)
            lItem.AppendChild(Versioneitem)
            lItem.AppendChild(Gruppiitem)
            lItem.AppendChild(Inserimentoitem)
            lItem.AppendChild(Controlloitem)
            lItem.AppendChild(tipoItem)
            xmlDoc.DocumentElement.AppendChild(lItem)
            xmlDoc.PreserveWhitespace = True

            ' The writer recreates the file from the in-memory document, so every earlier LogItem
            ' is written back together with the new one.
            Dim w As XmlTextWriter = New XmlTextWriter(filename, System.Text.Encoding.Unicode)

            xmlDoc.WriteTo(w)
            w.Close()
        Catch ex As Exception
            ScriviTxt("ScriviProgrammaXML: " & ex.Message, "RegInfo")

        End Try
    End Sub

    ''' <summary>
    ''' Appends one update record with nine children in a fixed order: Nome, Titolo, Descrizione,
    ''' SupportUrl, LastDate, Severity, Installed, Downloaded and Identity. It uses the same load,
    ''' append and rewrite steps as ScriviProgrammaXml.
    ''' </summary>
    Public Shared Sub ScriviUpdateXml(nome As String, Titolo As String, Descrizione As String, SupportUrl As String, LastDate As String, Severity As String, Installed As String, Downloaded As String, Identity As String, filename As String)
        Try
            If Not File.Exists(filename) Then
                IniziaXml(filename)
            End If
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(filename)

            Dim mynamespace As String = xmlDoc.DocumentElement.NamespaceURI

            Dim lItem As XmlElement
            lItem = xmlDoc.CreateElement("LogItem", mynamespace)
            Dim Nomeitem As XmlElement
            Nomeitem = xmlDoc.CreateElement("Nome", mynamespace)

            Dim Titoloitem As XmlElement
            Titoloitem = xmlDoc.CreateElement("Titolo", mynamespace)
            Dim Descrizioneitem As XmlElement
            Descrizioneitem = xmlDoc.CreateElement("Descrizione", mynamespace)

            Dim SupportUrlitem As XmlElement
            SupportUrlitem = xmlDoc.CreateElement("SupportUrl", mynamespace)

            Dim LastDateitem As XmlElement
            LastDateitem = xmlDoc.CreateElement("LastDate", mynamespace)

            Dim Severityitem As XmlElement
            Severityitem = xmlDoc.CreateElement("Severity", mynamespace)

            Dim Installeditem As XmlElement
            Installeditem = xmlDoc.CreateElement("Installed", mynamespace)

            Dim Downloadeditem As XmlElement
            Downloadeditem = xmlDoc.CreateElement("Downloaded", mynamespace)

            Dim Identityitem As XmlElement
            Identityitem = xmlDoc.CreateElement("Identity", mynamespace)

            Nomeitem.InnerText = CryXml.EncryptData(nome)


            ' Every field except nome goes through IfNull with an empty-string fallback before
            ' CryXml.EncryptData.
            Titoloitem.InnerText = CryXml.EncryptData(IfNull(Titolo, ""))
            Descrizioneitem.InnerText = CryXml.EncryptData(IfNull(Descrizione, ""))
            SupportUrlitem.InnerText = CryXml.EncryptData(IfNull(SupportUrl, ""))
            LastDateitem.InnerText = CryXml.EncryptData(IfNull(LastDate, ""))
            Severityitem.InnerText = CryXml.EncryptData(IfNull(Severity, ""))
            Installeditem.InnerText = CryXml.EncryptData(IfNull(Installed, ""))
            Downloadeditem.InnerText = CryXml.EncryptData(IfNull(Downloaded, ""))
            Identityitem.InnerText = CryXml.EncryptData(IfNull(Identity, ""))

            lItem.AppendChild(Nomeitem)
            lItem.AppendChild(Titoloitem)
            lItem.AppendChild(Descrizioneitem)
            lItem.AppendChild(SupportUrlitem)
            lItem.AppendChild(LastDateitem)
            lItem.AppendChild(Severityitem)
            lItem.AppendChild(Installeditem)
            lItem.AppendChild(Downloadeditem)
            lItem.AppendChild(Identityitem)
            xmlDoc.DocumentElement.AppendChild(lItem)
            xmlDoc.PreserveWhitespace = True

            Dim w As XmlTextWriter = New XmlTextWriter(filename, System.Text.Encoding.Unicode)
            xmlDoc.WriteTo(w)
            w.Close()


        Catch ex As Exception
            ScriviTxt("ScriviUpdateXML: " & ex.Message, "RegInfo")
        End Try
    End Sub
    ''' <summary>
    ''' Connects to root\cimv2 on the given machine and returns the free space on C: in whole
    ''' gigabytes. On any exception it logs the message and falls out of the Try, so the function
    ''' returns the Long default of 0.
    ''' </summary>
    Private Shared Function CaricaInfoDisco(macchina As String, utente As String, password As String) As Long
        Dim spazio As Long = 0
        Try
            Dim strComputer, DiskDrive As String

            strComputer = macchina
            DiskDrive = "C:"
            Dim oConn As ConnectionOptions = New ConnectionOptions
            ' Credentials are set only when both the user and the password are non-empty;
            ' otherwise the connection options carry no credentials.
            If utente <> "" And password <> "" Then
                oConn.Username = utente
                oConn.Password = password
            End If
            Dim oMs As ManagementScope = New ManagementScope(String.Format("\\{0}\root\cimv2", strComputer), oConn)
            ' Packet-privacy authentication and impersonation are set on the scope before Connect,
            ' which opens the connection with these options.
            oMs.Options.Authentication = AuthenticationLevel.PacketPrivacy
            oMs.Options.Impersonation = ImpersonationLevel.Impersonate
            oMs.Connect()

            Dim oQuery As SelectQuery = New SelectQuery(String.Format("SELECT * FROM Win32_LogicalDisk WHERE DeviceID='{0}'",
      DiskDrive))

            Dim oSearch As ManagementObjectSearcher = New ManagementObjectSearcher(oMs, oQuery)


            For Each oRet As ManagementObject In oSearch.Get

                ' Dividing with / yields a Double that is rounded when stored in the Long. For
                ' example, 53,687,091,200 bytes gives 50, and 1,610,612,736 bytes (1.5 GB) gives
                ' 2. If several rows came back, the last one would win.
                spazio = CLng(oRet("FreeSpace")) / 1024 / 1024 / 1024

            Next
            Return spazio
        Catch ex As Exception
            ScriviTxt("CaricaInfoDisco: " & ex.Message, "RegInfo")
        End Try

    End Function
    ''' <summary>
    ''' Appends one system-information record: Nome, SistemaOperativo, VersioneSistema, Cpu,
    ''' MacAddress, Seriale, Tipo, Spazio and VersioneClient. It uses the same load, append and
    ''' rewrite steps, and every field except nome goes through IfNull.
    ''' </summary>
    Public Shared Sub ScriviInfoWindows(nome As String, so As String, versione As String, cpu As String, mac As String, seriale As String, Tipo As String, spazio As Long, vclient As String, filename As String)
        Try
            If Not File.Exists(filename) Then
                IniziaXml(filename)
            End If
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(filename)

            Dim mynamespace As String = xmlDoc.DocumentElement.NamespaceURI

            Dim lItem As XmlElement
            lItem = xmlDoc.CreateElement("LogItem", mynamespace)
            Dim Nomeitem As XmlElement
            Nomeitem = xmlDoc.CreateElement("Nome", mynamespace)

            Dim SistemaOperativo As XmlElement
            SistemaOperativo = xmlDoc.CreateElement("SistemaOperativo", mynamespace)
            Dim VersioneSistema As XmlElement
            VersioneSistema = xmlDoc.CreateElement("VersioneSistema", mynamespace)

            Dim Cpuitem As XmlElement
            Cpuitem = xmlDoc.CreateElement("Cpu", mynamespace)

            Dim MacAddress As XmlElement
            MacAddress = xmlDoc.CreateElement("MacAddress", mynamespace)

            Dim Serialeitem As XmlElement
            Serialeitem = xmlDoc.CreateElement("Seriale", mynamespace)
            Dim Tipoitem As XmlElement
            Tipoitem = xmlDoc.CreateElement("Tipo", mynamespace)

            Dim Spazioitem As XmlElement
            Spazioitem = xmlDoc.CreateElement("Spazio", mynamespace)

            Dim VersioneClient As XmlElement
            VersioneClient = xmlDoc.CreateElement("VersioneClient", mynamespace)

            Nomeitem.InnerText = CryXml.EncryptData(nome)

            SistemaOperativo.InnerText = CryXml.EncryptData(IfNull(so, ""))
            VersioneSistema.InnerText = CryXml.EncryptData(IfNull(versione, ""))
            Cpuitem.InnerText = CryXml.EncryptData(IfNull(cpu, ""))
            MacAddress.InnerText = CryXml.EncryptData(IfNull(mac, ""))
            Serialeitem.InnerText = CryXml.EncryptData(IfNull(seriale, ""))
            Tipoitem.InnerText = CryXml.EncryptData(IfNull(Tipo, ""))
            Spazioitem.InnerText = CryXml.EncryptData(IfNull(spazio, ""))
            VersioneClient.InnerText = CryXml.EncryptData(IfNull(vclient, ""))

            lItem.AppendChild(Nomeitem)
            lItem.AppendChild(SistemaOperativo)
            lItem.AppendChild(VersioneSistema)
            lItem.AppendChild(Cpuitem)
            lItem.AppendChild(MacAddress)
            lItem.AppendChild(Serialeitem)
            lItem.AppendChild(Tipoitem)
            lItem.AppendChild(Spazioitem)
            lItem.AppendChild(VersioneClient)
            xmlDoc.DocumentElement.AppendChild(lItem)
            xmlDoc.PreserveWhitespace = True

            Dim w As XmlTextWriter = New XmlTextWriter(filename, System.Text.Encoding.Unicode)
            xmlDoc.WriteTo(w)
            w.Close()


        Catch ex As Exception
            ScriviTxt("ScriviInfoWindows: " & ex.Message, "RegInfo")
        End Try
    End Sub
    ''' <summary>
    ''' Doubles each single quote, turns each comma into a period, then trims. For example, "
    ''' O'Neil, Tools " becomes "O''Neil. Tools".
    ''' </summary>
    Public Shared Function PreparaStringaDB(inp As String) As String
        Return inp.Replace("'", "''").Replace(",", ".").Trim
    End Function
    ''' <summary>
    ''' Joins the prefix, the machine name, the current hour, minute, second and millisecond, a
    ''' random number and "-RT.xml". The time parts are not zero-padded. For example, PC01 at
    ''' 9:05:07.042 with 517 gives "PRG--PC0195742517-RT.xml".
    ''' </summary>
    Public Shared Function CreaNomeFile(PC As String, prefisso As String) As String
        Dim Nome As String = String.Empty
        Dim casuale As New System.Random
        Dim numeroCasuale As Integer
        ' Random.Next excludes its upper bound, so the suffix lies between 100 and 998.
        numeroCasuale = casuale.Next(100, 999)

        Nome = prefisso & PC & Date.Now.Hour & Date.Now.Minute & Date.Now.Second & Date.Now.Millisecond & numeroCasuale & "-RT.xml"

        Return Nome


    End Function
    ''' <summary>
    ''' Turns compact numeric dates into day/month/year text. Input that is empty, already contains
    ''' / or -, or matches no case below is returned unchanged.
    ''' </summary>
    Private Shared Function FormattaData(s As String) As String
        Dim rit As String = s
        'Se è vuota o contiene già un separatore ritorna s
        If String.IsNullOrWhiteSpace(s) OrElse s.Contains("/") OrElse s.Contains("-") Then
            Return rit
        End If

        ' Caso 1: 8 cifre, es. 20241018
        Dim d As Date
        ' For example, "20230705" parses and becomes "05/07/2023". The / in the output format is
        ' replaced by the current culture's date separator.
        If s.Length >= 7 AndAlso s.Length <= 8 AndAlso Date.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            rit = d.ToString("dd/MM/yyyy")
            ' Caso 2: 6 cifre, es. 202411 -> va interpretato come 2024-01-01
        ElseIf s.Length = 6 Then
            ' Six digits are read as a four-digit year, one month digit and one day digit, each
            ' padded with a zero. For example, "202379" becomes "20230709", which is 09/07/2023.
            Dim y = s.Substring(0, 4)
            Dim m = s.Substring(4, 1)
            Dim dd = s.Substring(5, 1)
            Dim data = y & "0" & m & "0" & dd
            If Date.TryParseExact(data, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                rit = d.ToString("dd/MM/yyyy")
            End If
            ' Caso 3: 7 cifre, es. 2024101 -> va interpretato come 2024-01-01
        ElseIf s.Length = 7 Then
            ' Seven digits are read as a year, one month digit and a two-digit day. For example,
            ' "2023115" becomes "20230115", which is 15/01/2023, so this branch only produces
            ' months 1 to 9.
            Dim y = s.Substring(0, 4)
            Dim m = s.Substring(4, 1)
            Dim dd = s.Substring(5, 2)
            Dim data = y & "0" & m & dd
            If Date.TryParseExact(data, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                rit = d.ToString("dd/MM/yyyy")
            End If
        End If

        ' A padded value that still fails to parse, such as a day 00, leaves rit holding the
        ' original input.
        Return rit
    End Function

    ''' <summary>
    ''' Sequential layout keeps the fields in their declared order when the structure is marshaled.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure Args
      Public ComputerName As String
        Public IncludeUpdates As Boolean
    End Structure

End Class

Public Class TaskInfo
    Public Property TaskName As String
    Public Property StatoTask As String
    Public Property NextRunTime As DateTime
    Public Property TaskUser As String
    Public Property AzioniEseguibili As String
    Public Property StatoAttivo As Byte
    Public Property LastRunTime As DateTime
    Public Property Categoria As String

End Class


''' <summary>
''' Runs the update cycle in a fixed chain. CheckForUpdates starts an asynchronous check, the check
''' handler starts a download when an update exists, and the download handler applies it. Every
''' outcome is logged to RegAppLife.
''' </summary>
Public Class UpdateManager
  Private WithEvents controller As Kjs.AppLife.Update.Controller.UpdateController

    ''' <summary>
    ''' Configures the single controller instance that every later check and download reuses. No
    ''' network activity starts until CheckForUpdates is called.
    ''' </summary>
    Public Sub New()


        ' Crea e configura il controller
        controller = New Kjs.AppLife.Update.Controller.UpdateController()
        controller.ApplicationId = New Guid("00000000-0000-0000-0000-000000000000")
        controller.PublicKeyToken = "<RSAKeyValue><Modulus>YOUR_PUBLIC_KEY_MODULUS</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
        controller.UpdateLocation = "https://www.applifeupdate.com"
        controller.UseHostAssemblyVersion = True
        controller.BypassProxyOnLocal = True
        controller.EnableOfflineUpdates = False

    End Sub

    ''' <summary>
    ''' The handler is removed before it is added, so repeated calls run the completion handler once
    ''' per check.
    ''' </summary>
    Public Sub CheckForUpdates()
        Try


            ' Controlla asincronamente gli aggiornamenti
            RemoveHandler controller.CheckForUpdateCompleted, AddressOf Controller_CheckForUpdateCompleted
            AddHandler controller.CheckForUpdateCompleted, AddressOf Controller_CheckForUpdateCompleted
            ' The call returns at once, and the result arrives in
            ' Controller_CheckForUpdateCompleted. The surrounding Catch covers only failures in
            ' starting the check.
            controller.CheckForUpdateAsync()

        Catch ex As Exception
            ScriviTxt("Errore durante il controllo degli aggiornamenti: " & ex.Message, "RegAppLife")
        End Try

    End Sub

    ''' <summary>
    ''' A reported error ends the chain here. An update is downloaded only when e.Result is True and
    ''' CurrentUpdate is set; the other two outcomes log that no update is available.
    ''' </summary>
    Private Sub Controller_CheckForUpdateCompleted(sender As Object, e As Kjs.AppLife.Update.Controller.CheckForUpdateCompletedEventArgs)
        Try
            If e.Error IsNot Nothing Then
                ScriviTxt("Errore durante il controllo degli aggiornamenti: " & e.Error.Message, "RegAppLife")
                Return
            End If

            If e.Result Then
                ' The sender is the controller this handler was attached to, so the cast targets
                ' the same instance created in the constructor.
                Dim updateController = CType(sender, Kjs.AppLife.Update.Controller.UpdateController)
                If updateController.CurrentUpdate IsNot Nothing Then
                    ScriviTxt("Aggiornamento disponibile alla versione: " & updateController.CurrentUpdate.Version.ToString(), "RegAppLife")
                    ' The download handler is removed before it is attached, so it runs once per
                    ' download however many checks found an update.
                    RemoveHandler updateController.DownloadUpdateCompleted, AddressOf Controller_DownloadUpdateCompleted
                    AddHandler updateController.DownloadUpdateCompleted, AddressOf Controller_DownloadUpdateCompleted
                    updateController.DownloadUpdateAsync()
                Else
                    ScriviTxt("Nessun aggiornamento disponibile.", "RegAppLife")
                End If
            Else
                ScriviTxt("Nessun aggiornamento disponibile.", "RegAppLife")
            End If
        Catch ex As Exception
            ScriviTxt("Errore durante la gestione del controllo aggiornamenti: " & ex.Message, "RegAppLife")
        End Try
    End Sub

    ''' <summary>
    ''' After a successful download the update is applied at once, with no further condition. A
    ''' reported download error is logged and stops the chain.
    ''' </summary>
    Private Sub Controller_DownloadUpdateCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            If e.Error IsNot Nothing Then
                ScriviTxt("Errore durante il download dell'aggiornamento: " & e.Error.Message, "RegAppLife")
                Return
            End If

            ScriviTxt("Download dell'aggiornamento completato. Applicazione dell'aggiornamento in corso...", "RegAppLife")
            Dim updateController = CType(sender, Kjs.AppLife.Update.Controller.UpdateController)
            updateController.ApplyUpdate()
        Catch ex As Exception
            ScriviTxt("Errore durante l'applicazione dell'aggiornamento: " & ex.Message, "RegAppLife")
        End Try
    End Sub
End Class
