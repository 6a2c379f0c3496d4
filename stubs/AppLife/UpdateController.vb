' Stands in for the AppLife update controller (Kjs.AppLife.Update.Controller): a location offers version.txt and <version>.zip.
Imports System.ComponentModel
Imports System.IO.Compression
Imports System.Net
Imports System.Threading

Namespace Kjs.AppLife.Update.Controller

    Public Delegate Sub CheckForUpdateCompletedEventHandler(sender As Object, e As CheckForUpdateCompletedEventArgs)

    Public Class CheckForUpdateCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        Public ReadOnly Property Result As Boolean
        Friend Sub New(result As Boolean, err As Exception)
            MyBase.New(err, False, Nothing)
            Me.Result = result
        End Sub
    End Class

    Public Class UpdateInfo
        Public Property Version As Version
    End Class

    Public Class UpdateController
        Public Property ApplicationId As Guid
        ''' <summary>
        ''' ApplicationId, PublicKeyToken, UseHostAssemblyVersion, BypassProxyOnLocal and
        ''' EnableOfflineUpdates are stored but never read by this stub, so no package is verified
        ''' against the key, unlike AppLife, which checks update packages with the public key token.
        ''' </summary>
        Public Property PublicKeyToken As String
        Public Property UpdateLocation As String
        Public Property UseHostAssemblyVersion As Boolean
        Public Property BypassProxyOnLocal As Boolean
        Public Property EnableOfflineUpdates As Boolean
        Public Property CurrentUpdate As UpdateInfo
        Public Event CheckForUpdateCompleted As CheckForUpdateCompletedEventHandler
        Public Event DownloadUpdateCompleted As AsyncCompletedEventHandler
        Private _zip As String
        Private ReadOnly _host As Version

        ' The host assembly is the one that creates the controller; its version is the installed one.
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Public Sub New()
            _host = Reflection.Assembly.GetCallingAssembly().GetName().Version
        End Sub

        ' APPLIFE_UPDATE_LOCATION (a folder or URL) overrides UpdateLocation.
        Private Function Address(name As String) As Uri
            Return New Uri(New Uri(If(Environment.GetEnvironmentVariable("APPLIFE_UPDATE_LOCATION"), UpdateLocation).TrimEnd("/"c) & "/"), name)
        End Function

        Public Sub CheckForUpdateAsync()
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Dim found = False, err As Exception = Nothing
                    Try
                        Dim v = New Version(New WebClient().DownloadString(Address("version.txt")).Trim())
                        found = v > _host
                        CurrentUpdate = If(found, New UpdateInfo With {.Version = v}, Nothing)
                    Catch ex As Exception
                        err = ex
                    End Try
                    RaiseEvent CheckForUpdateCompleted(Me, New CheckForUpdateCompletedEventArgs(found, err))
                End Sub)
        End Sub

        ' Downloads <version>.zip into the temporary folder (TEMP, as set by the caller, else the system's).
        Public Sub DownloadUpdateAsync()
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Dim err As Exception = Nothing
                    Try
                        Dim dir = If(Environment.GetEnvironmentVariable("TEMP"), Path.GetTempPath()).Replace("\"c, "/"c)
                        Directory.CreateDirectory(dir)
                        _zip = Path.Combine(dir, CurrentUpdate.Version.ToString() & ".zip")
                        Call New WebClient().DownloadFile(Address(CurrentUpdate.Version.ToString() & ".zip"), _zip)
                    Catch ex As Exception
                        err = ex
                    End Try
                    RaiseEvent DownloadUpdateCompleted(Me, New AsyncCompletedEventArgs(err, False, Nothing))
                End Sub)
        End Sub

        ' Installs the downloaded files beside the executable, replacing those there.
        Public Sub ApplyUpdate()
            Using z = ZipFile.OpenRead(_zip)
                For Each en In z.Entries
                    Dim target = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, en.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    If en.Name <> "" Then en.ExtractToFile(target, True)
                Next
            End Using
        End Sub
    End Class
End Namespace
