Imports System.Net
Imports Xunit

' Drives the page that run.sh serves, as a signed-in browser would.
Public Class ChangeTests
    Private Const Url As String = "http://127.0.0.1:8080/change.aspx"

    ''' <summary>
    ''' WebClient sends these as HTTP Basic after the 401 challenge, and the sign-in module keeps
    ''' only the name, so the fixed password "x" is enough.
    ''' </summary>
    Private Shared Function Client(user As String) As WebClient
        Return New WebClient With {.Credentials = New NetworkCredential(user, "x")}
    End Function

    ' The answer to the posted form, an error page's too.
    Private Shared Function Post(user As String, current As String) As String
        ' The page is fetched first for its hidden __VIEWSTATE and __EVENTVALIDATION values, which
        ' ASP.NET checks before it runs Button1's handler on the post.
        Dim page = Client(user).DownloadString(Url)
        Dim form As New Specialized.NameValueCollection From {{"txtcurpass", current}, {"txtnewpass", "New-Pass22"}, {"txtconpass", "New-Pass22"}, {"Button1", ""}}
        For Each field In {"__VIEWSTATE", "__EVENTVALIDATION"}
            ' The group captures the value attribute written after the field's name; if the field
            ' is not on the page, Groups(1).Value is an empty string.
            form(field) = Text.RegularExpressions.Regex.Match(page, field & """ value=""([^""]*)").Groups(1).Value
        Next
        Try
            Return Text.Encoding.UTF8.GetString(Client(user).UploadValues(Url, form))
        Catch ex As WebException
            ' An error status makes UploadValues throw, so the error page's body is read from the
            ' exception instead.
            Return New IO.StreamReader(ex.Response.GetResponseStream()).ReadToEnd()
        End Try
    End Function

    <Fact>
    Public Sub ShowsSignedInName()
        Assert.Contains("value=""alice""", Client("alice").DownloadString(Url))
    End Sub

    <Fact>
    Public Sub ChangesPassword()
        Post("alice", "Start-Pass1")
        Dim ldap As New Novell.Directory.Ldap.LdapConnection()
        ldap.Connect("127.0.0.1", Novell.Directory.Ldap.LdapConnection.DEFAULT_PORT)
        ' Bind throws if the password was not changed to New-Pass22, and that fails the test
        ' without an Assert.
        ldap.Bind("alice@ad.test", "New-Pass22")
    End Sub

    <Fact>
    Public Sub WrongPasswordThenLocked()
        Assert.Contains("alert('The password could not be changed.')", Post("bob", "Wrong-1"))
        ' The same wrong password a second time must report the lock, so the test directory has to
        ' lock bob after one failed change.
        Assert.Contains("alert('Your account is locked.')", Post("bob", "Wrong-1"))
    End Sub

    <Fact>
    Public Sub UnknownNameNotFound()
        ' With "b*", the name must be searched for literally and not as a wildcard, so a name such
        ' as bob must not match it.
        For Each name In {"nobody", "b*"}
            Assert.Contains("User not found", Post(name, "x"))
        Next
    End Sub
End Class
