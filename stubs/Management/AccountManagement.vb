' Stands in for System.DirectoryServices.AccountManagement: local accounts are the Win32_UserAccount instances of the WMI file.
Imports System.Globalization
Imports System.Management

Namespace System.DirectoryServices.AccountManagement
    Public Enum ContextType
        Machine = 0
    End Enum

    Public Enum IdentityType
        SamAccountName = 0
    End Enum

    ' Every machine name maps to the one local WMI file.
    Public Class PrincipalContext
        Public Sub New(contextType As ContextType, name As String)
        End Sub
    End Class

    Public Class Principal
        Public Property Name As String
    End Class

    ' Read from the account's Win32_UserAccount element: Name, PasswordExpires (WMI's own), and the added
    ' LastPasswordSet, LastBadPasswordAttempt (ISO dates) and Groups ("Administrators;Users").
    Public Class UserPrincipal
        Inherits Principal
        Private ReadOnly O As ManagementBaseObject

        Private Sub New(o As ManagementBaseObject)
            Me.O = o
            Name = CStr(o("Name"))
        End Sub

        Public Shared Function FindByIdentity(context As PrincipalContext, identityType As IdentityType, identityValue As String) As UserPrincipal
            ' The context and identity type are ignored and the first account with that name is
            ' returned, whereas the real method throws MultipleMatchesException when several
            ' match.
            For Each u In New ManagementObjectSearcher("SELECT * FROM Win32_UserAccount WHERE Name='" & identityValue.Replace("\", "\\").Replace("'", "\'") & "'").Get()
                Return New UserPrincipal(u)
            Next
            Return Nothing
        End Function

        Public ReadOnly Property LastPasswordSet As Date?
            Get
                Return D("LastPasswordSet")
            End Get
        End Property

        Public ReadOnly Property LastBadPasswordAttempt As Date?
            Get
                Return D("LastBadPasswordAttempt")
            End Get
        End Property

        Public ReadOnly Property PasswordNeverExpires As Boolean
            Get
                Return Not CBool(If(O("PasswordExpires"), "True"))
            End Get
        End Property

        Public Function GetGroups() As List(Of Principal)
            Return CStr(If(O("Groups"), "")).Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(g) New Principal With {.Name = g.Trim()}).ToList()
        End Function

        Private Function D(n As String) As Date?
            If O(n) Is Nothing Then Return Nothing
            Return Date.Parse(CStr(O(n)), CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
