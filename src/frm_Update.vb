Imports System.Text

Imports System.IO
Imports Ionic.Zip

Imports WcfProxyVerChecker
Imports System.ServiceModel

Public Class frm_Update
    ''' <summary>
    ''' Re-entry guard that butt_Yes_Click sets around a whole update run. UpdateState pumps
    ''' messages through Application.DoEvents, so without this guard a second click could start a
    ''' nested run.
    ''' </summary>
    Private isRunning As Boolean = False
    ''' <summary>
    ''' Holds the RAcess object that StartLoginWebV2 points at the service URL. Every server call in
    ''' this form (test, VerCheck, FileLength, DownloadFileBybyte) goes through it.
    ''' </summary>
    Dim RIp As New RA
    ''' <summary>
    ''' CloseClient closes this and resets it to Nothing; while it is Nothing, CloseClient does
    ''' nothing.
    ''' </summary>
    Dim myCodsClient As Service1Client = Nothing


    ''' <summary>
    ''' Server-side folder prefix. It is sent to VerCheck, and DownLoadFileFromWeb joins it with a
    ''' row's mode as "Apps\&lt;mode&gt;".
    ''' </summary>
    Public Property sAppServerPath As String = "Apps"
    Public Property sAppInfo As String
    ''' <summary>
    ''' Passed to Update_M.GetLocalVerFile_Single to choose which local version files go into the
    ''' table sent to the server.
    ''' </summary>
    Public Property sExeName_NoExt As String = ""
    ''' <summary>
    ''' Split on commas and passed as the last argument of VerCheck.
    ''' </summary>
    Public Property sOtherInfo As String = ""
    Public Property sUpdateUrl As String = "localhost:58922"

    ''' <summary>
    ''' The label text is built from sAppInfo at load time, so the caller must set sAppInfo before
    ''' the form is shown.
    ''' </summary>
    Private Sub frm_Update_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        initData()
    End Sub
    Private Sub initData()
        lab_Sm.Text = "正在检测【" & sAppInfo & "】的应用更新"
    End Sub
    ''' <summary>
    ''' Mouse-down on the form or any listed panel or label hands the window handle to
    ''' Update_M.DropForm_No_Title.
    ''' </summary>
    Private Sub frm_Update_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown, p_All.MouseDown, lab_Title.MouseDown, p_bottom.MouseDown, lab_Sm.MouseDown, p_Logo.MouseDown, p_Title.MouseDown
        Update_M.DropForm_No_Title(Me.Handle)
    End Sub
#Region "局部子项目的方法"

    ''' <summary>
    ''' Appends to the log and drives the progress bar. A "DOWNLOAD" state (case-insensitive) writes
    ''' no log line, so chunk ticks don't flood the log. Other non-blank states prefix the note as
    ''' "state:note", and a blank state writes the note alone. nAll = -1 hides the progress panel.
    ''' </summary>
    Private Sub UpdateState(ByVal sState As String, sNote As String, nAll As Long, nNow As Long)

        If UCase(sState) = "DOWNLOAD" Then
        ElseIf sState.Trim <> "" Then
            text_Log.Text += sState & ":" & sNote & vbCrLf
        Else
            text_Log.Text += sNote & vbCrLf
        End If
        '脚注状态栏
        If nAll <> -1 Then
            p_Gzt.Visible = True
            Gzt.Maximum = nAll
            Gzt.Value = nNow
            If nAll <> 0 Then
                ' Skipped when nAll is 0 to avoid dividing by zero; e.g. nAll=1000, nNow=250 gives
                ' Int(25.0) and shows "25%".
                lab_Bfb.Text = Int(nNow / nAll * 100).ToString & "%"
            End If

        Else
            p_Gzt.Visible = False
        End If
        '自动滚动

        Me.text_Log.SelectionStart = Me.text_Log.Text.Length

        '滚动当前内容到所选文本
        Me.text_Log.ScrollToCaret()
        ' Lets the form repaint, because the whole update runs synchronously on the UI thread.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' 检查当前目录下是否有更新文件,如果有执行更新
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetUPdateFromWeb_Single()
        Me.text_Log.Text = ""

        Application.DoEvents()
        '登陆
        Dim bStartLogin As Boolean = StartLoginWebV2(Me.sUpdateUrl)

        ' A failed login returns before the Try block, so the Finally that calls CloseClient is
        ' not reached on this path.
        If Not bStartLogin Then
            UpdateState("", "登陆升级服务器发生错误!!", -1, -1)
            Exit Sub
        End If
        Try


            ' Flow: list local versions into the table, zip it, send it to VerCheck, unzip the
            ' reply into the same table, then download every row that carries a newfile.
            Dim dVerTab As DataTable = Update_M.createVerTab

            Dim sNewVerFile As String
            Dim bNewVer As Boolean
            sNewVerFile = ""
            bNewVer = False

            '获取本地所有的版本文件信息生成一个序列化字符串

            Update_M.GetLocalVerFile_Single(dVerTab, Me.sExeName_NoExt)
            Dim bVerTab() = ZipDbClass.DSClass.ZipDataTable(dVerTab)

            '发送到服务器进行比对,取得比对后的数据
            Dim bData() As Byte = RIp.RAcess.VerCheck("SC", "0000", sAppServerPath, bVerTab, "END", sOtherInfo.Split(","))
            If bData Is Nothing Then
                UpdateState("Nothing", "升级服务器拒绝访问", -1, -1)
                WriteFile("【GetUPdate】返回Nothing,要到下一个终结点查看错误原因.")
                Exit Sub
            End If
            ' A one-byte reply is decoded with Encoding.Default, and "N" means no update. Any
            ' other single byte falls through to UnZipDataTable.
            If bData.Length = 1 Then
                Dim sStr = System.Text.Encoding.Default.GetString(bData)
                If sStr = "N" Then
                    WriteFile("无版本更新")
                    UpdateState("", "没有发现新版本", -1, -1)
                    Exit Sub
                End If
            End If
            '序列化得到的字符流,看看有没有需要升级的文件
            dVerTab = ZipDbClass.DSClass.UnZipDataTable(bData)

            bNewVer = False
            ' Only the first row with a non-empty newfile is named in the prompt, but every row is
            ' later handed to DownloadUpdateFromWeb.
            For Each dRow As DataRow In dVerTab.Rows
                If dRow("newfile").ToString.Length > 0 Then
                    sNewVerFile = dRow("newfile").ToString
                    bNewVer = True
                    Exit For
                End If
            Next
            If Not bNewVer Then
                UpdateState("", "您使用的【" & sAppInfo & "】已经是最新版!", -1, -1)
                Exit Sub
            End If

            ' Cancel leaves without downloading; the Finally still runs.
            If MsgBox("发现一个新的版本,是否升级?" & vbCrLf & sNewVerFile, MsgBoxStyle.OkCancel, "发现新版本") = MsgBoxResult.Ok Then
                '去下载新的应用程序
                UpdateState("", "正在下载升级文件...", -1, -1)
                DownloadUpdateFromWeb(dVerTab, Update_M.sDownloadPath)
            End If


        Catch ex As Exception
            WriteFile("【GetUPdate】" & vbCrLf & ex.Message)
            UpdateState("Error", ex.Message, -1, -1)
        Finally
            ' Runs on every exit from the Try block, including the Exit Sub returns for "no
            ' update" and "already latest".
            CloseClient()
        End Try

    End Sub
    ''' <summary>
    ''' Exceptions from Close are swallowed so the channel factory and inner channel are still
    ''' closed and the client aborted. Resetting the field to Nothing makes a second call a no-op.
    ''' </summary>
    Public Sub CloseClient()
        If myCodsClient IsNot Nothing Then
            Try
                myCodsClient.Close()
            Catch ex As Exception

            End Try

            myCodsClient.ChannelFactory.Close()
            myCodsClient.InnerChannel.Close()
            myCodsClient.Abort()
            myCodsClient = Nothing

        End If
    End Sub


    ''' <summary>
    ''' sMode "APP" appends; any other value overwrites. The target is a file named Log under the
    ''' application base. Every line gets a timestamp prefix, and write errors are swallowed so
    ''' logging never interrupts an update.
    ''' </summary>
    Private Sub WriteFile(ByVal sString As String, Optional sMode As String = "APP")
        Dim wFile As StreamWriter = Nothing
        Dim sLogPath As String = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "\Log"
        Try

            If sMode = "APP" Then
                wFile = New StreamWriter(sLogPath, True, System.Text.Encoding.Default)
            Else
                wFile = New StreamWriter(sLogPath, False, System.Text.Encoding.Default)
            End If

            wFile.WriteLine(DateTime.Now.ToString & ":" & sString)
        Catch ex As Exception

        Finally
            If wFile IsNot Nothing Then
                wFile.Close()
                wFile.Dispose()
                wFile = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' 登陆WebService,客户端到WebService的连接是webConfig中配置的那台服务器,
    ''' 服务器自己再解析重定向到主服务器上
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function StartLoginWebV2(sUpdateUrl As String) As Boolean
        UpdateState("", "开始登陆升级服务器", -1, -1)
        '获取升级服务器
        Dim sWebService As String = "http://" & sUpdateUrl & "/WebServicesVerChecker.asmx"

        RIp.RAcess.Url = sWebService
        UpdateState("", "测试服务器状态:" & RIp.RAcess.Url, -1, -1)
        Try
            RIp.RAcess.test()
            Return True
        Catch ex As Exception
            UpdateState("", ex.Message, -1, -1)
            WriteFile("startloginweb:" & vbCrLf & ex.Message)
            Return False
        End Try
    End Function

    '从另一台服务器下载需要的文件到一个目录下覆盖需要升级的文件列表
    Public Sub DownloadUpdateFromWeb(dVerTab As DataTable, Optional sDownLoadPath As String = "")
        '对于文件的每一行如果有需要更新的文件,就一次下载升级覆盖它
        For Each dRow As DataRow In dVerTab.Rows
            '获取这行数据,包含的需要升级的文件,下载升级文件
            DownloadUpdateFileFromWeb(dRow, sDownLoadPath)
        Next

    End Sub
    ''' <summary>
    ''' Each call first recreates an empty downloadupdate folder. A plain file with that name is
    ''' deleted first so CreateDirectory can succeed.
    ''' </summary>
    Private Sub DownloadUpdateFileFromWeb(dRow As DataRow, sUPdatePath As String)
        '如果下载目录存在,先把它删除
        If My.Computer.FileSystem.FileExists(sUPdatePath & "\downloadupdate") Then
            My.Computer.FileSystem.DeleteFile(sUPdatePath & "\downloadupdate")
        End If
        If My.Computer.FileSystem.DirectoryExists(sUPdatePath & "\downloadupdate") Then
            My.Computer.FileSystem.DeleteDirectory(sUPdatePath & "\downloadupdate", FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
        My.Computer.FileSystem.CreateDirectory(sUPdatePath & "\downloadupdate")

        Dim sFile As String = ""
        Dim sMode As String
        Dim sFilex As String = ""
        Dim sOp As String = ""

        sFile = dRow("newfile")
        sMode = dRow("mode")
        sFilex = dRow("oldfile")
        sOp = dRow("op")


        If sFile.Trim = "" Then
            Exit Sub
        End If
        ' GetFullPath resolves "..", so a newfile name that would land outside the download folder
        ' is rejected before anything is requested.
        If Not IsInsideFolder(sUPdatePath & "\downloadupdate", sFile) Then
            WriteFile("【DownloadUpdateFile】" & vbCrLf & "升级文件名无效!->" & sFile)
            UpdateState("ERROR", "升级文件名无效!->" & sFile, -1, -1)
            Exit Sub
        End If
        Dim result As Boolean = False

        ' Requests chunks of 1024*200 = 204800 bytes. The server name is also used as the local
        ' file name.
        result = DownLoadFileFromWeb(sMode, sUPdatePath & "\downloadupdate", sFile, sFile, 1024 * 200, "下载升级包")

        If result Then
            '如果升级文件夹已经存在就删了,再创建一个新的
            If My.Computer.FileSystem.DirectoryExists(sUPdatePath & "\App") Then
                My.Computer.FileSystem.DeleteDirectory(sUPdatePath & "\App", FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
            My.Computer.FileSystem.CreateDirectory(sUPdatePath & "\App")

            '解压下载目录下的升级包到新的升级文件下

            Dim zFile = New ZipFile(sUPdatePath & "\downloadupdate\" & sFile, System.Text.Encoding.Default)
            Try
                UpdateState("", "正在解压升级包...", -1, -1)
                ' Every entry is checked before ExtractAll, so one bad entry aborts the whole
                ' extraction before any file is written.
                For Each zEntry As ZipEntry In zFile
                    If Not IsInsideFolder(sUPdatePath & "\App", zEntry.FileName) Then
                        Throw New IOException("升级包中的文件路径无效:" & zEntry.FileName)
                    End If
                Next
                zFile.ExtractAll(sUPdatePath & "\App")
                ' Called only after a complete extraction; any exception here is reported as an
                ' unzip error.
                Update_M.CopyCallMain()
                Try
                    ' A cleanup failure is ignored so the completion banner is still shown.
                    My.Computer.FileSystem.DeleteDirectory(sUPdatePath & "\downloadupdate", FileIO.DeleteDirectoryOption.DeleteAllContents)
                Catch ex As Exception

                End Try
                UpdateState("", "", -1, -1)
                UpdateState("", "", -1, -1)
                UpdateState("", "★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★", -1, -1)
                UpdateState("", "★★        最新的升级包已经下载并解压完毕!请退出系统重新启动      ★★", -1, -1)
                UpdateState("", "★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★★", -1, -1)

            Catch ex As Exception
                UpdateState("Error", "解压程序错误:->" & sUPdatePath & "\downloadupdate\" & sFile & vbCrLf & ex.Message, -1, -1)
            Finally
                ' Releases the zip file handle whether extraction succeeded or not.
                zFile.Dispose()
            End Try

        End If

    End Sub
    Private Function IsInsideFolder(sFolder As String, sName As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(sFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(Path.Combine(sBase, sName))
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds sTypeName as "sAppServerPath\sBz". It gets the server length and an empty local file
    ''' from CreateDownLoadFileFromWeb, where -1 aborts. It then appends numbered chunks starting at
    ''' 1, and locStart totals the bytes written for the progress bar.
    ''' </summary>
    Private Function DownLoadFileFromWeb(sBz As String, sPath As String, sFile As String, sSaveFileName As String, buffer As Long, sCaption As String) As Boolean
        Dim nFileLen As Long = -1
        Dim sTypeName As String = ""

        sTypeName = sAppServerPath & "\" & sBz

        nFileLen = CreateDownLoadFileFromWeb(sTypeName, sPath, sSaveFileName)
        If nFileLen = -1 Then
            Return False
        End If
        Dim wsFile As FileStream = Nothing
        Dim bData() As Byte = Nothing
        Dim locStart As Long = 0
        Dim nNum As Long = 1
        Try
            ' Append mode writes onto the empty file that CreateDownLoadFileFromWeb just created.
            wsFile = New FileStream(sPath & "\" & sSaveFileName, FileMode.Append)
            Do
                bData = RIp.RAcess.DownloadFileBybyte(sTypeName, sFile, buffer, nNum)
                If bData Is Nothing Then
                    WriteFile("【DownLoadFile】" & vbCrLf & "下载的字节数据为空!->" & sFile)
                    UpdateState("ERROR", "下载的字节数据为空!->" & sFile, -1, -1)
                    Return False
                Else
                    locStart += bData.Length '写入数据的长度
                End If
                If bData Is Nothing Then
                    WriteFile("【DownLoadFile】" & vbCrLf & "服务器上没有需要下载的文件!->" & sFile)
                    UpdateState("ERROR", "服务器上没有需要下载的文件!->" & sFile, -1, -1)
                    Return False
                End If

                wsFile.Write(bData, 0, bData.Length)

                ' The "DOWNLOAD" state updates only the progress bar: the server length is the
                ' maximum and locStart is the value.
                UpdateState("DOWNLOAD", "正在下载!->" & sFile, nFileLen, locStart)
                nNum += 1
                ' Short pause between chunk requests.
                System.Threading.Thread.Sleep(5)

            Loop While bData.Length >= buffer + 1
            UpdateState("OVER", sFile & "下载完毕", -1, -1)
            Return True
        Catch ex As Exception
            UpdateState("Error", "【DownLoadFile】" & ex.Message, -1, -1)
            WriteFile("【DownLoadFile】" & vbCrLf & ex.Message)
            If ex.InnerException IsNot Nothing Then
                WriteFile("【Inner】" & vbCrLf & ex.InnerException.Message)
            End If
            ' The stream is closed before the partial file is deleted, because an open handle
            ' would block the delete.
            If wsFile IsNot Nothing Then
                wsFile.Close()
                wsFile.Dispose()
                wsFile = Nothing
                If System.IO.File.Exists(sPath & "\" & sFile) Then
                    Kill(sPath & "\" & sFile)
                End If

            End If

            Return False
        Finally
            ' Runs on every path, including the normal Return True.
            If wsFile IsNot Nothing Then
                wsFile.Close()
                wsFile = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' 下载之前,先取得服务器上文件的长度,并在本地生成一个空文件
    ''' </summary>
    ''' <param name="sBz"></param>
    ''' <param name="sPath"></param>
    ''' <param name="sFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateDownLoadFileFromWeb(sBz As String, sPath As String, sFile As String) As Long
        Dim wsFile As FileStream = Nothing
        Dim nFileLen As Long = -1

        Try
            If Not System.IO.Directory.Exists(sPath) Then
                System.IO.Directory.CreateDirectory(sPath)
            End If
            If System.IO.File.Exists(sPath & "\" & sFile) Then
                Kill(sPath & "\" & sFile)
            End If

            nFileLen = RIp.RAcess.FileLength(sBz, sFile)


        Catch ex As Exception
            WriteFile("【myCodsMe.FileLength】" & vbCrLf & ex.Message)
            If ex.InnerException IsNot Nothing Then
                WriteFile("【Inner】" & vbCrLf & ex.InnerException.Message)
            End If
            Return -1
        End Try
        '在本地生成一个空文件
        Try

            ' CreateNew throws if the file exists, which the earlier Kill prevents.
            wsFile = New FileStream(sPath & "\" & sFile, FileMode.CreateNew)
            wsFile.Close()
        Catch ex As Exception
            WriteFile("【CreateDownLoadFile】" & vbCrLf & ex.Message)
            If ex.InnerException IsNot Nothing Then
                WriteFile("【Inner】" & vbCrLf & ex.InnerException.Message)
            End If
            If wsFile IsNot Nothing Then
                wsFile.Close()
                wsFile = Nothing
            End If
            If System.IO.File.Exists(sPath & "\" & sFile) Then
                Kill(sPath & "\" & sFile)
            End If

            Return -1
        Finally
            If wsFile IsNot Nothing Then
                wsFile.Close()
                wsFile = Nothing
            End If
        End Try

        ' Returned unchanged and used as the progress bar maximum.
        Return nFileLen
    End Function
#End Region
    ''' <summary>
    ''' The Finally re-enables the button and clears the guard even when the update run throws.
    ''' </summary>
    Private Sub butt_Yes_Click(sender As Object, e As EventArgs) Handles butt_Yes.Click
        Try
            If isRunning Then
                Exit Sub
            End If

            isRunning = True
            butt_Yes.Enabled = False
            Application.DoEvents()
            GetUPdateFromWeb_Single()

        Finally
            butt_Yes.Enabled = True
            isRunning = False
        End Try
    End Sub

    Private Sub butt_quit_Click(sender As Object, e As EventArgs) Handles butt_quit.Click
        ' A quit click is ignored while an update run is in progress.
        If isRunning Then

            Exit Sub
        Else
        End If
    End Sub
End Class
