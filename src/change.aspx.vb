Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.DirectoryServices
Imports System.Security.Principal
Public Class change
    Inherits System.Web.UI.Page

    Protected WithEvents txtusername As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents txtcurpass As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents txtnewpass As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents txtconpass As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        txtusername.Text = User.Identity.Name
    End Sub

    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ChangePassword(txtusername.Text, txtcurpass.Text, txtnewpass.Text)
    End Sub

    Public Shared Function GetUser(ByVal UserId As String) As DirectoryEntry

        'Gets the root path
        Dim strDE As String = GetRootPath()

        'Create a  directory entry
        Dim deDirEntry As New DirectoryEntry(strDE)

        'Create a directory searcher and put our directory entry in
        Dim D_Searcher As New DirectorySearcher(deDirEntry)

        'Set a filter
        D_Searcher.Filter = "(&(objectClass=user)(samAccountName=" & EscapeLdapFilter(UserId) & "))"

        'Do a search on the directory (for everything or anything that matches the userID
        Dim mySearchResult As SearchResult = D_Searcher.FindOne
        D_Searcher.Dispose()
        deDirEntry.Dispose()

        'Check for no results
        If mySearchResult IsNot Nothing Then
            Return mySearchResult.GetDirectoryEntry
        Else
            Return Nothing
        End If

    End Function

    'Escapes the special characters of an LDAP search filter value
    Private Shared Function EscapeLdapFilter(ByVal value As String) As String
        ' Nothing returns an empty string instead of throwing.
        If value Is Nothing Then Return String.Empty

        Dim sb As New System.Text.StringBuilder()
        ' Each special character becomes a backslash plus its two-digit hex code, e.g. "a*b"
        ' becomes "a\2ab", so the value cannot add wildcards or extra filter terms.
        For Each ch As Char In value
            Select Case ch
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(ch)
            End Select
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Determines if the account is locked out
    ''' </summary>
    ''' <param name="userName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsAccountLocked(ByVal userName As String) As Boolean
        Try
            'Get the user
            Using entry As DirectoryEntry = GetUser(userName)

                'Check for no user
                If entry Is Nothing Then Return False

                ' InvokeGet reads the ADSI IsAccountLocked property, returned as Object, so CBool
                ' converts it.
                If CBool(entry.InvokeGet("IsAccountLocked")) Then Return True

                Return False
            End Using
        Catch ex As Exception
            ' The original exception text is kept in the new message, since the inner exception is
            ' not attached.
            Throw New System.Exception("Error checking for locked account. " & ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' A searcher built without a root uses the current domain as its search root; only the path
    ''' string is kept, so the searcher is disposed at once.
    ''' </summary>
    Private Shared Function GetRootPath() As String
        Dim ds As DirectorySearcher = New DirectorySearcher()
        Dim s As String = ds.SearchRoot.Path
        ds.Dispose()

        Return s
    End Function

    Public Shared Sub ChangePassword(ByVal UserId As String, ByVal OldPassword As String, ByVal NewPassword As String)

        'Get the user
        Dim entry As DirectoryEntry = GetUser(UserId)

        'Check for no user
        If entry Is Nothing Then Throw New System.Exception("Error changing password.  User not found")

        ' Invoke wraps errors raised by the ADSI ChangePassword method in
        ' TargetInvocationException, so a wrong current password or a policy rejection lands in
        ' the first Catch.
        Try

            'Change the password.
            entry.Invoke("ChangePassword", New Object() {OldPassword, NewPassword})


            'Commit the changes to the users entry
            entry.CommitChanges()

        Catch ex As System.Reflection.TargetInvocationException

            'Check Account Locked
            If IsAccountLocked(UserId) = True Then
                CType(HttpContext.Current.Handler, Page).ClientScript.RegisterStartupScript(GetType(change), "AccountLocked", "alert('Your account is locked.')", True)
            Else
                CType(HttpContext.Current.Handler, Page).ClientScript.RegisterStartupScript(GetType(change), "BadPassword", "alert('The password could not be changed.')", True)
            End If
        Catch ex As Exception

            ' Bare Throw rethrows with the original stack trace intact.
            Throw
        Finally
            entry.Dispose()
        End Try

    End Sub

End Class
