' Sets up the single agent instance the tests share and gives them helpers to feed it and read it
' back. Avvia runs once under a lock and clears earlier outputs. It copies the machine tree into a
' per-process SystemRoot, runs the test classes' Prepara subs, starts the agent's Main on a
' background thread, then waits for the catch-up to close before writing the routine's events.
' Scrivi and ScriviDel append events to the paths from FileLog. Records, Record and Registro read
' the agent's encrypted out files and text logs, polling through Attendi.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The machine the tests run the agent on: a copy of machine/ as %SystemRoot%, event logs written as
''' Windows event XML, and the agent started once through its own Sub Main.
''' </summary>
Public Module Macchina

    ''' <summary>
    ''' Also the object Avvia locks on. As a ReadOnly field, it is the same string instance on every
    ''' call.
    ''' </summary>
    Public ReadOnly Cartella As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' The process id in the folder name keeps runs apart. Avvia deletes this folder's parent
    ''' before copying, so each run starts from the machine tree alone.
    ''' </summary>
    Public ReadOnly SystemRoot As String = Path.Combine(Path.GetTempPath(), "valvavex-tests-" & Process.GetCurrentProcess().Id, "Windows")
    Private avviato As Boolean
    ''' <summary>
    ''' One counter for every log, so EventRecordID values are unique across files but not
    ''' consecutive within one. It is incremented before use, so the first event gets 1001.
    ''' </summary>
    Private prossimoId As Long = 1000

    Public Sub Avvia()
        ' The lock makes concurrent first calls wait for setup to end. The flag is set before any
        ' work, so if setup fails, later calls return at once without retrying.
        SyncLock Cartella
            If avviato Then Return
            avviato = True
            ' The agent runs in this process, so the current directory set here also governs its
            ' relative paths. The out and tmp folders and the .log files removed next are the ones
            ' the tests read.
            Environment.CurrentDirectory = Cartella
            For Each d As String In {"out", "tmp", Path.GetDirectoryName(SystemRoot)}
                If Directory.Exists(Path.Combine(Cartella, d)) Then Directory.Delete(Path.Combine(Cartella, d), True)
            Next
            ' ConfigState.txt is deleted along with the logs; File.Delete raises no error when a
            ' file is absent.
            For Each f As String In Directory.GetFiles(Cartella, "*.log").Concat({Path.Combine(Cartella, "ConfigState.txt")})
                File.Delete(f)
            Next
            ' Without a machine folder nothing is copied, but SystemRoot is still set and log
            ' files are still created on their first write.
            If Directory.Exists(Path.Combine(Cartella, "machine")) Then Copia(Path.Combine(Cartella, "machine", "Windows"), SystemRoot)
            Environment.SetEnvironmentVariable("SystemRoot", SystemRoot)
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(SystemRoot, "eventlog"))
            ' The Prepara subs run before the thread starts, so their events and registry keys are
            ' in place for the agent's first read.
            EventiTests.Prepara()
            InventarioTests.Prepara()
            RemotiTests.Prepara()
            Dim t As New Thread(AddressOf ValvaVex.Main.Main) With {.IsBackground = True}
            t.Start()
            ' If either wait runs out at 30 s, setup goes on anyway and the tests fail through
            ' their own lookups.
            Attendi(Function() File.Exists(Path.Combine(Cartella, "RegSecurity.log")), 30)
            ' The routine's scans take what was written between the catch-up's end and their start.
            Attendi(Function() Registro("Reg").Contains("Chiusura lettura eventi di"), 30)
            EventiTests.PreparaRoutine()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Recursive copy that overwrites existing files and keeps folder names under a.
    ''' </summary>
    Private Sub Copia(da As String, a As String)
        Directory.CreateDirectory(a)
        For Each f As String In Directory.GetFiles(da)
            File.Copy(f, Path.Combine(a, Path.GetFileName(f)), True)
        Next
        For Each d As String In Directory.GetDirectories(da)
            Copia(d, Path.Combine(a, Path.GetFileName(d)))
        Next
    End Sub

    Public Function FileLog(nome As String) As String
        ' A slash in a channel name becomes %4, so Microsoft-Windows-PowerShell/Operational maps
        ' to Microsoft-Windows-PowerShell%4Operational.evtx.
        Return Path.Combine(SystemRoot, "System32", "Winevt", "Logs", nome.Replace("/", "%4") & ".evtx")
    End Function

    ''' <summary>Appends one event, in Windows event XML, to the log's file.</summary>
    Public Sub Scrivi(log As String, id As Integer, livello As Integer, provider As String, messaggio As String, ParamArray dati As String())
        ScriviDel(DateTime.UtcNow, log, id, livello, provider, messaggio, dati)
    End Sub

    ''' <summary>The same, for an event created at quando (UTC).</summary>
    Public Sub ScriviDel(quando As DateTime, log As String, id As Integer, livello As Integer, provider As String, messaggio As String, ParamArray dati As String())
        prossimoId += 1
        ' Each event is one XML element on one line. TimeCreated is formatted with a Z suffix and
        ' no conversion, so quando must already be UTC.
        Dim ev As New XElement("Event",
            New XElement("System", New XElement("Provider", New XAttribute("Name", provider)), New XElement("EventID", id),
                New XElement("Level", livello), New XElement("Task", 0),
                New XElement("TimeCreated", New XAttribute("SystemTime", quando.ToString("yyyy-MM-ddTHH:mm:ss.fffZ"))),
                New XElement("EventRecordID", prossimoId), New XElement("Channel", log), New XElement("Computer", Environment.MachineName)),
            New XElement("EventData", dati.Select(Function(d) New XElement("Data", d))),
            New XElement("RenderingInfo", New XElement("Message", messaggio), New XElement("Level", If(livello = 2, "Errore", "Informazioni"))))
        ' The folder is created on every call, so the first write to a new channel also creates
        ' the Logs path.
        Directory.CreateDirectory(Path.GetDirectoryName(FileLog(log)))
        ' Shared for reading and writing like the stand-in's reader: Mono keeps the first opener's share mode while a reader stays open.
        Using w As New StreamWriter(New FileStream(FileLog(log), FileMode.Append, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete))
            w.WriteLine(ev.ToString())
        End Using
    End Sub

    ''' <summary>
    ''' The condition is evaluated at least once, even with secondi 0, then after each 250 ms sleep.
    ''' The loop stops at the first sleep that ends past the deadline, without a last check.
    ''' </summary>
    Public Function Attendi(condizione As Func(Of Boolean), secondi As Integer) As Boolean
        Dim fine As DateTime = DateTime.Now.AddSeconds(secondi)
        Do
            If condizione() Then Return True
            Thread.Sleep(250)
        Loop While DateTime.Now < fine
        Return False
    End Function

    Public Function Decifra(testo As String) As String
        ' Input is base64 with a 16-byte IV first and the ciphertext after it. The key is the
        ' SHA-256 of CryXml.Chiave, 32 bytes, used with the Aes defaults of CBC and PKCS7 padding.
        Dim dati As Byte() = Convert.FromBase64String(testo)
        Using aes As Aes = Aes.Create()
            aes.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(ValvaVex.CryXml.Chiave))
            aes.IV = dati.Take(16).ToArray()
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(dati, 16, dati.Length - 16))
        End Using
    End Function

    ''' <summary>The records (LogItems with their fields decrypted) of the files in out\ whose name starts with prefisso.</summary>
    Public Function Records(prefisso As String) As List(Of Dictionary(Of String, String))
        Dim lista As New List(Of Dictionary(Of String, String))
        Dim uscita As String = Path.Combine(Cartella, "out")
        If Not Directory.Exists(uscita) Then Return lista
        ' The pattern is a prefix, so Records for RT-- also returns the rows of RT--- files.
        For Each f As String In Directory.GetFiles(uscita, prefisso & "*")
            ' A file being written or not yet well formed is skipped on this pass, and Record's
            ' polling reads it again later.
            Try
                For Each item As XElement In XDocument.Load(f).Root.Elements()
                    ' Rows come in file order, then element order, and Record returns the first
                    ' match in that order.
                    lista.Add(item.Elements().ToDictionary(Function(c) c.Name.LocalName, Function(c) Decifra(c.Value)))
                Next
            Catch ex As IOException
            Catch ex As Xml.XmlException
            End Try
        Next
        Return lista
    End Function

    ''' <summary>The first record of prefisso whose field campo is valore, waiting for it up to secondi.</summary>
    Public Function Record(prefisso As String, campo As String, valore As String, Optional secondi As Integer = 100) As Dictionary(Of String, String)
        Dim trovato As Dictionary(Of String, String) = Nothing
        Attendi(Function()
                    ' Rows without campo are skipped. On timeout trovato stays Nothing, which the
                    ' absence checks rely on.
                    trovato = Records(prefisso).FirstOrDefault(Function(r) r.ContainsKey(campo) AndAlso r(campo) = valore)
                    Return trovato IsNot Nothing
                End Function, secondi)
        Return trovato
    End Function

    Public Function Registro(nome As String) As String
        Dim f As String = Path.Combine(Cartella, nome & ".log")
        ' A missing log reads as empty, so a Contains check fails until the file appears.
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

End Module
