' Stand-in for System.Diagnostics.Eventing.Reader (the Windows Event Log), which Mono lacks. A log is a plain
' file of Windows event XML, <Event> elements one after another (System, EventData, RenderingInfo with Message,
' Level and Task), at %SystemRoot%\System32\Winevt\Logs\<log name, "/" written "%4">.evtx; a file path is read as given.
Imports System.Globalization
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml

Namespace Global.System.Diagnostics.Eventing.Reader

    Public Enum PathType
        LogName = 1
        FilePath = 2
    End Enum

    Public Class EventLogSession
        Implements IDisposable
        ''' <summary>
        ''' The computer name is ignored and nothing is opened, so a remote session reads local
        ''' files, unlike the real class, which connects to that machine.
        ''' </summary>
        Public Sub New(computerName As String)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    <Serializable>
    Public Class EventBookmark
        Public RecordId As Long
    End Class

    Public Class EventLogQuery
        Friend ReadOnly Percorso As String
        Friend ReadOnly Filtro As String
        ''' <summary>
        ''' TolerateQueryErrors and Session are stored, but Leggi never uses them.
        ''' </summary>
        Public Property TolerateQueryErrors As Boolean
        Public Property Session As EventLogSession

        Public Sub New(path As String, pathType As PathType, Optional query As String = Nothing)
            If pathType = PathType.LogName Then
                path = IO.Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "System32", "Winevt", "Logs", path.Replace("/", "%4") & ".evtx")
            Else
                path = Environment.ExpandEnvironmentVariables(path)
                If IO.Path.DirectorySeparatorChar = "/"c Then path = path.Replace("\"c, "/"c)
            End If
            Percorso = path
            Filtro = query
        End Sub

        ' The events of the file in order, kept by the TimeCreated condition of the query where there is one.
        Friend Function Leggi() As List(Of EventLogRecord)
            Dim lista As New List(Of EventLogRecord)
            ' A missing log gives no events here, where the real reader throws
            ' EventLogNotFoundException.
            If Not File.Exists(Percorso) Then Return lista
            Dim testo As String
            Using fs As New FileStream(Percorso, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete), sr As New StreamReader(fs)
                testo = sr.ReadToEnd()
            End Using
            ' Only the first @SystemTime comparison in the XPath query is honoured, and any other
            ' condition, such as an EventID filter, is ignored, whereas the real reader applies
            ' the whole query.
            Dim cond As Match = Regex.Match(If(Filtro, ""), "@SystemTime\s*(>=|<=|>|<|=)\s*'([^']+)'")
            Using xr As XmlReader = XmlReader.Create(New StringReader(testo), New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment})
                xr.MoveToContent()
                While Not xr.EOF
                    If xr.NodeType = XmlNodeType.Element AndAlso xr.LocalName = "Event" Then
                        Dim r As New EventLogRecord(XElement.ReadFrom(xr))
                        If Not cond.Success OrElse Confronta(r.TimeCreated.Value.ToUniversalTime(), cond.Groups(1).Value, DateTimeOffset.Parse(cond.Groups(2).Value, CultureInfo.InvariantCulture).UtcDateTime) Then lista.Add(r)
                    Else
                        xr.Read()
                    End If
                End While
            End Using
            Return lista
        End Function

        Private Shared Function Confronta(a As Date, op As String, b As Date) As Boolean
            Select Case op
                Case ">" : Return a > b
                Case ">=" : Return a >= b
                Case "<" : Return a < b
                Case "<=" : Return a <= b
            End Select
            Return a = b
        End Function
    End Class

    Public Class EventProperty
        Public ReadOnly Property Value As Object
        Friend Sub New(v As Object)
            Value = v
        End Sub
    End Class

    Public Class EventRecord
        Implements IDisposable

        Protected ReadOnly Xml As XElement

        Friend Sub New(x As XElement)
            Xml = x
        End Sub

        Protected Function Campo(ParamArray nomi As String()) As XElement
            Dim e As XElement = Xml
            For Each n As String In nomi
                If e Is Nothing Then Return Nothing
                e = e.Elements().FirstOrDefault(Function(c) c.Name.LocalName = n)
            Next
            Return e
        End Function

        Protected Function Attributo(sezione As String, nome As String) As String
            Dim e As XElement = Campo("System", sezione)
            Return If(e Is Nothing, Nothing, CStr(e.Attribute(nome)))
        End Function

        Private Function Numero(s As String) As Long?
            Dim n As Long
            If Long.TryParse(s, n) Then Return n
            Return Nothing
        End Function

        Private Function Guida(s As String) As Guid?
            Dim g As Guid
            If Guid.TryParse(s, g) Then Return g
            Return Nothing
        End Function

        Public ReadOnly Property Id As Integer
            Get
                Return CInt(Numero(CStr(Campo("System", "EventID"))).GetValueOrDefault())
            End Get
        End Property
        Public ReadOnly Property RecordId As Long?
            Get
                Return Numero(CStr(Campo("System", "EventRecordID")))
            End Get
        End Property
        Public ReadOnly Property Level As Byte?
            Get
                Dim n As Long? = Numero(CStr(Campo("System", "Level")))
                Return If(n.HasValue, CByte(n.Value), New Byte?())
            End Get
        End Property
        Public ReadOnly Property Task As Integer?
            Get
                Dim n As Long? = Numero(CStr(Campo("System", "Task")))
                Return If(n.HasValue, CInt(n.Value), New Integer?())
            End Get
        End Property
        Public ReadOnly Property ThreadId As Integer?
            Get
                Dim n As Long? = Numero(Attributo("Execution", "ThreadID"))
                Return If(n.HasValue, CInt(n.Value), New Integer?())
            End Get
        End Property
        Public ReadOnly Property TimeCreated As Date?
            Get
                Dim s As String = Attributo("TimeCreated", "SystemTime")
                If s Is Nothing Then Return Nothing
                Return DateTimeOffset.Parse(s, CultureInfo.InvariantCulture).LocalDateTime
            End Get
        End Property
        Public ReadOnly Property ProviderName As String
            Get
                Return Attributo("Provider", "Name")
            End Get
        End Property
        Public ReadOnly Property ProviderId As Guid?
            Get
                Return Guida(Attributo("Provider", "Guid"))
            End Get
        End Property
        Public ReadOnly Property ActivityId As Guid?
            Get
                Return Guida(Attributo("Correlation", "ActivityID"))
            End Get
        End Property
        Public ReadOnly Property MachineName As String
            Get
                Return CStr(Campo("System", "Computer"))
            End Get
        End Property
        Public ReadOnly Property UserId As SecurityIdentifier
            Get
                Dim s As String = Attributo("Security", "UserID")
                Return If(String.IsNullOrEmpty(s), Nothing, New SecurityIdentifier(s))
            End Get
        End Property
        Public ReadOnly Property LevelDisplayName As String
            Get
                Return CStr(Campo("RenderingInfo", "Level"))
            End Get
        End Property
        Public ReadOnly Property TaskDisplayName As String
            Get
                Return CStr(Campo("RenderingInfo", "Task"))
            End Get
        End Property
        Public ReadOnly Property Properties As IList(Of EventProperty)
            Get
                Dim dati As XElement = Campo("EventData")
                If dati Is Nothing Then Return New List(Of EventProperty)
                ' Each value stays the element's text, unlike the real class, whose property
                ' values are typed (numbers, GUIDs, SIDs) as the event's template defines.
                Return dati.Elements().Select(Function(d) New EventProperty(d.Value)).ToList()
            End Get
        End Property

        Public Function FormatDescription() As String
            Return CStr(Campo("RenderingInfo", "Message"))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class EventLogRecord
        Inherits EventRecord

        Friend Sub New(x As XElement)
            MyBase.New(x)
        End Sub

        Public ReadOnly Property ContainerLog As String
            Get
                Return CStr(Campo("System", "Channel"))
            End Get
        End Property
    End Class

    Public Class EventLogReader
        Implements IDisposable

        Private ReadOnly eventi As Queue(Of EventLogRecord)

        Public Sub New(path As String, pathType As PathType)
            Me.New(New EventLogQuery(path, pathType))
        End Sub

        Public Sub New(query As EventLogQuery)
            eventi = New Queue(Of EventLogRecord)(query.Leggi())
        End Sub

        Public Function ReadEvent() As EventRecord
            Return If(eventi.Count = 0, Nothing, eventi.Dequeue())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class EventRecordWrittenEventArgs
        Inherits EventArgs
        Public ReadOnly Property EventRecord As EventRecord
        Public ReadOnly Property EventException As Exception
        Friend Sub New(r As EventRecord, ex As Exception)
            EventRecord = r
            EventException = ex
        End Sub
    End Class

    ''' <summary>
    ''' Polls its log file and raises EventRecordWritten once for each event appended after it was enabled.
    ''' Enabled watchers are kept in a shared list, so they go on after the variable that held them changes.
    ''' </summary>
    Public Class EventLogWatcher
        Implements IDisposable

        Private Shared ReadOnly Attivi As New List(Of EventLogWatcher)
        Private ReadOnly query As EventLogQuery
        Private visti As Integer
        Private timer As Timer
        Public Event EventRecordWritten As EventHandler(Of EventRecordWrittenEventArgs)

        Public Sub New(eventQuery As EventLogQuery)
            query = eventQuery
        End Sub

        Public Property Enabled As Boolean
            Get
                Return timer IsNot Nothing
            End Get
            Set(value As Boolean)
                If value AndAlso timer Is Nothing Then
                    visti = query.Leggi().Count
                    ' Polls every 300 ms by rereading the whole file, where the real watcher is
                    ' notified by the system.
                    timer = New Timer(AddressOf Controlla, Nothing, 300, Timeout.Infinite)
                    SyncLock Attivi
                        Attivi.Add(Me)
                    End SyncLock
                ElseIf Not value AndAlso timer IsNot Nothing Then
                    timer.Dispose()
                    timer = Nothing
                    SyncLock Attivi
                        Attivi.Remove(Me)
                    End SyncLock
                End If
            End Set
        End Property

        Private Sub Controlla(stato As Object)
            Try
                Dim eventi As List(Of EventLogRecord) = query.Leggi()
                For i As Integer = visti To eventi.Count - 1
                    RaiseEvent EventRecordWritten(Me, New EventRecordWrittenEventArgs(eventi(i), Nothing))
                Next
                visti = Math.Max(visti, eventi.Count)
            Catch ex As Exception
                ' A half-written append is read again on the next poll.
            End Try
            timer?.Change(300, Timeout.Infinite)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Enabled = False
        End Sub
    End Class

End Namespace
