''' <summary>
''' Lets a user log in to an FTP server, pick a part file from their folder, load its test patterns
''' and send one pattern to a USB board. UpdateFileList keeps the credentials in FtpUser and
''' FtpPassword, and FileList_SelectedIndexChanged reuses them to download the chosen file. That
''' handler replaces Part and fills PatternList with the parallel patterns first and then the serial
''' ones. SendButton_Click depends on that order to map a list index back into Part. ConnectButton
''' opens the board, and closing the form closes it.
''' </summary>
Public Class DSA_EVK
    Private FtpUser As String
    Private FtpPassword As String
    Private Part As PartVectorContainer

    ''' <summary>
    ''' The names in Folder on the FTP server at Url. A failed login or listing throws.
    ''' </summary>
    Public Function GetFileList(ByVal Url As String, ByVal User As String, ByVal Password As String, ByVal Folder As String) As String()
        Dim Request As Net.FtpWebRequest = Net.WebRequest.Create(Url & Folder & "/")
        Request.Method = Net.WebRequestMethods.Ftp.ListDirectory
        Request.Credentials = New Net.NetworkCredential(User, Password)
        Using Response As Net.WebResponse = Request.GetResponse(), Reader As New IO.StreamReader(Response.GetResponseStream())
            ' Splitting on both CRLF and LF accepts either line ending, and dropping empty entries
            ' keeps a trailing newline from adding a blank name.
            Return Reader.ReadToEnd().Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ''' <summary>
    ''' Keeps the credentials for the downloads and lists the user's folder on the FTP server.
    ''' </summary>
    Public Sub UpdateFileList(ByVal User As String, ByVal Password As String)
        FtpUser = User
        FtpPassword = Password
        FileList.Items.Clear()
        ' The user name is also the folder name. If GetFileList throws, the list stays cleared but
        ' the credentials are already stored.
        FileList.Items.AddRange(GetFileList(My.Settings.FtpServer, User, Password, User))
    End Sub

    Private Sub LoginButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoginButton.Click
        LoginForm1.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Downloads the chosen part file to the temporary folder, loads it and lists its parallel
    ''' patterns, then its serial ones.
    ''' </summary>
    Private Sub FileList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileList.SelectedIndexChanged
        If FileList.SelectedItem Is Nothing Then Return
        Dim LocalFile As String = IO.Path.Combine(IO.Path.GetTempPath(), FileList.SelectedItem)
        ' The arguments give no progress UI, a 10000 ms connection timeout, and overwriting of a
        ' copy left in the temp folder.
        My.Computer.Network.DownloadFile(My.Settings.FtpServer & FtpUser & "/" & FileList.SelectedItem, LocalFile, FtpUser, FtpPassword, False, 10000, True)
        ' A new container is used each time, so patterns from an earlier file never remain.
        Part = New PartVectorContainer
        Part.LoadTestVectorV3(LocalFile)
        PatternList.Items.Clear()
        For i As Integer = 0 To Part.NumPatternsParallel - 1
            PatternList.Items.Add(Part.PatternsParallel(i).PatternName)
        Next
        For i As Integer = 0 To Part.NumPatternsSerial - 1
            PatternList.Items.Add(Part.PatternsSerial(i).PatternName)
        Next
    End Sub

    Private Sub ConnectButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnectButton.Click
        Dim Result As String = OpenFTDI()
        ' The result text starts with "Failure" on error. In that case the open is retried by
        ' device description.
        If Result.StartsWith("Failure") Then Result = OpenFTDI("Fenvavex USB-iSPI/MIPI")
        StatusLabel.Text = Result
        If Not Result.StartsWith("Failure") Then SetLED(True)
    End Sub

    Private Sub SendButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendButton.Click
        Dim Index As Integer = PatternList.SelectedIndex
        If Index < 0 Then Return
        Dim Pattern As PartVectorContainer.TestVectors
        ' The index maps to the parallel patterns first. With the sample file's one parallel and
        ' one serial pattern, index 1 gives PatternsSerial(1 - 1) = PatternsSerial(0).
        If Index < Part.NumPatternsParallel Then
            Pattern = Part.PatternsParallel(Index)
        Else
            Pattern = Part.PatternsSerial(Index - Part.NumPatternsParallel)
        End If
        ' PatternSize sets how many steps are sent, even if OutBuffer holds more bytes.
        StatusLabel.Text = "OutputVector returned " & OutputVector(Pattern.OutBuffer, Pattern.PatternSize)
    End Sub

    Private Sub DSA_EVK_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        CloseFTDI()
    End Sub
End Class
