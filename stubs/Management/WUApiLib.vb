' Stands in for WUApiLib (Windows Update Agent): the updates listed in %SystemRoot%\SoftwareDistribution\updates.xml.
Imports System.Globalization
Imports System.Management

Namespace WUApiLib
    Public Class UpdateSession
        Public Function CreateUpdateSearcher() As IUpdateSearcher
            Return New IUpdateSearcher
        End Function
    End Class

    ' Criteria such as "IsInstalled=0 OR IsInstalled=1" are applied to the <Update> attributes (true/false equal 1/0).
    Public Class IUpdateSearcher
        ''' <summary>
        ''' Each call reads the local file again and never contacts the Windows Update service or an
        ''' update server, as the library's search does.
        ''' </summary>
        Public Function Search(criteria As String) As ISearchResult
            Dim r As New ISearchResult
            For Each e In XElement.Load(IO.Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "SoftwareDistribution", "updates.xml")).Elements
                If Wql.Match(criteria, e) Then r.Updates.Add(New IUpdate(e))
            Next
            Return r
        End Function
    End Class

    Public Class ISearchResult
        Public ReadOnly Property Updates As New List(Of IUpdate)
    End Class

    Public Class IUpdateIdentity
        Public Property UpdateID As String
    End Class

    Public Class IUpdate
        Public ReadOnly Property Title As String
        Public ReadOnly Property Description As String
        Public ReadOnly Property SupportUrl As String
        Public ReadOnly Property LastDeploymentChangeTime As Date
        Public ReadOnly Property MsrcSeverity As String
        Public ReadOnly Property IsInstalled As Boolean
        Public ReadOnly Property IsDownloaded As Boolean
        Public ReadOnly Property Identity As IUpdateIdentity

        Friend Sub New(e As XElement)
            Title = e.@Title
            Description = e.@Description
            SupportUrl = e.@SupportUrl
            LastDeploymentChangeTime = Date.Parse(e.@LastDeploymentChangeTime, CultureInfo.InvariantCulture)
            MsrcSeverity = e.@MsrcSeverity
            IsInstalled = CBool(e.@IsInstalled)
            IsDownloaded = CBool(e.@IsDownloaded)
            Identity = New IUpdateIdentity With {.UpdateID = e.@UpdateID}
        End Sub
    End Class
End Namespace
