' Stand-in for System.DirectoryServices.AccountManagement: finds users and their groups in a tab-separated directory file named by AD_DIRECTORY_FILE.
Imports System.IO

Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Machine = 0
        Domain = 1
    End Enum

    ''' <summary>The directory to search. Both context types read the same AD_DIRECTORY_FILE.</summary>
    Public Class PrincipalContext
        Implements IDisposable
        Friend ReadOnly ContextType As ContextType

        Public Sub New(contextType As ContextType)
            Me.ContextType = contextType
        End Sub

        ''' <summary>The file is read per look-up, so nothing stays open.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class Principal
        Implements IDisposable
        Public Property Name As String

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The principals a search found.</summary>
    Public Class PrincipalSearchResult(Of T As Principal)
        Inherits List(Of T)
        Implements IDisposable

        Public Sub New(found As IEnumerable(Of T))
            MyBase.New(found)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class GroupPrincipal
        Inherits Principal
    End Class

    ''' <summary>
    ''' A user from one line of the directory file:
    ''' samAccountName, SID, display name, email, comma-separated groups[, phone] (tab-separated).
    ''' </summary>
    Public Class UserPrincipal
        Inherits Principal
        Private _fields As String()

        Public ReadOnly Property DisplayName As String
            Get
                Return Field(2)
            End Get
        End Property
        ''' <summary>First word of the display name.</summary>
        Public ReadOnly Property GivenName As String
            Get
                Return If(DisplayName Is Nothing, Nothing, DisplayName.Split(" "c)(0))
            End Get
        End Property
        ''' <summary>The display name after its first word; Nothing for a one-word name.</summary>
        Public ReadOnly Property Surname As String
            Get
                Dim i = If(DisplayName, "").IndexOf(" "c)
                Return If(i < 0, Nothing, DisplayName.Substring(i + 1))
            End Get
        End Property
        Public ReadOnly Property SamAccountName As String
            Get
                Return Field(0)
            End Get
        End Property
        Public ReadOnly Property Sid As Global.System.Security.Principal.SecurityIdentifier
            Get
                Return New Global.System.Security.Principal.SecurityIdentifier(Field(1))
            End Get
        End Property
        Public ReadOnly Property EmailAddress As String
            Get
                Return Field(3)
            End Get
        End Property
        Public ReadOnly Property VoiceTelephoneNumber As String
            Get
                Return Field(5)
            End Get
        End Property

        Private Function Field(i As Integer) As String
            Return If(i < _fields.Length AndAlso _fields(i).Trim() <> "", _fields(i).Trim(), Nothing)
        End Function

        Public Function GetGroups() As PrincipalSearchResult(Of Principal)
            Return New PrincipalSearchResult(Of Principal)(If(Field(4), "").Split(","c).Select(Function(g) g.Trim()).Where(Function(g) g <> "").
                Select(Function(g) New GroupPrincipal With {.Name = g}))
        End Function

        ''' <summary>
        ''' Finds a user by account name (a DOMAIN\ prefix or @domain suffix is ignored) or SID;
        ''' Nothing when AD_DIRECTORY_FILE is unset or missing or has no such user.
        ''' </summary>
        Public Shared Function FindByIdentity(context As PrincipalContext, identityValue As String) As UserPrincipal
            Dim file = Environment.GetEnvironmentVariable("AD_DIRECTORY_FILE")
            If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) OrElse String.IsNullOrEmpty(identityValue) Then Return Nothing
            Dim account = identityValue.Substring(identityValue.LastIndexOf("\"c) + 1)
            If account.Contains("@") Then account = account.Substring(0, account.IndexOf("@"c))
            For Each line In IO.File.ReadAllLines(file)
                Dim f = line.Split(vbTab(0))
                If f.Length < 2 OrElse line.StartsWith("#") Then Continue For
                If String.Equals(f(0).Trim(), account, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(f(1).Trim(), identityValue, StringComparison.OrdinalIgnoreCase) Then
                    Dim u As New UserPrincipal With {._fields = f}
                    u.Name = If(u.DisplayName, f(0).Trim())
                    Return u
                End If
            Next
            Return Nothing
        End Function
    End Class

End Namespace
