Imports System.Drawing
Imports System.IO
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' A real FTP server (Debian's python3-pyftpdlib) on 127.0.0.1, a free port and a temporary
''' folder, started once for the tests and stopped at the end.
''' </summary>
Public Class FtpServer
    Implements IDisposable

    ''' <summary>
    ''' A new GUID folder name for each fixture keeps runs apart, and Dispose removes this whole
    ''' tree, including the server and local subfolders.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "conFtp-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly ServerRoot As String = Path.Combine(Root, "server")
    Public ReadOnly LocalRoot As String = Path.Combine(Root, "local")
    Public ReadOnly Server As String
    Public Const User As String = "tester"
    Public Const Pass As String = "secret"
    Private ReadOnly m_proc As Process

    Public Sub New()
        Directory.CreateDirectory(ServerRoot)
        Directory.CreateDirectory(LocalRoot)
        ' Binding to port 0 makes the OS pick a free port; the listener is stopped at once so the
        ' FTP server can bind to that port.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        ' Tests pass this host:port string as the server argument, so the bar must accept a port
        ' after the host.
        Server = "127.0.0.1:" & port
        ' The -d folder becomes the FTP root, so "/down.bin" maps to ServerRoot\down.bin. The -w
        ' switch grants write access, which the upload tests need.
        m_proc = Process.Start(New ProcessStartInfo("/usr/bin/python3",
            String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -u {1} -P {2} -d ""{3}"" -w", port, User, Pass, ServerRoot)) With {.UseShellExecute = False})
        ' Polls up to 100 times at 100 ms, about ten seconds. The first connection that succeeds
        ' returns from the constructor, because the server is then listening.
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Reached only after all 100 connection attempts have failed.
        Throw New InvalidOperationException("pyftpdlib did not start")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and awaited before the folders are deleted, so the server no
        ' longer holds anything open under Root.
        m_proc.Kill()
        m_proc.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class

Public Class conFtpTests
    Implements IClassFixture(Of FtpServer)

    Private Const NOT_SET As String = "ＦＴＰ接続状況：条件が設定されていません"
    Private ReadOnly m_srv As FtpServer
    ''' <summary>
    ''' Holds 3000 bytes counting 0 to 255 and repeating. For example, index 256 is 0 and index 2999
    ''' is 183. Comparing exact bytes catches reordering, truncation or text-mode changes.
    ''' </summary>
    Private ReadOnly m_bytes As Byte() = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 256)).ToArray()

    Public Sub New(srv As FtpServer)
        m_srv = srv
    End Sub

    ''' <summary>
    ''' Also asserts that the bar holds exactly one item, so every status check proves the bar shows
    ''' a single status entry.
    ''' </summary>
    Private Function Status(bar As conFtp) As String
        Assert.Equal(1, bar.Items.Count)
        Return bar.Items(0).Text
    End Function

    <Fact>
    Public Sub Download_WritesServerBytesAndReportsSuccess()
        File.WriteAllBytes(Path.Combine(m_srv.ServerRoot, "down.bin"), m_bytes)
        Dim strLocal As String = Path.Combine(m_srv.LocalRoot, "down.bin")
        Using bar As New conFtp()
            ' The status text names the local path, whether the transfer is a download or an
            ' upload.
            Assert.True(bar.gfnc_blnGetFile(m_srv.Server, FtpServer.User, FtpServer.Pass, "/down.bin", strLocal, True))
            Assert.Equal("ＦＴＰ接続状況：ダウンロード成功 (" & strLocal & ")", Status(bar))
        End Using
        Assert.Equal(m_bytes, File.ReadAllBytes(strLocal))
    End Sub

    <Fact>
    Public Sub Upload_StoresLocalBytesAndReportsSuccess()
        Dim strLocal As String = Path.Combine(m_srv.LocalRoot, "up.bin")
        File.WriteAllBytes(strLocal, m_bytes)
        Using bar As New conFtp()
            Assert.True(bar.gfnc_blnPutFile(m_srv.Server, FtpServer.User, FtpServer.Pass, "/up.bin", strLocal, True))
            Assert.Equal("ＦＴＰ接続状況：アップロード成功 (" & strLocal & ")", Status(bar))
        End Using
        Assert.Equal(m_bytes, File.ReadAllBytes(Path.Combine(m_srv.ServerRoot, "up.bin")))
    End Sub

    <Fact>
    Public Sub Properties_TransferByFileNameJoinsTrimmedSettings()
        Directory.CreateDirectory(Path.Combine(m_srv.ServerRoot, "pub"))
        Dim strFolder As String = Path.Combine(m_srv.LocalRoot, "props")
        Directory.CreateDirectory(strFolder)
        Using bar As New conFtp()
            ' The values are padded with spaces, and the transfers still succeed, which shows the
            ' bar trims its stored settings.
            bar.Server = " " & m_srv.Server & " "
            bar.UserName = " " & FtpServer.User & " "
            bar.Password = " " & FtpServer.Pass & " "
            bar.ServerPath = "/pub"
            bar.LocalPath = strFolder
            ' Each call joins its own file name to the same stored folders.
            For Each strName As String In {"prop1.bin", "prop2.bin"}
                File.WriteAllBytes(Path.Combine(m_srv.ServerRoot, "pub", strName), m_bytes)
                ' This overload takes only a file name and joins it to the stored ServerPath and
                ' LocalPath.
                Assert.True(bar.gfnc_blnGetFile(strName, True))
                Assert.Equal(m_bytes, File.ReadAllBytes(Path.Combine(strFolder, strName)))
            Next
            For Each strName As String In {"prop3.bin", "prop4.bin"}
                File.WriteAllBytes(Path.Combine(strFolder, strName), m_bytes)
                Assert.True(bar.gfnc_blnPutFile(strName, True))
                Assert.Equal(m_bytes, File.ReadAllBytes(Path.Combine(m_srv.ServerRoot, "pub", strName)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub NotConfigured_ShowsNotSetAndReturnsFalse()
        Using bar As New conFtp()
            ' A new bar shows the not-set text before any call.
            Assert.Equal(NOT_SET, Status(bar))
            ' An empty password counts as not configured. The call returns False and leaves the
            ' status at not-set rather than showing a failure.
            Assert.False(bar.gfnc_blnGetFile(m_srv.Server, FtpServer.User, "", "/down.bin", Path.Combine(m_srv.LocalRoot, "x.bin")))
            Assert.Equal(NOT_SET, Status(bar))
            ' Empty server and local paths likewise leave the bar in the not-set state.
            Assert.False(bar.gfnc_blnPutFile(m_srv.Server, FtpServer.User, FtpServer.Pass, "", ""))
            Assert.Equal(NOT_SET, Status(bar))
        End Using
    End Sub

    <Fact>
    Public Sub Failure_MissingFilesReturnFalseAndShowFailure()
        Dim strLocal As String = Path.Combine(m_srv.LocalRoot, "missing.bin")
        Using bar As New conFtp()
            ' A missing server file gives False, a download-failure status and no local file
            ' (checked below).
            Assert.False(bar.gfnc_blnGetFile(m_srv.Server, FtpServer.User, FtpServer.Pass, "/missing.bin", strLocal, True))
            Assert.Equal("ＦＴＰ接続状況：ダウンロード失敗 (" & strLocal & ")", Status(bar))
            ' Uploading a local file that doesn't exist gives False, and the server folder gets no
            ' file.
            Assert.False(bar.gfnc_blnPutFile(m_srv.Server, FtpServer.User, FtpServer.Pass, "/missing.bin", strLocal, True))
            Assert.Equal("ＦＴＰ接続状況：アップロード失敗 (" & strLocal & ")", Status(bar))
        End Using
        Assert.False(File.Exists(strLocal))
        Assert.False(File.Exists(Path.Combine(m_srv.ServerRoot, "missing.bin")))
    End Sub

    <Fact>
    Public Sub ToolboxBitmap_IsEmbeddedNextToTheType()
        ' GetImage resolves "conFtp.bmp" through conFtp's type, so this passes only when the
        ' bitmap is embedded as a resource beside that type.
        Assert.NotNull(New ToolboxBitmapAttribute("conFtp.bmp").GetImage(GetType(conFtp)))
    End Sub
End Class
