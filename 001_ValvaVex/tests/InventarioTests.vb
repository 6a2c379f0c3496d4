' Checks the inventory rows the agent writes from the machine data and from registry keys, plus
' three helpers of Main called directly. Prepara runs inside Avvia before the agent starts, so its
' Uninstall entries are read on the first inventory. Each Fact waits through Record for one row
' picked by a unique name and compares fields as text. The Theory cases feed fixed inputs to the
' mask translator, and to FormattaData through reflection.
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' The inventory (INF, PRG, HWD, UPD, USR, TSK, SHR), run by the routine from the agent's start on
''' machine/Windows (WMI, tasks, updates) and the Uninstall keys written here.
''' </summary>
Public Class InventarioTests

    ' Input laid out before the agent starts.
    Public Shared Sub Prepara()
        ' The three keys cover a program with publisher and a date that parses, an update marked
        ' by ParentKeyName, and a program whose InstallDate does not parse.
        ' Programmi_ConAggiornamenti checks one row for each.
        Dim radice As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(radice & "EditorProva")
            k.SetValue("DisplayName", "Editor Prova")
            k.SetValue("DisplayVersion", "2.1.0")
            k.SetValue("Publisher", "Prova Srl")
            k.SetValue("InstallDate", "20240315")
        End Using
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(radice & "KB5001234")
            k.SetValue("DisplayName", "Aggiornamento KB5001234")
            k.SetValue("ParentKeyName", "OperatingSystem")
            k.SetValue("InstallDate", "20240110")
        End Using
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(radice & "DataIgnota")
            k.SetValue("DisplayName", "Programma Senza Data")
            k.SetValue("InstallDate", "sconosciuta")
        End Using
    End Sub

    <Fact>
    Public Sub Info_Macchina()
        Avvia()
        ' The machine row is found by Environment.MachineName. VersioneClient is compared with the
        ' informational version attribute of the agent's assembly, so it follows whatever the
        ' build stamps there.
        Dim r = Record("INF--", "Nome", Environment.MachineName)
        Assert.Equal("Microsoft Windows 10 Pro", r("SistemaOperativo"))
        Assert.Equal("10.0.19045", r("VersioneSistema"))
        Assert.Equal("Intel(R) Core(TM) i5-8500 CPU @ 3.00GHz", r("Cpu"))
        Assert.Equal("00:11:22:33:44:55", r("MacAddress"))
        Assert.Equal("SN-4242", r("Seriale"))
        Assert.Equal("Workstation: Domain", r("Tipo"))
        Assert.Equal("50", r("Spazio"))
        Assert.Equal(GetType(ValvaVex.Main).Assembly.GetCustomAttributes(GetType(AssemblyInformationalVersionAttribute), False).Cast(Of AssemblyInformationalVersionAttribute)().Single().InformationalVersion, r("VersioneClient"))
    End Sub

    <Fact>
    Public Sub Programmi_ConAggiornamenti()
        Avvia()
        Dim p = Record("PRG--", "Programma", "Editor Prova")
        ' The yyyyMMdd InstallDate is expected back as dd/MM/yyyy. The update row has no Publisher
        ' and is still listed by its DisplayName.
        Assert.Equal({"2.1.0", "Prova Srl", "15/03/2024", "P"}, {p("Versione"), p("Gruppi"), p("Inserimento"), p("Tipo")})
        Assert.Equal("10/01/2024", Record("PRG--", "Programma", "Aggiornamento KB5001234")("Inserimento"))
        ' A date that does not parse is kept as it is, and the list goes on.
        Assert.Equal("sconosciuta", Record("PRG--", "Programma", "Programma Senza Data")("Inserimento"))
    End Sub

    <Fact>
    Public Sub Hardware_DispositiviEServizi()
        Avvia()
        Dim h = Record("HWD--", "Programma", "Realtek PCIe GbE Family Controller")
        ' Devices are expected with the manufacturer in Versione, the class in Gruppi and type H.
        ' Services reuse those columns with their state, Servizi and type S.
        Assert.Equal({"Realtek", "Net", "H"}, {h("Versione"), h("Gruppi"), h("Tipo")})
        Dim s = Record("HWD--", "Programma", "Spooler di stampa")
        Assert.Equal({"Running", "Servizi", "S"}, {s("Versione"), s("Gruppi"), s("Tipo")})
    End Sub

    <Fact>
    Public Sub Updates_InstallatiENo()
        Avvia()
        Dim i = Record("UPD--", "Titolo", "2024-03 Cumulative Update (KB5035845)")
        ' Installed is written as Boolean text and LastDate day first. An update that is not
        ' installed still gets a row, with Installed False.
        Assert.Equal({"Critical", "True", "12/03/2024", "11111111-1111-1111-1111-111111111111"}, {i("Severity"), i("Installed"), i("LastDate"), i("Identity")})
        Assert.Equal("False", Record("UPD--", "Titolo", "Defender Antivirus Definitions (KB2267602)")("Installed"))
    End Sub

    <Fact>
    Public Sub Utenti_LocaliConGruppi()
        Avvia()
        Dim o = Record("USR--", "Utente", "ospite")
        ' A user with no group gets one row with an empty Gruppo and a placeholder LastPassword. A
        ' user in two groups gets one row per group in order, and the other fields are checked on
        ' the first. The user named dominio must be absent.
        Assert.Equal({"", "0", "1900-01-01 00:00:00"}, {o("Gruppo"), o("Attivo"), o("LastPassword")})
        Dim m = Records("USR--").Where(Function(r) r("Utente") = "mario").ToList()
        Assert.Equal({"Administrators", "Users"}, m.Select(Function(r) r("Gruppo")).ToArray())
        Assert.Equal({"2", "2024-03-15 10:20:30", "2024-04-01 08:00:00", "True"}, {m(0)("Attivo"), m(0)("LastPassword"), m(0)("BadPassword"), m(0)("PasswordNeverExpire")})
        Assert.Null(Record("USR--", "Utente", "dominio", 1))
    End Sub

    <Fact>
    Public Sub Task_DiOgniCartella()
        Avvia()
        Dim b = Record("TSK--", "NomeTask", "Backup")
        ' Categoria is the task's folder path, \ for the root. ProssimaEsecuzione is checked only
        ' on its time part, since the date of the next run moves with the clock.
        Assert.Equal({"Ready", "PC\mario", "C:\Tools\backup.exe", "1", "\"}, {b("StatoTask"), b("UtenteTask"), b("AzioneEseguibile"), b("StatoAttivo"), b("Categoria")})
        Assert.EndsWith("22:00:00", b("ProssimaEsecuzione"))
        Dim n = Record("TSK--", "NomeTask", "Notifica")
        ' A task with no executable action is expected with the No Action text and StatoAttivo 0.
        Assert.Equal({"Disabled", "No Action", "0", "\Microsoft\Windows"}, {n("StatoTask"), n("AzioneEseguibile"), n("StatoAttivo"), n("Categoria")})
    End Sub

    <Fact>
    Public Sub Share_Permessi()
        Avvia()
        ' Each account in the share's permissions gets its own row. The second account's expected
        ' text is taken from TraduciPermessiShares itself.
        Dim e = Record("SHR--", "Utente", "Everyone")
        Assert.Equal({"Dati", "C:\Dati", "Controllo completo"}, {e("Condivisione"), e("Percorso"), e("Permessi")})
        Dim m = Record("SHR--", "Utente", "mario")
        Assert.Equal({"PC", ValvaVex.Main.TraduciPermessiShares(&H1200A9)}, {m("Dominio"), m("Permessi")})
    End Sub

    ''' <summary>
    ''' Bits outside the known names give Sconosciuto with the mask in decimal: &amp;H40000 is
    ''' 262144. A full mask gives one summary label rather than a list of its bits.
    ''' </summary>
    <Theory>
    <InlineData(&H1F01FF, "Controllo completo")>
    <InlineData(&H1200A9, "Lettura dati, Lettura attributi estesi, Esecuzione, Lettura attributi, Lettura autorizzazioni, Sincronizzazione, Lettura")>
    <InlineData(&H1, "Lettura dati")>
    <InlineData(&H10000, "Eliminazione")>
    <InlineData(&H40000, "Sconosciuto (262144)")>
    Public Sub Regola_MaschereShare(maschera As Integer, atteso As String)
        Assert.Equal(atteso, ValvaVex.Main.TraduciPermessiShares(maschera))
    End Sub

    ''' <summary>
    ''' Only an eight-digit value is reordered to dd/MM/yyyy. Six or seven digits give the first of
    ''' January of the year in the first four digits, and text with separators comes back unchanged.
    ''' </summary>
    <Theory>
    <InlineData("20241018", "18/10/2024")>
    <InlineData("202411", "01/01/2024")>
    <InlineData("2024101", "01/01/2024")>
    <InlineData("18/10/2024", "18/10/2024")>
    <InlineData("2024-10-18", "2024-10-18")>
    <InlineData("", "")>
    Public Sub Regola_FormattaData(testo As String, atteso As String)
        ' FormattaData is not public, so it is fetched by name as a shared non-public method.
        ' Invoke returns Object, compared with the expected string.
        Dim m = GetType(ValvaVex.Main).GetMethod("FormattaData", BindingFlags.NonPublic Or BindingFlags.Static)
        Assert.Equal(atteso, m.Invoke(Nothing, {testo}))
    End Sub

    <Fact>
    Public Sub Regola_DiskUsageTotale()
        Avvia()
        ' The total is read from the machine data that Avvia copies into SystemRoot, hence Avvia
        ' first.
        Assert.Equal(3.0, ValvaVex.Main.GetDiskUsage_WMI())
    End Sub

End Class
