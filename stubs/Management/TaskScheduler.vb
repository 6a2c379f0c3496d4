' Stands in for Microsoft.Win32.TaskScheduler: Task Scheduler XML files under %SystemRoot%\System32\Tasks, one folder a task folder.
Imports System.Globalization

Namespace Microsoft.Win32.TaskScheduler
    Public Enum TaskState
        Disabled = 1
        Ready = 3
    End Enum

    ' Every machine name maps to the local Tasks folder.
    Public Class TaskService
        Implements IDisposable
        Public ReadOnly Property RootFolder As TaskFolder

        ''' <summary>
        ''' The credentials and forceV1 are also ignored here. The library uses them to connect to
        ''' the Task Scheduler service.
        ''' </summary>
        Public Sub New(targetServer As String, userName As String, accountDomain As String, password As String, forceV1 As Boolean)
            RootFolder = New TaskFolder(IO.Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "System32", "Tasks"), "\")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TaskFolder
        Private ReadOnly Dir As String
        ' "\" for the root, else "\Microsoft\Windows".
        Public ReadOnly Property Path As String

        Friend Sub New(dir As String, path As String)
            Me.Dir = dir
            Me.Path = path
        End Sub

        Public ReadOnly Property Tasks As List(Of Task)
            Get
                Return IO.Directory.GetFiles(Dir).OrderBy(Function(f) f).Select(Function(f) New Task(f, Me)).ToList()
            End Get
        End Property

        Public ReadOnly Property SubFolders As List(Of TaskFolder)
            Get
                Return IO.Directory.GetDirectories(Dir).OrderBy(Function(d) d).Select(Function(d) New TaskFolder(d, Path.TrimEnd("\"c) & "\" & IO.Path.GetFileName(d))).ToList()
            End Get
        End Property
    End Class

    ' The file is read on first use of its definition, so an unreadable one fails inside the caller's per-task Try.
    Public Class Task
        Private ReadOnly File As String
        Private Def As TaskDefinition
        Public ReadOnly Property Name As String
        Public ReadOnly Property Folder As TaskFolder

        Friend Sub New(file As String, folder As TaskFolder)
            Me.File = file
            Me.Folder = folder
            Name = IO.Path.GetFileName(file)
        End Sub

        Public ReadOnly Property Definition As TaskDefinition
            Get
                If Def Is Nothing Then Def = New TaskDefinition(XElement.Load(File))
                Return Def
            End Get
        End Property

        Public ReadOnly Property State As TaskState
            Get
                ' No service is asked, so only Ready or Disabled can come out here. The library
                ' also reports Running and Queued for live tasks.
                Return If(Definition.Settings.Enabled, TaskState.Ready, TaskState.Disabled)
            End Get
        End Property

        ' Windows keeps run history outside the task's XML; the library reports a never-run task as MinValue.
        Public ReadOnly Property LastRunTime As Date = Date.MinValue

        ' Earliest future start of the enabled TimeTrigger and CalendarTrigger (ScheduleByDay/ScheduleByWeek) triggers;
        ' MinValue for a disabled task or one with none.
        Public ReadOnly Property NextRunTime As Date
            Get
                ' The library gets this value from the Task Scheduler service. Here it is worked
                ' out from the XML alone, so EndBoundary, repetition and monthly calendar
                ' schedules are not applied to the result.
                Dim d = Definition, n = d.X.Name.Namespace, now = Date.Now, best = Date.MaxValue
                If Not d.Settings.Enabled Then Return Date.MinValue
                For Each t In If(d.X.Element(n + "Triggers")?.Elements, Enumerable.Empty(Of XElement))
                    Dim s = t.Element(n + "StartBoundary")
                    If s Is Nothing OrElse t.Element(n + "Enabled")?.Value = "false" Then Continue For
                    Dim start = Date.Parse(s.Value, CultureInfo.InvariantCulture), c = start
                    If t.Name.LocalName = "CalendarTrigger" Then
                        Dim byDay = t.Element(n + "ScheduleByDay"), byWeek = t.Element(n + "ScheduleByWeek")
                        If byDay Is Nothing AndAlso byWeek Is Nothing Then Continue For
                        Dim k = CInt(If(byDay?.Element(n + "DaysInterval")?.Value, If(byWeek?.Element(n + "WeeksInterval")?.Value, "1")))
                        Do Until c > now AndAlso If(byDay IsNot Nothing, (c - start).Days Mod k = 0,
                                ((c - start).Days \ 7) Mod k = 0 AndAlso byWeek.Element(n + "DaysOfWeek")?.Element(n + c.DayOfWeek.ToString()) IsNot Nothing) OrElse c > now.AddYears(1)
                            c = c.AddDays(1)
                        Loop
                    ElseIf t.Name.LocalName <> "TimeTrigger" Then
                        Continue For
                    End If
                    If c > now AndAlso c <= now.AddYears(1) AndAlso c < best Then best = c
                Next
                Return If(best = Date.MaxValue, Date.MinValue, best)
            End Get
        End Property
    End Class

    Public Class TaskDefinition
        Friend ReadOnly X As XElement

        Friend Sub New(x As XElement)
            Me.X = x
        End Sub

        Private Function V(ParamArray path() As String) As String
            Dim e = X
            For Each p In path
                e = e?.Element(X.Name.Namespace + p)
            Next
            Return e?.Value
        End Function

        Public ReadOnly Property Principal As TaskPrincipal
            Get
                Return New TaskPrincipal With {.UserId = V("Principals", "Principal", "UserId")}
            End Get
        End Property

        Public ReadOnly Property Settings As TaskSettings
            Get
                Return New TaskSettings With {.Enabled = V("Settings", "Enabled") <> "false"}
            End Get
        End Property

        ' <Exec> gives an ExecAction (Path = Command); other action kinds a plain Action.
        Public ReadOnly Property Actions As List(Of Action)
            Get
                Dim n = X.Name.Namespace
                Return If(X.Element(n + "Actions")?.Elements, Enumerable.Empty(Of XElement)).Select(Function(e) If(e.Name.LocalName = "Exec",
                    New ExecAction With {.Path = e.Element(n + "Command")?.Value}, New Action)).ToList()
            End Get
        End Property
    End Class

    Public Class TaskPrincipal
        Public Property UserId As String
    End Class

    Public Class TaskSettings
        Public Property Enabled As Boolean
    End Class

    Public Class Action
    End Class

    Public Class ExecAction
        Inherits Action
        Public Property Path As String
    End Class
End Namespace
