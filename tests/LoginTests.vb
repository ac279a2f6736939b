Imports System.Net.Sockets

''' <summary>
''' Starts Debian's pyftpdlib on a free port of 127.0.0.1 with the account "sample", whose folder
''' holds the sample part file, and points the FTP server setting at it.
''' </summary>
Public Class LoginTests
    Implements IDisposable

    Private ReadOnly Server As Process

    Public Sub New()
        ' The random root keeps runs apart. The "sample" folder must match the user name, because
        ' the file list is read from the folder named after the user.
        Dim Root As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(IO.Path.Combine(Root, "sample"))
        IO.File.Copy(IO.Path.Combine("data", "DSA6BIT.vec"), IO.Path.Combine(Root, "sample", "DSA6BIT.vec"))
        ' Binding port 0 makes the system choose a free port. The listener is stopped so the FTP
        ' server can take that port.
        Dim Listener As New TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {Port} -u sample -P secret -d ""{Root}""") With {.UseShellExecute = False})
        ' The loop polls up to 100 times, 100 ms apart, for about 10 seconds, until a TCP connect
        ' succeeds. If none does, the tests run anyway.
        For Attempt As Integer = 1 To 100
            Try
                Using Client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' The trailing slash is needed because the folder name is appended directly to this
        ' setting.
        DSA_EVK_SW.My.Settings("FtpServer") = $"ftp://127.0.0.1:{Port}/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub

    <Fact>
    Public Sub LoggingInListsTheUsersFilesAndClosesTheDialog()
        Dim Login As New LoginForm1
        Login.Show()
        Login.UsernameTextBox.Text = "sample"
        Login.PasswordTextBox.Text = "secret"
        Login.OK.PerformClick()

        Assert.True(Login.IsDisposed)
        ' The login fills the default instance of the main form, which is the same instance the
        ' next tests use.
        Assert.Equal({"DSA6BIT.vec"}, DSA_EVK_SW.My.Forms.DSA_EVK.FileList.Items.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub AWrongPasswordThrows()
        ' ThrowsAny also accepts subclasses of WebException raised by GetResponse.
        Assert.ThrowsAny(Of Net.WebException)(Function() DSA_EVK_SW.My.Forms.DSA_EVK.GetFileList(DSA_EVK_SW.My.Settings.FtpServer, "sample", "wrong", "sample"))
    End Sub

    <Fact>
    Public Sub ChoosingAFileLoadsItAndListsItsPatterns()
        Dim Main As DSA_EVK = DSA_EVK_SW.My.Forms.DSA_EVK
        Main.UpdateFileList("sample", "secret")
        ' Setting SelectedIndex raises SelectedIndexChanged, which downloads the file and loads
        ' it.
        Main.FileList.SelectedIndex = 0

        ' The parallel "#PATT" pattern is listed before the serial "#ATT" one.
        Assert.Equal({"#PATTx16dB", "#ATTx16dB"}, Main.PatternList.Items.Cast(Of String)())
    End Sub
End Class
