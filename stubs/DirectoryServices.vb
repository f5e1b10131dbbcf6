' Stand-in for ADSI, the Windows directory client: what change.aspx.vb calls, over LDAP.
Imports System.Web.Configuration.WebConfigurationManager
Imports Novell.Directory.Ldap

Namespace Global.System.DirectoryServices
    Public Class DirectoryEntry
        Implements IDisposable
        ' One for the process: on Mono, Novell's Disconnect can crash the server.
        Friend Shared ReadOnly Connection As New LdapConnection()
        Public ReadOnly Path As String

        Shared Sub New()
            Connection.Connect(AppSettings("LdapServer"), LdapConnection.DEFAULT_PORT)
            Connection.Bind(AppSettings("LdapUser"), AppSettings("LdapPassword"))
        End Sub

        Public Sub New(path As String)
            Me.Path = path
        End Sub

        ' ChangePassword, as a domain takes it from a user
        Public Sub Invoke(methodName As String, ParamArray args As Object())
            Try
                ' The method name is ignored, so every call changes the password; the real Invoke
                ' calls the ADSI method it is given.
                Connection.Modify(Path, {
                    New LdapModification(LdapModification.DELETE, Quoted(args(0))),
                    New LdapModification(LdapModification.ADD, Quoted(args(1)))})
            Catch ex As LdapException
                Throw New Reflection.TargetInvocationException(ex)
            End Try
        End Sub

        Private Shared Function Quoted(password As String) As LdapAttribute
            Dim bytes As Byte() = Text.Encoding.Unicode.GetBytes("""" & password & """")
            Dim value(bytes.Length - 1) As SByte
            Buffer.BlockCopy(bytes, 0, value, 0, bytes.Length)
            Return New LdapAttribute("unicodePwd", value)
        End Function

        ' IsAccountLocked
        Public Function InvokeGet(propertyName As String) As Object
            ' The property name is ignored and lockoutTime is always read; the real InvokeGet
            ' fetches the property it is given.
            Dim lockoutTime = Connection.Read(Path, {"lockoutTime"}).getAttribute("lockoutTime")
            Return lockoutTime IsNot Nothing AndAlso lockoutTime.StringValue <> "0"
        End Function

        ' Changes are written at once.
        Public Sub CommitChanges()
        End Sub

        ' The connection is the process's, so nothing is released.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DirectorySearcher
        Public Filter As String
        Public SearchRoot As DirectoryEntry

        ' Without a root, the domain is searched.
        Public Sub New(Optional searchRoot As DirectoryEntry = Nothing)
            Me.SearchRoot = If(searchRoot, New DirectoryEntry(DirectoryEntry.Connection.Read("", {"defaultNamingContext"}).getAttribute("defaultNamingContext").StringValue))
        End Sub

        Public Function FindOne() As SearchResult
            Dim results = DirectoryEntry.Connection.Search(SearchRoot.Path, LdapConnection.SCOPE_SUB, Filter, {LdapConnection.NO_ATTRS}, False)
            While results.hasMore()
                Try
                    Return New SearchResult With {.Entry = New DirectoryEntry(results.next().DN)}
                Catch ex As LdapReferralException
                End Try
            End While
            Return Nothing
        End Function

        Public Sub Dispose()
        End Sub
    End Class

    Public Class SearchResult
        Friend Entry As DirectoryEntry

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return Entry
        End Function
    End Class
End Namespace
