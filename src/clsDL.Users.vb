' Handles user-related database work: credential checks, permission lookup and removal, and
' updates to the Users table, all through the SQL helper. Verify records the signed-in name with
' clsDL.SaveSetting. The queries built as text double single quotes in names and pass ids through
' Val before embedding them.
Imports System.Data.SqlClient

Partial Public Class clsDL
    Class Users

        Public Shared Function Verify(ByVal usrName As String, ByVal usrPwd As String) As Boolean

            ' The credentials are stored on SQL before the check and stay there whatever
            ' UserCanLogin returns; the CurrentUser setting is saved only when the check succeeds.
            SQL.UserName = usrName
            SQL.PassWord = usrPwd
            If Not SQL.UserCanLogin(usrName, usrPwd) Then Return False

            clsDL.SaveSetting("CurrentUser", usrName)
            Return True

        End Function

        Public Shared Sub RemoveProjectPermissions(ByVal strProjectID As String, sUserFullName As String)

            ' Val turns a non-numeric project id into 0, so such a call targets project 0 instead
            ' of failing.
            SQL.RunQuery(String.Format("delete from Permissions where UserFullName = '{0}' and UserProject = {1} and UserType = 'folder';", Replace(sUserFullName, "'", "''"), Val(strProjectID)), True)

        End Sub

        Public Function GetPermissions(ByVal usrID As String) As List(Of String)
            Dim lstPerms As New List(Of String)
            Dim strData As String
            Dim DRUsers As SqlDataReader = SQL.OpenRS(String.Format("select UserModule from Permissions where UserFullName = '{0}';", Replace(usrID, "'", "''")))

            ' A missing reader, or one with no rows, yields an empty list; in the second case the
            ' reader is closed first.
            If TypeName(DRUsers) = "Nothing" Then Return lstPerms
            If Not DRUsers.HasRows Then DRUsers.Close() : Return lstPerms
            While DRUsers.Read() = True
                strData = SQL.RemNull(DRUsers, "UserModule")
                lstPerms.Add(strData)
            End While

            DRUsers.Close()

            Return lstPerms
        End Function


        Public Shared Sub SetActive(ByVal strUserID As String, ByVal intSetting As Integer)
            SQL.RunQuery(String.Format("UPDATE Users SET UserActive = {0} WHERE UserID = {1};", intSetting, Val(strUserID)), True)
        End Sub

        Public Shared Sub Reset(ByVal sUserName As String)

            Dim strSQLCmnd As String = ""
            Dim cmndUsers As SqlCommand

            ' Both date columns receive the same Now value, bound through named parameters that
            ' match the placeholders in the text.
            strSQLCmnd = "UPDATE Users SET UserLastLogin = @UserLastLogin, UserPasswordExpiry = @UserPasswordExpiry WHERE UserName = @UserName"
            cmndUsers = SQL.OpenCommand(strSQLCmnd)

            With cmndUsers
                .Parameters.Clear()
                .Parameters.AddWithValue("@UserName", sUserName)
                .Parameters.AddWithValue("@UserLastLogin", Now)
                .Parameters.AddWithValue("@UserPasswordExpiry", Now)
                .ExecuteNonQuery()
                SQL.Connection.Close()
            End With

            cmndUsers.Dispose()

            cmndUsers = Nothing

        End Sub
    End Class
End Class
