Imports System.IO
Imports System.Net

<ToolboxBitmap("conFtp.bmp")> _
Public Class conFtp
    Inherits StatusStrip

    Private m_strServer As String = ""
    Private m_strUserName As String = ""
    Private m_strPassword As String = ""
    Private m_strServerPath As String = ""
    Private m_strLocalPath As String = ""
    Private m_strFileName As String = ""
    ''' <summary>
    ''' Transfer mode passed to FtpWebRequest.UseBinary; every public overload overwrites it before
    ''' a transfer, and its default of False means ASCII transfers.
    ''' </summary>
    Private m_blnBinalyMode As Boolean = False
    ''' <summary>
    ''' Written only by mfnc_strConnection: True when server, user name and password are all
    ''' non-empty.
    ''' </summary>
    Private m_blnConnection As Boolean = False

    Public Property Server() As String
        Get
            Return m_strServer
        End Get
        Set(ByVal Value As String)
            ' The setters trim what they store, so " host " becomes "host"; because Trim is called
            ' on the value, assigning Nothing throws here instead of storing it.
            Me.m_strServer = Value.Trim()
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_strUserName
        End Get
        Set(ByVal Value As String)
            Me.m_strUserName = Value.Trim()
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_strPassword
        End Get
        Set(ByVal Value As String)
            Me.m_strPassword = Value.Trim()
        End Set
    End Property

    Public Property ServerPath() As String
        Get
            Return m_strServerPath
        End Get
        Set(ByVal Value As String)
            Me.m_strServerPath = Value.Trim()
        End Set
    End Property

    Public Property LocalPath() As String
        Get
            Return m_strLocalPath
        End Get
        Set(ByVal Value As String)
            Me.m_strLocalPath = Value.Trim()
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_strFileName
        End Get
        Set(ByVal Value As String)
            Me.m_strFileName = Value.Trim()
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        ' Starts the strip with a single not-configured status item; each transfer later clears it
        ' and adds exactly one message.
        Me.Items.Clear()
        Me.Items.Add("ＦＴＰ接続状況：条件が設定されていません")

    End Sub

    ''' <summary>
    ''' Returns "user@server" when all three connection fields are non-empty and sets
    ''' m_blnConnection to True, otherwise returns the not-set text and sets it to False.
    ''' </summary>
    Private Function mfnc_strConnection() As String
        Dim strSTS As String = "未設定"

        If m_strServer.Length > 0 And m_strUserName.Length > 0 And m_strPassword.Length > 0 Then
            strSTS = m_strUserName & "@" & m_strServer
            m_blnConnection = True
        Else
            m_blnConnection = False
        End If

        Return strSTS
    End Function

    ''' <summary>
    ''' Appends the name to the stored folders, so ServerPath and LocalPath must hold folders; a
    ''' full file path stored there would end up as "/pub/a.txt/b.txt".
    ''' </summary>
    Public Function gfnc_blnGetFile(ByVal strFileName As String, _
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False
        ' Saved so the stored folders survive this call and the same folders can be reused with
        ' another file name.
        Dim strServerPath As String = m_strServerPath
        Dim strLocalPath As String = m_strLocalPath

        ' For this transfer the stored paths get a trailing separator plus the file name, e.g. server
        ' path "/pub" and name "a.txt" give "/pub/a.txt", local "C:\in" gives "C:\in\a.txt"; the
        ' stored folders are put back afterwards.
        m_strServerPath = mfnc_strAddSlash(m_strServerPath, True) & strFileName
        m_strLocalPath = mfnc_strAddYen(m_strLocalPath, True) & strFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnGetFile()
        ' Restored after the worker returns, whether it succeeded or not, because the worker
        ' reports failures through its result instead of throwing.
        m_strServerPath = strServerPath
        m_strLocalPath = strLocalPath

        Return blnRet
    End Function

    ''' <summary>
    ''' Unlike the name-only overload, this leaves the combined file paths in the fields, so a later
    ''' name-only call would append to a file path.
    ''' </summary>
    Public Function gfnc_blnGetFile(ByVal strServerPath As String, _
            ByVal strLocalPath As String, _
            ByVal strFileName As String, _
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        m_strServerPath = mfnc_strAddSlash(strServerPath, True) & strFileName
        m_strLocalPath = mfnc_strAddYen(strLocalPath, True) & strFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnGetFile()

        Return blnRet
    End Function

    ''' <summary>
    ''' Also stores the connection settings, untrimmed, so later overloads without them reuse this
    ''' server and login.
    ''' </summary>
    Public Function gfnc_blnGetFile(ByVal strServer As String, _
            ByVal strUserName As String, _
            ByVal strPassword As String, _
            ByVal strServerPath As String, _
            ByVal strLocalPath As String, _
            ByVal strFileName As String, _
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        m_strServer = strServer
        m_strUserName = strUserName
        m_strPassword = strPassword
        m_strServerPath = mfnc_strAddSlash(strServerPath, True) & strFileName
        m_strLocalPath = mfnc_strAddYen(strLocalPath, True) & strFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnGetFile()

        Return blnRet
    End Function

    ''' <summary>
    ''' Transfers with whatever the fields hold, so the properties or an earlier overload must
    ''' already have set server, login and full file paths.
    ''' </summary>
    Public Function gfnc_blnGetFile(Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        ' 各プロパティはあらかじめ設定が必要
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnGetFile()

        Return blnRet
    End Function

    ''' <summary>
    ''' Takes complete file paths and adds no separators, e.g. server "pub/a.txt" and local
    ''' "C:\in\a.txt" are used as they are.
    ''' </summary>
    Public Function gfnc_blnGetFile(ByVal strServerFileName As String,
            ByVal strLocalFileName As String,
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        m_strServerPath = strServerFileName
        m_strLocalPath = strLocalFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnGetFile()

        Return blnRet
    End Function

    Public Function gfnc_blnGetFile(ByVal strServer As String,
            ByVal strUserName As String,
            ByVal strPassword As String,
            ByVal strServerFileName As String,
            ByVal strLocalFileName As String,
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        m_strServer = strServer
        m_strUserName = strUserName
        m_strPassword = strPassword
        m_strServerPath = strServerFileName
        m_strLocalPath = strLocalFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnGetFile()

        Return blnRet
    End Function

    Private Function mfnc_blnGetFile() As Boolean

        Dim blnRet As Boolean = False

        Try

            ' Cleared first so the strip shows only this transfer's result, including when an
            ' exception lands in the Catch.
            Me.Items.Clear()

            ' The same non-empty test as mfnc_strConnection, repeated here because this worker
            ' does not call it.
            If m_strServer.Length > 0 And m_strUserName.Length > 0 And m_strPassword.Length > 0 Then
                If m_strServerPath.Length > 0 And m_strLocalPath.Length > 0 Then
                    Dim ftpUri As New Uri("ftp://" & mfnc_strAddSlash(m_strServer, False) & If(m_strServerPath.StartsWith("/"), "", "/") & m_strServerPath)

                    Dim ftpReq As FtpWebRequest
                    ftpReq = CType(WebRequest.Create(ftpUri), FtpWebRequest)
                    ftpReq.Credentials = New NetworkCredential(m_strUserName, m_strPassword)
                    ftpReq.Method = WebRequestMethods.Ftp.DownloadFile
                    ' KeepAlive False closes the control connection once this single request
                    ' finishes, so each call logs in again.
                    ftpReq.KeepAlive = False
                    'データをバイナリ形式で扱う
                    ftpReq.UseBinary = m_blnBinalyMode
                    'パッシブ モードを使用しない
                    ftpReq.UsePassive = False
                    'FTPサーバーの応答を取得
                    Using ftpResp As FtpWebResponse = CType(ftpReq.GetResponse(), FtpWebResponse)

                        'ダウンロード·ファイルのストリームを取得
                        Using resStream As Stream = ftpResp.GetResponseStream()

                            ' Opened only after GetResponse has succeeded, so a server refusal
                            ' leaves an existing local file untouched; FileMode.Create truncates
                            ' an existing file once the download starts.
                            Using fs As New FileStream(m_strLocalPath, FileMode.Create, FileAccess.Write)
                                ' Read returns 0 at the end of the stream; a 2500-byte file
                                ' arrives as 1024, 1024 and 452 bytes, then 0 ends the loop.
                                Dim inBuf As Byte() = New Byte(1023) {}
                                Dim inLen As Integer

                                While True
                                    'サーバから受信するデータを読み込む
                                    inLen = resStream.Read(inBuf, 0, inBuf.Length)
                                    If inLen = 0 Then
                                        Exit While
                                    End If
                                    'ファイルに書き込む
                                    fs.Write(inBuf, 0, inLen)
                                End While
                                ' Everything in the Try, including a malformed URI or an unwritable local
                                ' path, ends in the Catch with the failure message and False; the Using blocks
                                ' close what is open on the way.
                            End Using

                            'すべての接続を閉じる
                        End Using
                    End Using

                    ' Added only after every stream has been closed, so it is never shown for a
                    ' download that threw partway through.
                    Me.Items.Add("ＦＴＰ接続状況：ダウンロード成功 (" & m_strLocalPath & ")")

                    blnRet = True
                Else
                    ' Missing paths and missing credentials give the same message and False, with
                    ' no exception and no network access.
                    Me.Items.Add("ＦＴＰ接続状況：条件が設定されていません")
                End If
            Else
                Me.Items.Add("ＦＴＰ接続状況：条件が設定されていません")
            End If

        Catch ex As Exception
            Me.Items.Add("ＦＴＰ接続状況：ダウンロード失敗 (" & m_strLocalPath & ")")
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' Mirrors the matching download overload: the name is joined to the stored folders, and both
    ''' folders are put back after the upload.
    ''' </summary>
    Public Function gfnc_blnPutFile(ByVal strFileName As String,
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False
        Dim strServerPath As String = m_strServerPath
        Dim strLocalPath As String = m_strLocalPath

        m_strServerPath = mfnc_strAddSlash(m_strServerPath, True) & strFileName
        m_strLocalPath = mfnc_strAddYen(m_strLocalPath, True) & strFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnPutFile()
        m_strServerPath = strServerPath
        m_strLocalPath = strLocalPath

        Return blnRet
    End Function

    ''' <summary>
    ''' Like the download overloads from here on, these keep their computed or given paths in the
    ''' fields after the upload.
    ''' </summary>
    Public Function gfnc_blnPutFile(ByVal strServerPath As String,
            ByVal strLocalPath As String,
            ByVal strFileName As String,
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        m_strServerPath = mfnc_strAddSlash(strServerPath, True) & strFileName
        m_strLocalPath = mfnc_strAddYen(strLocalPath, True) & strFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnPutFile()

        Return blnRet
    End Function

    Public Function gfnc_blnPutFile(ByVal strServer As String,
            ByVal strUserName As String,
            ByVal strPassword As String,
            ByVal strServerPath As String,
            ByVal strLocalPath As String,
            ByVal strFileName As String,
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        m_strServer = strServer
        m_strUserName = strUserName
        m_strPassword = strPassword
        m_strServerPath = mfnc_strAddSlash(strServerPath, True) & strFileName
        m_strLocalPath = mfnc_strAddYen(strLocalPath, True) & strFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnPutFile()

        Return blnRet
    End Function

    Public Function gfnc_blnPutFile(Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnPutFile()

        Return blnRet
    End Function

    Public Function gfnc_blnPutFile(ByVal strServerFileName As String,
            ByVal strLocalFileName As String,
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        m_strServerPath = strServerFileName
        m_strLocalPath = strLocalFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnPutFile()

        Return blnRet
    End Function

    Public Function gfnc_blnPutFile(ByVal strServer As String,
            ByVal strUserName As String,
            ByVal strPassword As String,
            ByVal strServerFileName As String,
            ByVal strLocalFileName As String,
            Optional ByVal blnBinalyMode As Boolean = False) As Boolean

        Dim blnRet As Boolean = False

        m_strServer = strServer
        m_strUserName = strUserName
        m_strPassword = strPassword
        m_strServerPath = strServerFileName
        m_strLocalPath = strLocalFileName
        m_blnBinalyMode = blnBinalyMode

        blnRet = mfnc_blnPutFile()

        Return blnRet
    End Function

    ''' <summary>
    ''' Upload worker with the same field checks and URI rule as mfnc_blnGetFile; the local file is
    ''' read and streamed to the server's request stream.
    ''' </summary>
    Private Function mfnc_blnPutFile() As Boolean

        Dim blnRet As Boolean = False

        Try

            Me.Items.Clear()

            If m_strServer.Length > 0 And m_strUserName.Length > 0 And m_strPassword.Length > 0 Then
                If m_strServerPath.Length > 0 And m_strLocalPath.Length > 0 Then
                    Dim ftpUri As New Uri("ftp://" & mfnc_strAddSlash(m_strServer, False) & If(m_strServerPath.StartsWith("/"), "", "/") & m_strServerPath)

                    'アップロードファイルのFtpWebRequestオブジェクトを作成
                    Dim ftpReq As FtpWebRequest
                    ftpReq = CType(WebRequest.Create(ftpUri), FtpWebRequest)
                    ftpReq.Credentials = New NetworkCredential(m_strUserName, m_strPassword)
                    ftpReq.Method = WebRequestMethods.Ftp.UploadFile
                    ftpReq.KeepAlive = False

                    'データをバイナリ形式で扱う
                    ftpReq.UseBinary = m_blnBinalyMode
                    'パッシブ モードを使用しない
                    ftpReq.UsePassive = False

                    ' FileMode.Open throws if the local file is missing, which is reported as an
                    ' upload failure before the server is asked to store anything.
                    Using fs As New FileStream(m_strLocalPath, FileMode.Open, FileAccess.Read)

                        'サーバーのデータストリームを取得
                        Using reqStream As Stream = ftpReq.GetRequestStream()
                            ' Reads the local file in 1024-byte blocks until Read returns 0; an
                            ' empty local file sends no data but still completes the upload.
                            Dim outBuf As Byte() = New Byte(1023) {}
                            Dim outLen As Integer

                            While True
                                'アップロード·ファイルを読み込む
                                outLen = fs.Read(outBuf, 0, outBuf.Length)
                                If outLen = 0 Then
                                    Exit While
                                End If
                                'サーバーのデータストリームに書き込む
                                reqStream.Write(outBuf, 0, outLen)
                            End While

                        End Using
                    End Using

                    'FTPサーバーからの応答を取得する
                    Dim ftpResp As FtpWebResponse = CType(ftpReq.GetResponse(), FtpWebResponse)

                    'すべての接続を閉じる
                    ftpResp.Close()

                    ' Reached only after GetResponse has returned once the request stream was
                    ' closed; a server error status throws from GetResponse and ends in the Catch
                    ' instead.
                    Me.Items.Add("ＦＴＰ接続状況：アップロード成功 (" & m_strLocalPath & ")")

                    blnRet = True
                Else
                    Me.Items.Add("ＦＴＰ接続状況：条件が設定されていません")
                End If
            Else
                Me.Items.Add("ＦＴＰ接続状況：条件が設定されていません")
            End If

        Catch ex As Exception
            ' The message names the local path in every failure case, whether the local read, the
            ' connection or the server reply failed.
            Me.Items.Add("ＦＴＰ接続状況：アップロード失敗 (" & m_strLocalPath & ")")
        End Try

        Return blnRet
    End Function

    ''' <summary>
    ''' With blnAdd True, ensures exactly one trailing backslash (Chr(92)); with False, removes one
    ''' if present; the path is trimmed in both cases.
    ''' </summary>
    Private Function mfnc_strAddYen(ByVal strPath As String,
            ByVal blnAdd As Boolean) As String

        Dim strRet As String = strPath.Trim()

        If blnAdd Then
            ' Strings.Right of an empty string is empty, so an empty folder becomes "\" and the
            ' joined path becomes "\a.txt", which passes the worker's length check.
            If Not Strings.Right(strRet, 1) = Chr(92) Then
                strRet = strRet & Chr(92)
            End If
        Else
            If Strings.Right(strRet, 1) = Chr(92) Then
                strRet = Mid(strRet, 1, strRet.Length - 1)
            End If
        End If

        Return strRet
    End Function

    ''' <summary>
    ''' The slash (Chr(47)) version of mfnc_strAddYen: True gives server folders a trailing slash,
    ''' and False trims one from the server name when the URI is built.
    ''' </summary>
    Private Function mfnc_strAddSlash(ByVal strPath As String,
            ByVal blnAdd As Boolean) As String

        Dim strRet As String = strPath.Trim()

        If blnAdd Then
            If Not Strings.Right(strRet, 1) = Chr(47) Then
                strRet = strRet & Chr(47)
            End If
        Else
            If Strings.Right(strRet, 1) = Chr(47) Then
                ' Removes only one character, so "host//" becomes "host/" and the URI keeps a
                ' doubled slash.
                strRet = Mid(strRet, 1, strRet.Length - 1)
            End If
        End If

        Return strRet
    End Function

End Class
