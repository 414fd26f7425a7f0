' Builds and maintains a DataTable of update packages, with columns mode, oldfile, newfile, op and
' other, by comparing the packages known locally with those found in the subfolders of an update
' directory. Local rows come from GetLocalVerFile_Single or GetLocalVerFile. CheckUpdate then
' passes each server subfolder through the time window and lists in its setup.ini, merges its .RAR
' packages through PathFileIntoVerTab, marks rows whose package has vanished with op DEL, and
' drops rows left with nothing to do. Package names follow the pattern [name][version].Rar, and
' GetPartnew, getstring, getall and GetTime split these names and INI lines. RiniMb, WiniMb and
' SaveOther read and write simple INI files, while WriteFile and WriteFileLocalPath append to
' daily log files that are renamed once they grow too large.
Imports System.Xml.Serialization
Imports System.Net.Sockets
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' The class has no fields, so each call works only on the table, paths and strings passed to it.
''' </summary>
Public Class VerTools
    '这里是升级程序在启动时获得的本地程序清单
    Public Shared Sub GetLocalVerFile_Single(ByRef dVerTab As DataTable, ByVal sExeMode As String)
        Dim dRow As DataRow
        Dim sOriFile As String
        ' Path of this application's own executable, built from its folder and assembly name, so
        ' C:\App with assembly App gives C:\App\App.exe.
        sOriFile = My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe"
        Dim sOldFile As String = GetFileVerV2(sOriFile, "")
        If sOldFile.Length <= 0 Then Exit Sub
        dRow = dVerTab.NewRow()
        dRow("mode") = Path.GetFileName(sExeMode)
        dRow("oldfile") = sOldFile
        dRow("newfile") = ""
        dRow("op") = ""
        dRow("other") = ""
        dVerTab.Rows.Add(dRow)
        ' Accepting the new row leaves it Unchanged, so a later Delete in CheckUpdate only marks
        ' it until the next AcceptChanges.
        dVerTab.AcceptChanges()
    End Sub


    ''' <summary>
    ''' 获取指定文件的版本信息
    ''' </summary>
    ''' <param name="sFile">文件名</param>
    ''' <param name="sName">输出版本信息的名称（如"CompanyName",''FileVersion"等）</param>
    Private Shared Function GetFileVerV2(ByVal sFile As String, ByVal sName As String) As String '获取文件版本信息
        ' Returns the package name for a file as [base name][ProductVersion].Rar, so App.exe with
        ' product version 2.40.1096 gives [App][2.40.1096].Rar, which GetPartnew splits back into
        ' App and 2.40.1096. A missing file or any failure, including a file with no product
        ' version, yields an empty string.
        Try
            If My.Computer.FileSystem.FileExists(sFile) = False Then Return "" '文件不存在返回空串

            Dim vId As FileVersionInfo
            vId = FileVersionInfo.GetVersionInfo(sFile)  '获取文件的指定信息
            Return "[" & Path.GetFileNameWithoutExtension(sFile) & "]" & "[" & vId.ProductVersion.ToString() & "].Rar"
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lists the packages already held locally. For each immediate subfolder of sUpdatePath, every
    ''' file whose extension is .RAR in any letter case becomes a row, with mode set to the
    ''' subfolder name and oldfile to the file name. Files lying directly in sUpdatePath and deeper
    ''' subfolders are not read, and a missing folder leaves the table unchanged.
    ''' </summary>
    Public Shared Sub GetLocalVerFile(ByRef dVerTab As DataTable, ByVal sUpdatePath As String)

        '这里是升级程序在启动时获得的本地程序清单（本地文件夹）
        '必须是文件夹 
        'sUpdatePath 为空时 指定本地目录 否则升级程序得到服务器传递过来的目录地址
        If My.Computer.FileSystem.DirectoryExists(sUpdatePath) = False Then Exit Sub
        Dim dRow As DataRow
        Dim sDirs() As String
        Dim sFiles() As String
        sDirs = IO.Directory.GetDirectories(sUpdatePath)
        Dim sFile As String = ""
        Dim sExt As String = ".RAR"
        For Each sDir As String In sDirs
            sFiles = IO.Directory.GetFiles(sDir)
            For Each f As String In sFiles
                sFile = Path.GetFileName(f)
                sExt = Path.GetExtension(sFile)
                If UCase(sExt) = ".RAR" Then
                    dRow = dVerTab.NewRow()
                    dRow("mode") = Path.GetFileName(sDir)
                    dRow("oldfile") = sFile
                    dRow("newfile") = ""
                    dRow("op") = ""
                    dRow("other") = ""
                    dVerTab.Rows.Add(dRow)
                    dVerTab.AcceptChanges()
                End If
            Next
        Next
    End Sub
    '指定文件夹下就一个文件
    Private Shared Function checkCanUPdate(ByVal sPath As String, ByVal sSc As String, ByVal sBz As String) As Boolean
        ' Decides whether the package folder sPath may be applied now for store sSc and scheme
        ' sBz, using the [Update] section of the folder's setup.ini. All three checks must pass:
        ' the current time lies inside T1..T2, sBz is in the BM list, and sSc is in the MD list. A
        ' missing setup.ini or missing keys fall back to defaults that allow every store and
        ' scheme between 00:00:00 and 23:55:00.
        Dim FilePath As String = sPath & "\setup.ini"
        Dim sMd As String = ""
        Dim sBm As String = ""
        Dim sT1 As String = ""
        Dim sT2 As String = ""
        Dim stime As String = Format(DateTime.Now, "HH:mm:ss")
        Dim sLogMsg As String = ""

        ' Times compare as text, which works because HH:mm:ss is zero-padded 24-hour time:
        ' 09:05:00 lies between 08:00:00 and 18:00:00 both as text and as time. The check needs T1
        ' no later than T2, and a time outside the window returns False without writing to the
        ' log.
        sT1 = RiniMb(FilePath, "Update", "T1", "00:00:00")
        sT2 = RiniMb(FilePath, "Update", "T2", "23:55:00")

        '如果今后要全天无顾忌的更新则要检查更新时间范围
        If stime >= sT1 And stime <= sT2 Then
            '可以更新 时间上允许
        Else
            '不可以更新
            Return False
        End If

        '是不是可以在我这个门店升级：门店校验
        sMd = RiniMb(FilePath, "Update", "MD", "ALL")
        '是不是可以在我这个门店 更新 我的方案：方案校验
        sBm = RiniMb(FilePath, "Update", "BM", "ALL")

        ' The log entry is started here and written only after the scheme check, so when BM
        ' rejects the scheme only this header reaches the log.
        sLogMsg = vbCrLf & "【门店升级检测消息】(" & sSc & ")(" & Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss") & ")" & vbCrLf
        ' BM is matched by exact names ignoring case, while MD uses the numeric rules of
        ' CheckInList.
        If CheckInListFg(sBm, sBz) Then
            '从【方案校验这里】可以升级
            sLogMsg = sLogMsg & "=====================" & vbCrLf
            sLogMsg = sLogMsg & "升级时间：" & sT1 & "----" & sT2 & vbCrLf

            If CheckInList(sMd, sSc) Then
                sLogMsg = sLogMsg & "(编号在升级范围内)" & "【服务器要求:" & sMd & "】【门店编号:" & sSc & "】"
                WriteFileLocalPath(sPath, sLogMsg, "APP")
                Return True
            Else
                sLogMsg = sLogMsg & "xxxxx【编号为(" & sSc & ")的门店不在升级范围内【SC范围】" & vbCrLf
            End If
        End If
        WriteFileLocalPath(sPath, sLogMsg, "APP")
        Return False
    End Function
    '先判断这个方案是不是可以被升级
    Private Shared Function CheckInListFg(ByVal sList As String, ByVal sIn As String) As Boolean
        If sList.Trim = "" Or UCase(sList) = "ALL" Then
            Return True
        Else
            Dim sItem As String
            Dim sItems() As String
            sItems = sList.Split(",")
            For Each sItem In sItems
                If UCase(sItem) = UCase(sIn) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function
    ''' <summary>
    ''' Matches a store code against a comma-separated list of numbers and ranges, where an item
    ''' with a hyphen is an inclusive range. Values go through Val, which reads only the leading
    ''' number, so codes that start with a letter count as 0. Example: with list 100-199,250, code
    ''' 150 matches the range and 250 matches the single item. Code 200 matches neither, so the
    ''' rejection is logged and False is returned. An empty list or ALL accepts every code.
    ''' </summary>
    Private Shared Function CheckInList(ByVal sList As String, ByVal sIn As String) As Boolean  '可以升级范围
        If UCase(sList) = "ALL" Then Return True
        If UCase(sList) = "" Then Return True

        Dim sItem As String
        Dim sItems() As String
        Dim scSingle() As String
        Dim iMini As Integer = 0
        Dim iMaxi As Integer = 0
        sItems = sList.Split(",")
        scSingle = Nothing
        For Each sItem In sItems
            ' Only the first two hyphen-separated parts are used, so 100-199-300 acts as the range
            ' 100 to 199.
            scSingle = sItem.Split("-")

            If scSingle.Length > 1 Then
                iMini = Val(scSingle(0))
                iMaxi = Val(scSingle(1))
                '是如果是一个区间
                If Val(sIn) >= iMini And Val(sIn) <= iMaxi Then
                    Return True
                End If
            Else
                If Val(sIn) = Val(sItem) Then
                    Return True
                End If
            End If
        Next
        WriteFile("CheckInList:不让升级", "APP")
        Return False
    End Function
    '*************************************************************************************************************************
    Public Shared Sub WriteFileLocalPath(ByVal sPath As String, ByVal sString As String, Optional ByVal sMode As String = "APP")
        Dim sLogFile As String = ""
        Dim sw As StreamWriter = Nothing
        Try
            sLogFile = sPath & "\Log\" & Format(DateTime.Now, "yyyyMMdd") & "\" & Format(DateTime.Now, "yyyyMMdd") & ".Log"
            ' The size check runs before the folder is created; when the file exists and is too
            ' large, it is renamed, and the writer below starts a new file under the daily name.
            checkFileSize(sLogFile)
            If Directory.Exists(sPath & "\Log\" & Format(DateTime.Now, "yyyyMMdd")) = False Then
                Directory.CreateDirectory(sPath & "\Log\" & Format(DateTime.Now, "yyyyMMdd"))
            End If
            If sMode = "APP" Then
                sw = New StreamWriter(sLogFile, True, System.Text.Encoding.Default)
            Else
                sw = New StreamWriter(sLogFile, False, System.Text.Encoding.Default)
                sw.WriteLine("重写:wcfsendandAcc:" & sMode)
            End If
            sw.WriteLine(sString)


        Catch ex As Exception
            WriteFile(ex.Message())
        Finally
            If Not sw Is Nothing Then
                sw.Close()
                sw.Dispose()
                sw = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Uses the same layout and modes as WriteFileLocalPath, but rooted at the Log folder under the
    ''' application base directory. Failures are swallowed, so logging never raises an error to the
    ''' caller, and the message is lost when the file cannot be written.
    ''' </summary>
    Public Shared Sub WriteFile(ByVal sString As String, Optional ByVal sMode As String = "APP")
        Dim slogfile As String = "" '日志文件
        Dim sw As StreamWriter = Nothing
        Dim s_LogFilePath As String = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Log"
        Try

            slogfile = s_LogFilePath & "\" & Format(DateTime.Now, "yyyyMMdd") & "\" & Format(DateTime.Now, "yyyyMMdd") & ".Log"
            checkFileSize(slogfile)
            If Directory.Exists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Log\" & Format(DateTime.Now, "yyyyMMdd")) = False Then
                Directory.CreateDirectory(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Log\" & Format(DateTime.Now, "yyyyMMdd"))
            End If
            If sMode = "APP" Then
                sw = New StreamWriter(slogfile, True, System.Text.Encoding.Default)
            Else
                sw = New StreamWriter(slogfile, False, System.Text.Encoding.Default)
                sw.WriteLine("重写:wcfsendandAcc:" & sMode)
            End If
            sw.WriteLine(sString)

        Catch ex As Exception

        Finally
            If Not sw Is Nothing Then
                sw.Close()
                sw.Dispose()
                sw = Nothing
            End If
        End Try

    End Sub
    '响应日志太大
    Private Shared Sub checkFileSize(ByVal sFile As String)
        ' Rotates a log that has reached 1,536,000 bytes (1500 × 1024) by renaming it to
        ' yyyyMMdd_HHmmss.log in the same folder, so the caller's writer then starts a new file. A
        ' missing file needs no action. A failed rename, such as a clash with a file rotated in
        ' the same second, is ignored, and the writer keeps appending to the large file.
        If My.Computer.FileSystem.FileExists(sFile) = False Then Exit Sub
        Dim FileSize As Long
        Dim FileInfo As System.IO.FileInfo = New System.IO.FileInfo(sFile)
        If FileInfo.Exists = False Then
            Exit Sub
        End If
        FileSize = FileInfo.Length
        Dim sNewFile As String
        sNewFile = Format(DateTime.Now, "yyyyMMdd_HHmmss") & ".log"
        If FileSize >= 1536000 Then
            Try
                My.Computer.FileSystem.RenameFile(sFile, sNewFile)
                FileInfo = Nothing
            Catch ex As Exception
                FileInfo = Nothing
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Compares the local package list in dVerTab with the server folders under sUpdatePath for
    ''' store sSc and scheme sBz. The steps run in this order: merge newer packages from each
    ''' permitted subfolder, mark rows whose old package no longer exists on the server with op DEL,
    ''' then delete rows that are neither DEL nor carry a newfile. A missing sUpdatePath empties the
    ''' table.
    ''' </summary>
    Public Shared Sub CheckUpdate(ByRef dVerTab As DataTable, ByVal sUpdatePath As String, ByVal sSc As String, ByVal sBz As String)

        WriteFile("CheckUpdate:文件夹比对->" & sUpdatePath & vbCrLf & "            门店:" & sSc & "     标志:" & sBz, "APP")
        Dim sDirs() As String
        Dim sNewFile As String
        Dim sOp As String
        If My.Computer.FileSystem.DirectoryExists(sUpdatePath) = False Then
            WriteFile(sUpdatePath & "【文件夹不存在!!】", "APP")
            dVerTab.Rows.Clear()
            dVerTab.AcceptChanges()
            Exit Sub

        End If
        sDirs = IO.Directory.GetDirectories(sUpdatePath)


        '获得地址信息
        For Each sDir As String In sDirs
            ' Subfolders that fail the time, scheme or store check are skipped, so their local
            ' rows keep an empty newfile and are removed in the last step unless marked DEL.
            If checkCanUPdate(sDir, sSc, sBz) = True Then
                PathFileIntoVerTab(dVerTab, sDir, sSc)
            End If
        Next

        '在文件夹中的查找 服务器是不是存在了
        For Each dr As DataRow In dVerTab.Rows
            ' Runs over every row, including those just added as NEW; those pass because their
            ' oldfile is a file of the same folder.
            DelVerTabAsServerIsDeleted(dr, sUpdatePath)
        Next
        dVerTab.AcceptChanges()


        '*********升级包在本地目录中是不是存在,只在每次启动时才判断，如果【每个方案】升级列表中 版本号相同则要删除本地多余的压缩包
        '说白了这是一个缺陷：如果升级配置中的信息与本地升级包都对应的上:这里判断没有一点意义
        sNewFile = ""
        sOp = ""
        ' Every row is Unchanged after the AcceptChanges above, so Delete only marks it and the
        ' For Each over Rows is not disturbed; the AcceptChanges that follows removes the marked
        ' rows. Example: a local row whose folder had no newer package, with empty newfile and op,
        ' is dropped, while a row with op DEL stays.
        For Each dr As DataRow In dVerTab.Rows
            ' These conversions need newfile and op to hold strings; rows built in this class set
            ' both.
            sNewFile = dr("newfile")
            sOp = dr("Op")
            If sOp <> "DEL" Then
                If sNewFile.Trim() = "" Then
                    dr.Delete()
                End If
            End If
        Next
        dVerTab.AcceptChanges()

    End Sub
    ''' <summary>
    ''' Marks a row with op DEL when its package is gone from the server: either the folder
    ''' sUPdatePath\mode is missing, or none of its files has the oldfile name, compared ignoring
    ''' case. Rows with a blank oldfile are left alone. Only oldfile is checked, so a row whose old
    ''' package was replaced on the server by a newer file is also marked DEL while keeping the
    ''' newfile that PathFileIntoVerTab set.
    ''' </summary>
    Public Shared Sub DelVerTabAsServerIsDeleted(ByRef dRow As DataRow, ByVal sUPdatePath As String)
        Dim sOld As String = ""
        Dim sNew As String
        Dim sFullPath As String
        Dim sYFiles() As String
        sOld = dRow("oldfile")
        If sOld.Trim() = "" Then Exit Sub
        sNew = ""
        sFullPath = ""
        sNew = dRow("mode")
        sFullPath = sUPdatePath & "\" & sNew
        '第一步验证 目录是不是在:目录不存在说明目录已经被删除了
        If My.Computer.FileSystem.DirectoryExists(sFullPath) = False Then
            dRow("op") = "DEL"
        Else
            '文件是不是存在：不存在说明文件已经被删除
            sYFiles = IO.Directory.GetFiles(sFullPath)
            sNew = ""
            For Each sFile As String In sYFiles
                sNew = Path.GetFileName(sFile)
                If UCase(sOld) = UCase(sNew) Then
                    '文件存在
                    Exit Sub
                End If

            Next
            dRow("op") = "DEL"
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Merges the .RAR packages of one server folder into dVerTab, using the folder name as mode.
    ''' For each package it looks for a row of the same mode whose oldfile has the same name part. A
    ''' match gets newfile set when the package version is above both the old version and any
    ''' newfile already chosen; no match adds a row with op NEW. Each change is also recorded in the
    ''' folder's UpdateLog.Ini.
    ''' </summary>
    Public Shared Sub PathFileIntoVerTab(ByRef dVerTab As DataTable, ByVal sPath As String, ByVal sSc As String)
        '**************************************
        'sPath -里面正确情况下有3个文件[这3个文件的文件名分CP/DP/CJ]
        'update.ini:必须结构如下：
        '[CP] <-这里是方案名称
        'CPList=cp50120
        'CP=cp50120.rar <- 这里可以升级的文件名信息


        'sPath 进来的地址：esUPdate\CP50120[2.40.1096]    [方案名+方案编号]
        '（1）从這裏得到如下信息：：：这个地方是十分关键的:后面要升级成什么样子的，服务器这么给出的信息就是【UpdateLog.Ini】中记录的，
        'UpdateLog.Ini [CP]
        'CJ50033.CJ510[2.40.1103].Rar=0
        If My.Computer.FileSystem.DirectoryExists(sPath) = False Then Exit Sub

        Dim sFiles() As String
        sFiles = IO.Directory.GetFiles(sPath)

        Dim sOldFileName As String = ""
        Dim sNewFileName As String = ""
        Dim sVer As String = ""
        Dim sNewVer As String = ""
        Dim sFileName As String = ""
        Dim sIniFile As String = sPath & "\UpdateLog.Ini"
        Dim sExt As String = ".Rar"
        Dim sMode As String = ""
        Dim dRow As DataRow
        Dim dRowNew As DataRow
        Dim bIsFind As Boolean = False
        Dim dRowUpdate() As DataRow
        Dim sDealMsg As String = ""
        '这里是积累 一次的 
        For Each f As String In sFiles
            sDealMsg = ""
            sFileName = Path.GetFileName(f)
            sExt = Path.GetExtension(f)
            If UCase(sExt) = ".RAR" Then
                ' For example, [CP50120][2.40.1103].Rar gives name CP50120 and version 2.40.1103;
                ' a file without a bracket pair gives empty strings for both.
                sNewFileName = GetPartnew(sFileName, 1, "[", "]", "")
                sNewVer = GetPartnew(sFileName, 2, "[", "]", "")
                ' The mode is the server folder's own name; in the Select below its quotes are
                ' doubled to fit the filter's quoted literal, and matching follows the table's
                ' CaseSensitive setting.
                sMode = Path.GetFileName(sPath)
                'sMode :1/2/3/4/5.....
                'sFileName:CJ5008.rar[2.10.5053]

                '看看本地文件夹中有没有方案
                dRowUpdate = dVerTab.Select("mode='" & Replace(sMode, "'", "''") & "'")
                If dRowUpdate.Length > 0 Then
                    ' bIsFind stays True only while no row of this mode has the same package name;
                    ' it then means a NEW row is needed.
                    bIsFind = True
                    For Each dr As DataRow In dRowUpdate
                        '已经有这个方案
                        '看看文件存在不存在 CJ5008.Rar[2.10.4040]
                        sOldFileName = GetPartnew(dr("oldfile"), 1, "[", "]", "")
                        sVer = GetPartnew(dr("oldfile"), 2, "[", "]", "")
                        If UCase(sNewFileName) = UCase(sOldFileName) Then

                            sDealMsg = "门店编号【" & sSc & "】升级文件:" & sFileName & "(" & Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss") & ")" & vbCrLf
                            sDealMsg = sDealMsg & "-------------------------------" & vbCrLf
                            bIsFind = False
                            ' Versions compare segment by segment as numbers, so 2.40.1103 and
                            ' 2.40.10000 are both above 2.40.1096. Of several newer packages the
                            ' highest is kept. An upgraded row keeps an empty op, and only its
                            ' newfile marks it.
                            If IsNewerVer(sNewVer, sVer) AndAlso IsNewerVer(sNewVer, GetPartnew(dr("newfile").ToString(), 2, "[", "]", "")) Then

                                ' Reached, for example, with oldfile version 2.40.1096, an empty
                                ' newfile and package 2.40.1103. An empty version fails
                                ' Version.TryParse, and any non-empty text compares above it, so
                                ' the first newer package always passes the second test. A later
                                ' 2.40.1100 in the same folder then fails that test and goes to
                                ' the Else branch.
                                dr("newfile") = sFileName  '这里应该写成新的文件的最新版本的文件
                                dVerTab.AcceptChanges()
                                ' The section is mode_name and the key is the store code, so
                                ' repeating the same package for the same store replaces its entry
                                ' instead of adding one.
                                WiniMb(sIniFile, sMode & "_" & sNewFileName, sSc, Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss") & " 升级:[原来 " & sOldFileName & " " & sVer & "] 现在 " & sFileName)
                                sDealMsg = sDealMsg & " 需要升级:[原来 " & sOldFileName & " " & sVer & "] 现在 " & sFileName & vbCrLf
                            Else
                                sDealMsg = sDealMsg & " 不需要升级:[原来 " & sOldFileName & " " & sVer & "] 现在 " & sFileName & vbCrLf
                            End If
                        End If
                        ' Stops at the first row with the same package name, so a second such row
                        ' is never compared.
                        If bIsFind = False Then
                            Exit For
                        End If
                    Next

                    If bIsFind = True Then
                        '没有这个文件
                        dRowNew = dVerTab.NewRow()
                        ' A NEW row keeps oldfile equal to newfile, so later packages of the same
                        ' name in this folder are compared against it, and
                        ' DelVerTabAsServerIsDeleted finds its file present.
                        dRowNew("mode") = sMode
                        dRowNew("oldfile") = sFileName
                        dRowNew("newfile") = sFileName
                        dRowNew("op") = "NEW"
                        dVerTab.Rows.Add(dRowNew)
                        dVerTab.AcceptChanges()
                        WiniMb(sIniFile, sMode & "_" & sNewFileName, sSc, Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss") & " 升级:[原来 没有升级包] 现在 " & sFileName)
                        sDealMsg = sDealMsg & " 升级:[原来 没有升级包] 现在 " & sFileName & vbCrLf
                    End If
                Else
                    ' No row has this mode yet, so the package is added as NEW; a second package
                    ' in the same folder then finds this row through the Select above.
                    dRow = dVerTab.NewRow()
                    dRow("mode") = sMode
                    dRow("oldfile") = sFileName
                    dRow("newfile") = sFileName
                    dRow("op") = "NEW"
                    dVerTab.Rows.Add(dRow)
                    dVerTab.AcceptChanges()
                    WiniMb(sIniFile, sMode & "_" & sNewFileName, sSc, Format(DateTime.Now, "yyyy-MM-dd HH:mm:ss") & " 升级:[原来 没有升级包] 现在 " & sFileName)
                    sDealMsg = sDealMsg & " 升级:[原来 没有升级包] 现在 " & sFileName & vbCrLf
                End If

            End If
            ' Runs for every file, so a file that is not a package adds an empty line to the
            ' folder's log.
            WriteFileLocalPath(sPath, sDealMsg, "APP")
        Next
    End Sub

    ''' <summary>True when package version sNew is above sOld. Dotted numbers compare segment by
    ''' segment, so 1.10 is above 1.9; other forms compare as text.</summary>
    Private Shared Function IsNewerVer(ByVal sNew As String, ByVal sOld As String) As Boolean
        Dim vNew As Version = Nothing
        Dim vOld As Version = Nothing
        ' Version.TryParse needs two to four numeric parts, so 2.40.1103 parses while 2 or an
        ' empty string falls through to the text comparison; there v2 ranks above v10 because
        ' characters compare one by one.
        If Version.TryParse(sNew, vNew) AndAlso Version.TryParse(sOld, vOld) Then Return vNew > vOld
        Return sNew > sOld
    End Function

    '增加数据保存方案
    Public Shared Function RiniMb(ByVal sPathFile As String, ByVal sSection As String, ByVal sKey As String, Optional ByVal sDefaultValue As String = "") As String
        ' Reads one key from an INI file. Empty lines and lines starting with ' are skipped. Any
        ' line containing [ anywhere is a section header once its brackets are removed, and only
        ' lines after a header matching sSection, ignoring case and outer spaces, are searched.
        ' The first matching key ends the search. A missing file, section or key returns
        ' sDefaultValue.
        Dim sData As String
        Dim sReadData As String
        Dim sRKey As String
        Dim sRvalue As String
        Dim sAddF As String

        sRvalue = sDefaultValue
        If My.Computer.FileSystem.FileExists(sPathFile) = False Then
            Return sRvalue
        End If

        ' Setting the function name to the default means the Catch path, which has no Return,
        ' still gives sDefaultValue to the caller.
        RiniMb = sDefaultValue
        Dim sr As System.IO.StreamReader = Nothing
        sAddF = "Y" 'Y :代表是新的标题,如果读取到行，有相同标题或没有读取到行，继续为Y,反之则读到section后为N,如果此时读到改变，则可以退出
        Try
            sr = New System.IO.StreamReader(sPathFile, System.Text.Encoding.Default)
            Do
                sData = sr.ReadLine()
                ' At end of file ReadLine returns Nothing, which VB treats as equal to an empty
                ' string, so the last pass skips every check and the Loop Until ends the loop.
                If Not sData = "" Then  '跳过空行
                    If Not Mid(Trim(sData), 1, 1) = "'" Then   '跳过注释行
                        If InStr(1, sData, "[", CompareMethod.Text) >= 1 Then  '标识为标题行
                            sReadData = Replace(sData, "[", "")
                            sReadData = Replace(sReadData, "]", "")
                            If UCase(Trim(sReadData)) = UCase(Trim(sSection)) Then  '确为要找的标题,标识为开始找KEY
                                sAddF = "N"
                            Else
                                sAddF = "Y"
                            End If
                        Else
                            If sAddF = "N" Then  '标识要开始找KEY了
                                ' getall counts the parts split by =, one more than the
                                ' separators, so any non-empty line passes; a line without = has
                                ' the whole line as both key and value.
                                If getall(sData, "=") >= 1 Then '为键行
                                    sRKey = getstring(sData, 1, "=", "V") '得到 行的KEY部分
                                    If UCase(Trim(sRKey)) = UCase(Trim(sKey)) Then '为要找的KEY
                                        ' The value is the text between the first and second =, so
                                        ' T1=08:00:00 gives 08:00:00, while K=a=b gives only a.
                                        sRvalue = getstring(sData, 2, "=", "V") '得到 行的value部分
                                        Exit Do
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            Loop Until sData Is Nothing

            Return sRvalue
        Catch ex As Exception
            WriteFile("RiniMb:" & vbCrLf & ex.Message, "APP")

        Finally
            If Not sr Is Nothing Then
                sr.Close()
                sr = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' When the section is absent, appends the section and the key, creating the file if needed;
    ''' otherwise rewrites through SaveOther. ERR covers failures here and in SaveOther's rewrite.
    ''' </summary>
    Public Shared Function WiniMb(ByVal sPathFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sKeyValue As String) As String
        Dim sRvalue As String

        Dim sw As StreamWriter = Nothing
        Try
            ' CheckSection returns False for a missing file, which sends the call down the append
            ' branch that creates it.
            Dim lb As Boolean = CheckSection(sPathFile, sSection)
            ' The append writer is opened in both branches. In the second it is closed before
            ' SaveOther, which reads the file and then copies over it, and the copy would fail
            ' while this handle stayed open.
            sw = New StreamWriter(sPathFile, True, System.Text.Encoding.Default)
            If lb = False Then
                sw.WriteLine("[" & sSection & "]")
                sw.WriteLine(sKey & "=" & sKeyValue)
                sw.Close()
                sw = Nothing
            Else
                sw.Close()
                sw = Nothing
                SaveOther(sPathFile, sSection, sKey, sKeyValue)
            End If
            sRvalue = "OK"
        Catch ex As Exception
            WriteFile("WiniMb:" & vbCrLf & ex.Message, "APP")
            sRvalue = "ERR"
        Finally
            If Not sw Is Nothing Then
                sw.Close()
                sw = Nothing
            End If
        End Try
        Return sRvalue
    End Function
    ''' <summary>
    ''' Sets sKey to sKeyValue inside sSection by copying the file line by line into a temporary
    ''' file, then copying that back over sPathFile. A matching key line is replaced with key=value.
    ''' If the section lacks the key, the new line goes just before the next section header, or at
    ''' the end when the section is last. Example: [A] x=1 [B] y=2 with z=5 in A gives [A] x=1 z=5
    ''' [B] y=2. Errors show a message box and are thrown on.
    ''' </summary>
    Public Shared Sub SaveOther(ByVal sPathFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sKeyValue As String)
        Dim sRKey As String
        Dim sReaddata1 As String
        Dim sData As String
        Dim sAddF As String
        Dim sNew As String
        Dim sr As System.IO.StreamReader = Nothing
        Dim sReadData As String
        Dim sw As StreamWriter = Nothing

        ' Each rewrite gets its own temporary file, under a new name in the user's temp folder.
        sNew = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
        If System.IO.File.Exists(sNew) = True Then
            System.IO.File.Delete(sNew)
        End If
        sAddF = "Y"
        ' sReaddata1 becomes N once the key line has been replaced, which prevents any later
        ' insertion.
        sReaddata1 = "Y"
        Dim BreaksetF As Boolean = False
        Try

            sr = New StreamReader(sPathFile, System.Text.Encoding.Default)
            sw = New StreamWriter(sNew, True, System.Text.Encoding.Default)
            Do
                sData = sr.ReadLine()
                If Not Mid(Trim(sData), 1, 1) = "'" Then   '跳过注释行
                    If InStr(1, sData, "[", CompareMethod.Text) >= 1 Then
                        ' Reaching another header while still inside the target section, without
                        ' having met the key, sets BreaksetF so the new key is written before this
                        ' header line.
                        If sAddF = "N" And Not sReaddata1 = "N" Then '下一个Section 不插入
                            BreaksetF = True
                        End If
                        sReadData = Replace(sData, "[", "")
                        sReadData = Replace(sReadData, "]", "")
                        If UCase(Trim(sReadData)) = UCase(Trim(sSection)) Then  '确为要找的标题,标识为开始找KEY
                            sAddF = "N"
                        Else
                            sAddF = "Y"
                        End If
                    Else
                        If sAddF = "N" Then  '标识要开始找KEY了
                            If getall(sData, "=") >= 1 Then '为键行
                                sRKey = getstring(sData, 1, "=", "V") '得到 行的KEY部分
                                If UCase(Trim(sRKey)) = UCase(Trim(sKey)) Then '为要找的KEY
                                    sReaddata1 = "N"
                                    ' The key keeps its spelling from the file, so "Key = old"
                                    ' becomes "Key =new": spaces before = are kept and those after
                                    ' it dropped.
                                    sData = sRKey & "=" & sKeyValue
                                End If
                            End If
                        End If
                    End If
                End If
                ' The same insertion at end of file, for when the target section is the last one.
                If sAddF = "N" And Not sReaddata1 = "N" And sData Is Nothing Then '下一个Section 不插入
                    BreaksetF = True
                End If
                If BreaksetF = True Then
                    sw.WriteLine(sKey & "=" & sKeyValue) '写入新的KEY
                End If
                If Not sData Is Nothing Then
                    sw.WriteLine(sData)
                End If
                BreaksetF = False
            Loop Until sData Is Nothing
            sw.Close()
            sw = Nothing
            sr.Close()
            sr = Nothing
            ' Both streams are closed first, so the temporary file is complete and the original is
            ' free to be overwritten; the Finally block then deletes the temporary file.
            System.IO.File.Copy(sNew, sPathFile, True)
        Catch ex As Exception
            MsgBox(ex.ToString())
            Throw
        Finally
            If Not sr Is Nothing Then
                sr.Close()
                sr = Nothing
            End If
            If Not sw Is Nothing Then
                sw.Close()
                sw = Nothing
            End If
            If System.IO.File.Exists(sNew) = True Then
                System.IO.File.Delete(sNew)
            End If
        End Try
    End Sub
    'CheckKey:KeyVakue是不是存在啊
    Public Function CheckKey(ByVal sPathfile As String, ByVal sSection As String, ByVal sKey As String) As Boolean
        ' Not Shared, so it needs a VerTools instance. It tells whether a key exists by reading it
        ' with a marker default; a key whose stored value is exactly that marker text reads as
        ' absent.
        CheckKey = False
        Try
            Dim svalue As String = RiniMb(sPathfile, sSection, sKey, "____NODATA____")
            If svalue = "____NODATA____" Then
                CheckKey = False
            Else
                CheckKey = True
            End If
        Catch ex As Exception

        End Try
    End Function
    'CheckSection:Section是不是存在啊
    Public Shared Function CheckSection(ByVal sPathfile As String, ByVal sSection As String) As Boolean
        CheckSection = False
        Dim sData As String
        Dim sReadData As String
        If System.IO.File.Exists(sPathfile) = False Then
            Exit Function
        End If
        Dim sr As System.IO.StreamReader = Nothing

        Dim sAddF As String = "Y"
        Try
            sr = New System.IO.StreamReader(sPathfile, System.Text.Encoding.Default)
            Do
                sData = sr.ReadLine()
                If sData Is Nothing Then Exit Do
                If Not sData = "" Then  '跳过空行
                    If Not Mid(Trim(sData), 1, 1) = "'" Then   '跳过注释行
                        If InStr(1, sData, "[", CompareMethod.Text) >= 1 Then  '标识为标题行
                            sReadData = Replace(sData, "[", "")
                            sReadData = Replace(sReadData, "]", "")
                            If UCase(Trim(sReadData)) = UCase(Trim(sSection)) Then  '确为要找的标题
                                CheckSection = True
                                Exit Do
                            End If
                        End If
                    End If
                End If
            Loop Until sData Is Nothing
        Catch ex As Exception

        Finally
            If Not sr Is Nothing Then
                sr.Close()
                sr = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Counts Cpart1...Cpart2 pairs in order, ignoring case, with each search starting after the
    ''' previous match. For example, [a][b].Rar with [ and ] gives 2, and a string lacking either
    ''' marker gives 0. Not Shared.
    ''' </summary>
    Public Function GetAllPart(ByVal CString As String, ByVal Cpart1 As String, ByVal Cpart2 As String) As Integer
        Dim bflag As Integer
        Dim bpart_all As Integer = 0
        Dim bLen1 As Integer = Len(Cpart1)
        Dim bLen2 As Integer = Len(Cpart2)
        Dim bposit As Integer
        If InStr(1, CString, Cpart1, vbTextCompare) = 0 Or InStr(1, CString, Cpart2, vbTextCompare) = 0 Then
            Return 0
        End If
        bposit = 1 : bflag = 1
        Do While Not bflag = 0
            bposit = InStr(bposit, CString, Cpart1, vbTextCompare) + bLen1
            ' InStr returns 0 when nothing is found, so the position minus the marker length is 0
            ' exactly then.
            If bposit - bLen1 = 0 Then
                bflag = 0
            Else
                bposit = InStr(bposit, CString, Cpart2, vbTextCompare) + bLen2
                If bposit - bLen2 = 0 Then
                    bflag = 0
                Else
                    bpart_all = bpart_all + 1
                End If
            End If
        Loop
        Return bpart_all
    End Function
    ''' <summary>
    ''' Returns the text inside the Nwz-th Cpart1...Cpart2 pair, ignoring case, or Cdefault when a
    ''' marker is missing or there are fewer pairs. Example: [CP50120][2.40.1103].Rar with Nwz 2 has
    ''' its second [ at 10 and the matching ] at 20, so Mid returns 9 characters from 11: 2.40.1103.
    ''' </summary>
    Public Shared Function GetPartnew(ByVal CString As String, ByVal Nwz As Integer, ByVal Cpart1 As String, ByVal Cpart2 As String, ByVal Cdefault As String) As String
        Dim bflag As Integer
        Dim bpart_all As String = Cdefault
        Dim bpart_nwz As Integer = 1
        Dim bLen1 As Integer = Len(Cpart1)
        Dim bLen2 As Integer = Len(Cpart2)
        Dim bposit As Integer
        Dim bfrom As Integer
        Dim bleng As Integer
        If InStr(1, CString, Cpart1, vbTextCompare) = 0 Or InStr(1, CString, Cpart2, vbTextCompare) = 0 Then bpart_all = Cdefault : Return bpart_all
        bposit = 1 : bflag = 1
        Do While Not bflag = 0
            bposit = InStr(bposit, CString, Cpart1, vbTextCompare) + bLen1
            If bposit - bLen1 = 0 Then
                bflag = 0
            Else
                bfrom = bposit
                bposit = InStr(bposit, CString, Cpart2, vbTextCompare) + bLen2
                If bposit - bLen2 = 0 Then
                    bflag = 0
                Else
                    ' bleng is the position of the closing marker, so bleng minus bfrom is the
                    ' length of the enclosed text.
                    bleng = bposit - bLen2
                    If bpart_nwz = Nwz Then bpart_all = Mid(CString, bfrom, bleng - bfrom)
                    bpart_nwz = bpart_nwz + 1
                End If
            End If
        Loop
        Return bpart_all
    End Function

    ''' <summary>
    ''' Returns the ntime-th part of CString split by cen, ignoring case, with ntime clamped into 1
    ''' to the number of parts. A string without cen is returned whole, and an empty string gives an
    ''' empty result. Example: in T1=08:00:00, part 2 runs from after the = at 3 to the end, giving
    ''' 08:00:00. An empty result becomes 0 for nn N and a fixed date text for nn D.
    ''' </summary>
    Public Shared Function getstring(ByVal CString As String, ByVal ntime As Integer, ByVal cen As String _
                             , ByVal nn As String) As String
        Dim cspart As Integer, nfrom As Integer, ntoleng As Integer
        Dim nlencs As Integer, nlenstr As Integer
        cspart = getall(CString, cen)
        nlencs = Len(cen)
        nlenstr = Len(CString)
        nfrom = 0 : ntoleng = 0
        If cspart = 1 And Not CString = "" Then getstring = CString : Exit Function
        If CString = "" Or cen = "" Then getstring = "" : Exit Function
        If cspart = 0 Then getstring = CString : Exit Function
        If ntime <= 0 Then ntime = 1
        If ntime > cspart Then ntime = cspart
        If ntime = 1 Then
            nfrom = 1
            ntoleng = InStr(ntime, CString, cen, vbTextCompare)
            If ntoleng > 0 Then
                ntoleng = ntoleng - 1
            End If
        Else
            ' Later parts start just after the (ntime-1)-th separator and end just before the
            ' ntime-th, or at the end of the string for the last part.
            nfrom = GetTime(CString, cen, ntime - 1)
            If ntime > cspart Then
                ntoleng = nlenstr - nfrom + 1
            ElseIf ntime = cspart Then
                ntoleng = nlenstr - nfrom + 1
            Else
                ntoleng = GetTime(CString, cen, ntime) - nfrom - nlencs
            End If
        End If
        Try
            getstring = Mid(CString, nfrom, ntoleng)
        Catch ex As Exception

            getstring = nn
        End Try

        If getstring = "" Then
            If nn = "V" Then getstring = ""
            If nn = "N" Then getstring = "0"
            If nn = "D" Then getstring = "9999-12-01"
        End If

        Return getstring

    End Function

    ''' <summary>
    ''' Counts the parts of CString split by cset, one more than the separators found ignoring case,
    ''' and 0 for an empty string; a=b=c with = gives 3.
    ''' </summary>
    Public Shared Function getall(ByVal CString As String, ByVal cset As String) As Integer
        Dim nall As Integer
        Dim cflag, cenlen As Integer
        nall = 1 : cflag = 1 : cenlen = Len(cset)
        Do While Not InStr(cflag, CString, cset, vbTextCompare) = 0
            cflag = InStr(cflag, CString, cset, vbTextCompare) + cenlen
            nall = nall + 1
        Loop
        If CString = "" Then Return 0
        Return nall
    End Function
    ''' <summary>
    ''' Returns the position just after the ntime-th cset, ignoring case. With fewer separators it
    ''' returns the position after the last one, or 1 when there are none. Example: K=a=b with = and
    ''' ntime 2 gives 5.
    ''' </summary>
    Public Shared Function GetTime(ByVal CString As String, ByVal cset As String, ByVal ntime As Integer) As Integer


        Dim nall As Integer
        Dim cflag, cenlen As Integer
        nall = 1 : cflag = 1 : cenlen = Len(cset)
        Do While Not InStr(cflag, CString, cset, vbTextCompare) = 0
            cflag = InStr(cflag, CString, cset, vbTextCompare) + cenlen
            If nall = ntime Then
                Return cflag
            End If
            nall = nall + 1
        Loop
        Return cflag

    End Function

#Region "得到APP的当前路径"
    ''' <summary>
    ''' Folder of the assembly that called this method, taken from its CodeBase URI and converted to
    ''' a local path.
    ''' </summary>
    Public Function GetAppPath() As String
        Dim CurPath As String
        CurPath = System.Reflection.Assembly.GetCallingAssembly.GetName.CodeBase
        GetAppPath = System.IO.Path.GetDirectoryName(New Uri(CurPath).LocalPath)
    End Function
#End Region

    ''' <summary>
    ''' Wraps a value as a single-quoted literal after removing any single quotes, so ab'c gives
    ''' 'abc' and Nothing gives ''.
    ''' </summary>
    Public Function CsV(ByVal o As Object) As String
        Dim str As String
        If o Is Nothing Then
            str = ""
        Else
            str = o.ToString()
        End If
        Return "'" & Replace(str, "'", "") & "'"
    End Function
    ''' <summary>
    ''' Turns DBNull and Nothing into an empty string and returns any other value unchanged, still
    ''' as an Object.
    ''' </summary>
    Public Function CVT(ByVal sCheck As Object) As Object
        If IsDBNull(sCheck) Or IsNothing(sCheck) Then
            Return ""
        Else
            Return sCheck
        End If
    End Function

    ''' <summary>
    ''' Returns 0 for anything IsNumeric rejects, which includes DBNull and Nothing, and otherwise
    ''' returns the value unchanged, so a numeric string such as 12 stays a string.
    ''' </summary>
    Public Function CNT(ByVal sCheck As Object) As Object
        If Not IsNumeric(sCheck) Then
            Return 0
        Else
            If IsDBNull(sCheck) Or IsNothing(sCheck) Then
                Return 0
            Else
                Return sCheck
            End If
        End If
    End Function


End Class
