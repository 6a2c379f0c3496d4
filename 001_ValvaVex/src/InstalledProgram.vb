Imports System.Management
Imports Microsoft.Win32

''' <summary>
''' One row of the programs (PRG--) and hardware (HWD--) inventories.
''' </summary>
Public Class InstalledProgram

    Public Property DisplayName As String
    Public Property Version As String
    Public Property IsUpdate As Boolean
    Public Property Group As String
    Public Property Installed As String

    Private Shared ReadOnly ChiaviUninstall As String() = {
        "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall",
        "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}

    ''' <summary>
    ''' The programs of the Uninstall keys with a DisplayName: DisplayVersion, Publisher as the group and
    ''' InstallDate (yyyyMMdd). An entry with a ParentKeyName or a ReleaseType naming an update is an update,
    ''' listed only where includeUpdates holds.
    ''' </summary>
    Public Shared Function GetInstalledPrograms(machine As String, includeUpdates As Boolean) As List(Of InstalledProgram)
        Dim lista As New List(Of InstalledProgram)
        Using radice As RegistryKey = If(String.Equals(machine, Environment.MachineName, StringComparison.OrdinalIgnoreCase),
                                        Registry.LocalMachine, RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, machine))
            For Each percorso As String In ChiaviUninstall
                Using chiave As RegistryKey = radice.OpenSubKey(percorso)
                    If chiave Is Nothing Then Continue For
                    For Each nome As String In chiave.GetSubKeyNames()
                        Using voce As RegistryKey = chiave.OpenSubKey(nome)
                            Dim display As String = CStr(voce.GetValue("DisplayName", ""))
                            If display = "" Then Continue For
                            Dim aggiornamento As Boolean = CStr(voce.GetValue("ParentKeyName", "")) <> "" OrElse
                                CStr(voce.GetValue("ReleaseType", "")).Contains("Update") OrElse CStr(voce.GetValue("ReleaseType", "")) = "Hotfix"
                            If aggiornamento AndAlso Not includeUpdates Then Continue For
                            lista.Add(New InstalledProgram With {.DisplayName = display, .Version = CStr(voce.GetValue("DisplayVersion", "")),
                                      .IsUpdate = aggiornamento, .Group = CStr(voce.GetValue("Publisher", "")), .Installed = CStr(voce.GetValue("InstallDate", ""))})
                        End Using
                    Next
                End Using
            Next
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' The devices (Win32_PnPEntity, grouped by PNPClass) and the services (Win32_Service, in the group
    ''' "Servizi", or "Services" where the texts are not Italian, with their state as version).
    ''' </summary>
    Public Shared Function GetHardware(machine As String) As List(Of InstalledProgram)
        Dim lista As New List(Of InstalledProgram)
        Dim ambito As String = "\\" & machine & "\root\cimv2"
        For Each dev As ManagementObject In New ManagementObjectSearcher(ambito, "SELECT * FROM Win32_PnPEntity").Get()
            lista.Add(New InstalledProgram With {.DisplayName = CStr(IfNull(dev("Name"), "")), .Version = CStr(IfNull(dev("Manufacturer"), "")),
                      .Group = CStr(IfNull(dev("PNPClass"), "")), .Installed = ""})
        Next
        For Each srv As ManagementObject In New ManagementObjectSearcher(ambito, "SELECT * FROM Win32_Service").Get()
            lista.Add(New InstalledProgram With {.DisplayName = CStr(IfNull(srv("DisplayName"), "")), .Version = CStr(IfNull(srv("State"), "")),
                      .Group = If(m_LinguaAttiva = "it", "Servizi", "Services"), .Installed = ""})
        Next
        Return lista
    End Function

End Class
