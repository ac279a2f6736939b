' A login dialog that checks the typed credentials by fetching the file list from the FTP server
' in My.Settings. Only if that call does not throw does it pass the credentials on to
' UpdateFileList and close.
Imports System.Windows.Forms
Public Class LoginForm1

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        If Not Login() Then
            ' Keeps the dialog open so the user can retry.
            Me.Show()
            Return
        End If
        DSA_EVK.UpdateFileList(UsernameTextBox.Text, PasswordTextBox.Text)

        'If it successfully connects kill the form
        Me.Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Any exception from GetFileList counts as a failed login. The username is passed twice, once
    ''' as the credential and once as the fourth argument.
    ''' </summary>
    Private Function Login() As Boolean
        Try
            DSA_EVK.GetFileList(My.Settings.FtpServer, UsernameTextBox.Text, PasswordTextBox.Text, UsernameTextBox.Text)
        Catch ex As Exception
            MsgBox("Login Failed. Please check your username and password, then try again.", , "Login Error")
            Return False
        End Try
        Return True
    End Function

End Class
