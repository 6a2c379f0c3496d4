' Stands in for System.Management (WMI): instances read from %SystemRoot%\System32\wbem\Repository\wmi.xml, WQL applied here.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace System.Management
    Public Enum AuthenticationLevel
        PacketPrivacy = 6
    End Enum

    Public Enum ImpersonationLevel
        Impersonate = 3
    End Enum

    Public Class ManagementException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ConnectionOptions
        Public Property Username As String
        Public Property Password As String
        Public Property Authentication As AuthenticationLevel
        Public Property Impersonation As ImpersonationLevel
    End Class

    ' Every machine name maps to the one local repository file.
    Public Class ManagementScope
        Public ReadOnly Property Options As ConnectionOptions
        Public Sub New(path As String)
            Me.New(path, New ConnectionOptions)
        End Sub
        Public Sub New(path As String, options As ConnectionOptions)
            Me.Options = options
        End Sub
        ''' <summary>
        ''' Connect does nothing and the options are never checked, so wrong credentials or an
        ''' unreachable machine raise no error, unlike WMI, which fails on connecting.
        ''' </summary>
        Public Sub Connect()
        End Sub
    End Class

    Public Class ObjectQuery
        Public ReadOnly Property QueryString As String
        Public Sub New(query As String)
            QueryString = query
        End Sub
    End Class

    Public Class SelectQuery
        Inherits ObjectQuery
        Public Sub New(query As String)
            MyBase.New(query)
        End Sub
    End Class

    ' An attribute is a property (a String); a child element is an embedded object when it has attributes,
    ' else an array (ManagementBaseObject()) of its child elements. Names match case-insensitively.
    Public Class ManagementBaseObject
        Friend ReadOnly E As XElement
        Friend Sub New(e As XElement)
            Me.E = e
        End Sub
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim a = Wql.Attr(E, name)
                ' Properties come back as strings, where real WMI gives typed values such as
                ' UInt32 or Boolean.
                If a IsNot Nothing Then Return a.Value
                Dim c = Wql.Child(E, name)
                ' A property that is not present gives Nothing here, where the real indexer throws
                ' ManagementException.
                If c Is Nothing Then Return Nothing
                If c.HasAttributes Then Return New ManagementBaseObject(c)
                Return c.Elements.Select(Function(x) New ManagementBaseObject(x)).ToArray()
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject
        Friend Sub New(e As XElement)
            MyBase.New(e)
        End Sub
        ' The out-parameters are the instance's child element named after the method; Nothing where absent.
        Public Function InvokeMethod(methodName As String, inParameters As ManagementBaseObject, options As Object) As ManagementBaseObject
            ' inParameters and options are ignored and no method runs.
            Dim c = Wql.Child(E, methodName)
            Return If(c Is Nothing, Nothing, New ManagementBaseObject(c))
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly Query As ObjectQuery
        Public Sub New(queryString As String)
            Query = New ObjectQuery(queryString)
        End Sub
        Public Sub New(scope As String, queryString As String)
            ' The scope string is ignored, so any namespace reads the same repository file.
            Me.New(queryString)
        End Sub
        Public Sub New(scope As ManagementScope, query As ObjectQuery)
            Me.Query = query
        End Sub
        Public Function [Get]() As ManagementObjectCollection
            ' The SELECT list is ignored and every attribute stays readable, whereas real WMI
            ' returns only the selected properties.
            Dim m = Regex.Match(Query.QueryString, "^\s*SELECT\s+.+?\s+FROM\s+(\w+)(?:\s+WHERE\s+(.+?))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New ManagementException("Invalid query")
            Dim r As New ManagementObjectCollection
            For Each e In XElement.Load(IO.Path.Combine(Environment.GetEnvironmentVariable("SystemRoot"), "System32", "wbem", "Repository", "wmi.xml")).Elements
                If String.Equals(e.Name.LocalName, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) AndAlso
                   (Not m.Groups(2).Success OrElse Wql.Match(m.Groups(2).Value, e)) Then r.Add(New ManagementObject(e))
            Next
            Return r
        End Function
    End Class

    ' WHERE conditions over an element's attributes: = <> != < > <= >= LIKE, IS [NOT] NULL, AND, OR, NOT, ( ).
    ' A missing attribute is NULL (only IS NULL holds); TRUE/FALSE equal 1/0; numbers compare as numbers.
    Friend Module Wql
        Function Attr(e As XElement, n As String) As XAttribute
            Return e.Attributes.FirstOrDefault(Function(a) String.Equals(a.Name.LocalName, n, StringComparison.OrdinalIgnoreCase))
        End Function

        Function Child(e As XElement, n As String) As XElement
            Return e.Elements.FirstOrDefault(Function(c) String.Equals(c.Name.LocalName, n, StringComparison.OrdinalIgnoreCase))
        End Function

        Function Match(condition As String, e As XElement) As Boolean
            Dim t = Regex.Matches(condition, "'(?:\\.|[^'\\])*'|""(?:\\.|[^""\\])*""|<>|!=|<=|>=|[=<>()]|[^\s=<>!()'""]+").Cast(Of Text.RegularExpressions.Match).Select(Function(x) x.Value).ToList()
            Dim ps As New Parser With {.T = t, .E = e}
            Try
                Dim r = ps.OrX()
                If ps.P = t.Count Then Return r
            Catch ex As ArgumentOutOfRangeException
            End Try
            Throw New ManagementException("Invalid query")
        End Function

        Private Class Parser
            Public T As List(Of String), E As XElement, P As Integer

            Private Function Peek(s As String) As Boolean
                Return P < T.Count AndAlso String.Equals(T(P), s, StringComparison.OrdinalIgnoreCase)
            End Function

            Function OrX() As Boolean
                Dim r = AndX()
                While Peek("OR")
                    P += 1
                    r = AndX() Or r
                End While
                Return r
            End Function

            Private Function AndX() As Boolean
                Dim r = NotX()
                While Peek("AND")
                    P += 1
                    r = NotX() And r
                End While
                Return r
            End Function

            Private Function NotX() As Boolean
                If Peek("NOT") Then
                    P += 1
                    Return Not NotX()
                End If
                If Peek("(") Then
                    P += 1
                    Dim r = OrX()
                    P += 1
                    Return r
                End If
                Dim a = Attr(E, T(P))
                Dim op = T(P + 1).ToUpperInvariant()
                P += 3
                If op = "IS" Then
                    Dim neg = String.Equals(T(P - 1), "NOT", StringComparison.OrdinalIgnoreCase)
                    If neg Then P += 1
                    Return (a Is Nothing) <> neg
                End If
                Dim lit = T(P - 1)
                If lit.StartsWith("'") OrElse lit.StartsWith("""") Then lit = Regex.Replace(lit.Substring(1, lit.Length - 2), "\\(.)", "$1")
                If a Is Nothing Then Return False
                If op = "LIKE" Then Return Regex.IsMatch(a.Value, "^" & Regex.Escape(lit).Replace("%", ".*").Replace("_", ".") & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim x, y As Double, v = Norm(a.Value), w = Norm(lit), c As Integer
                If Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso Double.TryParse(w, NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
                    c = x.CompareTo(y)
                Else
                    c = String.Compare(v, w, StringComparison.OrdinalIgnoreCase)
                End If
                Select Case op
                    Case "=" : Return c = 0
                    Case "<>", "!=" : Return c <> 0
                    Case "<" : Return c < 0
                    Case ">" : Return c > 0
                    Case "<=" : Return c <= 0
                    Case ">=" : Return c >= 0
                End Select
                Throw New ManagementException("Invalid query")
            End Function

            Private Shared Function Norm(s As String) As String
                If String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) Then Return "1"
                If String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then Return "0"
                Return s
            End Function
        End Class
    End Module
End Namespace
