Imports System.Threading

Partial Public Class Main

    ''' <summary>
    ''' The agent's start: creates the shared lists, lock, timers and names, starts the watchers, the
    ''' scans and the routine timer, then stays up while m_run holds.
    ''' </summary>
    Public Shared Sub Main()
        m_run = True
        cartelleList = New List(Of String)
        processiList = New List(Of String)
        bufferEventi = New List(Of LogEventData)
        bufferLock = New Object()
        ' Quiet window after which a partial Security batch is flushed.
        EventTimer = New Timers.Timer(10000) With {.AutoReset = False}
        updateTimer = New Timers.Timer(60000)
        OutFolder = AppDomain.CurrentDomain.BaseDirectory & "\out\"
        currentFilename = RicreaNomeFile()
        DataRiferimento = Date.Today.ToString("yyyy-MM-dd")

        StartFileMonitor()
        LogSecurity()
        LogSystem()
        LogApplication()
        Dim printLog As New EventLog("System")
        AddHandler printLog.EntryWritten, AddressOf PrintServiceLog_OnEntryWritten
        printLog.EnableRaisingEvents = True
        ' Disposed before Mono finalizes its watcher, so Environment.Exit ends with its own code.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() printLog.Dispose()
        LogScheduled()
        LogRDP()
        PrendiMacchina()

        Dim routineTimer As New Timers.Timer(60000)
        AddHandler routineTimer.Elapsed, AddressOf OnTimedEvent
        routineTimer.Start()

        Do While m_run
            Thread.Sleep(1000)
        Loop
        GC.KeepAlive(printLog)
        cts.Cancel()
    End Sub

End Class
