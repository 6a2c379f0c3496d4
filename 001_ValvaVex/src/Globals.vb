Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports System.Diagnostics.Eventing.Reader

''' <summary>
''' Shared state and helpers of the agent, called bare from every part.
''' </summary>
Public Module Globals

    Public m_PC As String = Environment.MachineName
    Public m_LinguaAttiva As String = "it"
    Public cts As New CancellationTokenSource()
    Public m_AbilitaInventari As Boolean = True
    Public IsTransfer As Boolean
    Private ReadOnly lockLog As New Object()

    ' Same line format as RTUpdater's ScriviTxt: "yyyy-MM-dd HH:mm:ss - text" in <fx>.log beside the executable.
    Public Sub ScriviTxt(Testo As String, fx As String)
        Try
            SyncLock lockLog
                File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fx & ".log"), String.Format("{0:yyyy-MM-dd HH:mm:ss} - {1}", DateTime.Now, Testo) & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub

    ' The text before the first separator, or the whole text where it is absent.
    Public Function GetStringa(s As String, sep As String) As String
        Dim i As Integer = s.IndexOf(sep)
        Return If(i < 0, s, s.Substring(0, i))
    End Function

    ' The text after the last separator, or the whole text where it is absent.
    Public Function GetStringaLeft(s As String, sep As String) As String
        Dim i As Integer = s.LastIndexOf(sep)
        Return If(i < 0, s, s.Substring(i + sep.Length))
    End Function

    Public Function IfNull(value As String, defaultValue As String) As String
        Return If(value, defaultValue)
    End Function

    Public Function IfNull(value As Object, defaultValue As Object) As Object
        Return If(value Is Nothing OrElse TypeOf value Is DBNull, defaultValue, value)
    End Function

    Public Function StopService(serviceName As String) As Boolean
        Try
            Dim sc As New ServiceController(serviceName)
            If sc.Status <> ServiceControllerStatus.Stopped Then
                sc.Stop()
                sc.WaitForStatus(ServiceControllerStatus.Stopped)
            End If
            Return True
        Catch ex As Exception
            ScriviTxt("Errore durante l'arresto del servizio " & serviceName & ": " & ex.Message, "Reg")
            Return False
        End Try
    End Function

    Public Function StartService(serviceName As String) As Boolean
        Try
            Dim sc As New ServiceController(serviceName)
            If sc.Status <> ServiceControllerStatus.Running Then
                sc.Start()
                sc.WaitForStatus(ServiceControllerStatus.Running)
            End If
            Return True
        Catch ex As Exception
            ScriviTxt("Errore durante il riavvio del servizio " & serviceName & ": " & ex.Message, "Reg")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' m is a message lower-cased with spaces and tabs removed. Returns the rest of the label's line
    ''' after the first end marker found from the label on, or "" where the label is absent.
    ''' </summary>
    Public Function CercaInMessaggio(m As String, etichetta As String, fine As String) As String
        If String.IsNullOrEmpty(m) Then Return ""
        Dim i As Integer = m.IndexOf(etichetta)
        If i < 0 Then Return ""
        Dim j As Integer = m.IndexOf(fine, i)
        If j < 0 Then Return ""
        Dim resto As String = m.Substring(j + fine.Length)
        Dim k As Integer = resto.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
        Return If(k < 0, resto, resto.Substring(0, k)).Trim()
    End Function

    ' Security audit events that the agent records: logons, logoffs, sessions, accounts, groups, policy.
    Private ReadOnly DescrizioniEventi As New Dictionary(Of String, String) From {
        {"4624", "Login: Logon"}, {"4625", "Login: Failed"}, {"4634", "Logoff: Logoff"}, {"4647", "Logoff: User initiated"},
        {"4648", "Login: Explicit credentials"}, {"4778", "Login: Session reconnected"}, {"4779", "Logoff: Session disconnected"},
        {"4800", "Login: Workstation locked"}, {"4801", "Login: Workstation unlocked"}, {"4740", "Account: Locked out"},
        {"4767", "Account: Unlocked"}, {"4720", "Account: Created"}, {"4722", "Account: Enabled"}, {"4723", "Account: Password change"},
        {"4724", "Account: Password reset"}, {"4725", "Account: Disabled"}, {"4726", "Account: Deleted"}, {"4738", "Account: Changed"},
        {"4732", "Group: Member added"}, {"4733", "Group: Member removed"}, {"4719", "Policy: Audit policy changed"},
        {"1102", "Log: Audit log cleared"}, {"4688", "Process: Created"}, {"4689", "Process: Exited"},
        {"4663", "Login: File Access"}, {"4656", "Login: File Access"}, {"4659", "Login: File Access"}, {"4670", "Login: File Access"},
        {"6416", "Device: Recognized"}}

    Private ReadOnly EventiLogin As String() = {"4624", "4625", "4634", "4647", "4648", "4778", "4779", "4800", "4801", "4740",
        "4767", "4720", "4722", "4723", "4724", "4725", "4726", "4738", "4732", "4733", "4719", "1102"}

    Public Function IsLoginEvent(id As String) As Boolean
        Return EventiLogin.Contains(id)
    End Function

    Public Function GetEventDescription(id As String) As String
        Dim d As String = Nothing
        Return If(DescrizioniEventi.TryGetValue(id, d), d, "")
    End Function

    ' Task categories of the Windows Security audit subcategories.
    Private ReadOnly Categorie As New Dictionary(Of String, String) From {
        {"12288", "Security State Change"}, {"12289", "Security System Extension"}, {"12290", "System Integrity"}, {"12292", "Other System Events"},
        {"12544", "Logon"}, {"12545", "Logoff"}, {"12546", "Account Lockout"}, {"12548", "Special Logon"}, {"12551", "Other Logon/Logoff Events"},
        {"12554", "Group Membership"}, {"12800", "File System"}, {"12801", "Registry"}, {"12802", "Kernel Object"}, {"12804", "Other Object Access Events"},
        {"12807", "Handle Manipulation"}, {"12808", "File Share"}, {"12812", "Removable Storage"}, {"13312", "Process Creation"},
        {"13313", "Process Termination"}, {"13316", "Plug and Play Events"}, {"13568", "Audit Policy Change"}, {"13824", "User Account Management"},
        {"13825", "Computer Account Management"}, {"13826", "Security Group Management"}, {"14336", "Credential Validation"}, {"104", "Log clear"}}

    Public Function OttieniCategoriaAttivita(task As String, livello As String) As String
        Dim c As String = Nothing
        Return If(task IsNot Nothing AndAlso Categorie.TryGetValue(task, c), c, If(livello, ""))
    End Function

    Public Function OttieniCategoriaAttivita(record As EventLogRecord) As String
        Return OttieniCategoriaAttivita(If(record.Task, 0).ToString(), record.LevelDisplayName)
    End Function

    Public Function GetPropertySafe(properties As IList(Of EventProperty), index As Integer) As String
        If properties Is Nothing OrElse index >= properties.Count OrElse properties(index).Value Is Nothing Then Return ""
        Return properties(index).Value.ToString()
    End Function

    Private ReadOnly BugCheck As New Dictionary(Of Long, String) From {
        {&HA, "IRQL_NOT_LESS_OR_EQUAL"}, {&H19, "BAD_POOL_HEADER"}, {&H1A, "MEMORY_MANAGEMENT"}, {&H1E, "KMODE_EXCEPTION_NOT_HANDLED"},
        {&H3B, "SYSTEM_SERVICE_EXCEPTION"}, {&H50, "PAGE_FAULT_IN_NONPAGED_AREA"}, {&H7B, "INACCESSIBLE_BOOT_DEVICE"},
        {&H7E, "SYSTEM_THREAD_EXCEPTION_NOT_HANDLED"}, {&H7F, "UNEXPECTED_KERNEL_MODE_TRAP"}, {&H9F, "DRIVER_POWER_STATE_FAILURE"},
        {&HC2, "BAD_POOL_CALLER"}, {&HD1, "DRIVER_IRQL_NOT_LESS_OR_EQUAL"}, {&HEF, "CRITICAL_PROCESS_DIED"}, {&HF4, "CRITICAL_OBJECT_TERMINATION"},
        {&H101, "CLOCK_WATCHDOG_TIMEOUT"}, {&H116, "VIDEO_TDR_FAILURE"}, {&H124, "WHEA_UNCORRECTABLE_ERROR"}, {&H133, "DPC_WATCHDOG_VIOLATION"},
        {&H139, "KERNEL_SECURITY_CHECK_FAILURE"}}

    ' The bug-check's name from its code, such as "0x0000007e (0x..., ...)"; "UNKNOWN_BUGCHECK (code)" otherwise.
    Public Function InterpretaBugcheck(codice As String) As String
        Dim nome As String = Nothing
        Dim c As String = GetStringa(If(codice, "").Trim(), " ")
        Try
            If BugCheck.TryGetValue(Convert.ToInt64(c.Replace("0x", "").Replace("0X", ""), 16), nome) Then Return nome
        Catch
        End Try
        Return "UNKNOWN_BUGCHECK (" & c & ")"
    End Function

    ' An application crash or hang reported by Windows Error Reporting (properties: event name at 2,
    ' application at 5, its version at 6, faulting module at 8); "" for any other record.
    Public Function InterpretaAppCrash(record As EventRecord) As String
        Dim tipo As String = GetPropertySafe(record.Properties, 2)
        If Not {"APPCRASH", "BEX", "BEX64", "AppHangB1", "MoAppCrash"}.Contains(tipo) Then Return ""
        Return tipo & ": " & GetPropertySafe(record.Properties, 5) & " " & GetPropertySafe(record.Properties, 6) & " - " & GetPropertySafe(record.Properties, 8)
    End Function

    ' The stored next routine time, or a past date where none is stored or it can't be read, so the first routine runs at once.
    Public Function GetDataRoutineOrDefault() As DateTime
        Dim d As DateTime
        If DateTime.TryParse(ConfigStateManager.UltimaRoutine, d) Then Return d
        Return DateTime.MinValue
    End Function

End Module
