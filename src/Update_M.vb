' Serves as the entry point of an updater tool and holds its helpers. Main passes the command-line
' arguments to Check_One_Update, which sets three fields on a frm_Update dialog and shows it
' modally. The version helpers build a five-column string table and add one row describing the
' running executable's product version. CopyCallMain stops any running CallMain process, then
' moves CallMain.exe from the shared download path's App\Bin folder into the application folder.
' DropForm_No_Title lets a window without a title bar be dragged.
Imports System.IO
Imports System.Runtime.InteropServices

Module Update_M
    ''' <summary>
    ''' All five columns are strings; GetLocalVerFile_Single fills one row of a table built here.
    ''' </summary>
    Function createVerTab() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("mode", GetType(String))
        dt.Columns.Add("oldfile", GetType(String))
        dt.Columns.Add("newfile", GetType(String))
        dt.Columns.Add("op", GetType(String))
        dt.Columns.Add("other", GetType(String))
        Return dt
    End Function
    ''' <summary>客户端只会更新主程序,下载的所有文件全放在Download/App/Bin目录下,所以只需要检查更新主程序即可.
    ''' </summary>
    ''' <param name="dVerTab"></param>
    ''' <param name="sExeMode"></param>
    ''' <remarks></remarks>
    Sub GetLocalVerFile_Single(ByRef dVerTab As DataTable, ByVal sExeMode As String)
        ' Points at the running program's own exe in its install folder, whatever sExeMode says.
        Dim sOriFile As String = My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe"

        ' An empty result means the file is missing or its version could not be read, so no row is
        ' added.
        Dim oldFile As String = GetFileVerV2(sOriFile, "")
        If oldFile.Length <= 0 Then
            Exit Sub
        End If

        Dim dRow As DataRow = dVerTab.NewRow
        ' Only the file-name part is kept, e.g. "C:\x\Tool.exe" gives "Tool.exe".
        dRow("mode") = Path.GetFileName(sExeMode)
        dRow("oldfile") = oldFile
        dRow("newfile") = ""
        dRow("op") = ""
        dRow("other") = ""
        dVerTab.Rows.Add(dRow)
        ' Marks the new row Unchanged, so its RowState is no longer Added.
        dVerTab.AcceptChanges()
    End Sub

    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer


    <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Public Function ReleaseCapture() As Boolean
    End Function
    Public Const WM_SYSCOMMAND As Integer = &H112
    Public Const SC_MOVE As Integer = &HF010
    Public Const HTCAPTION As Integer = 2
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Call from a mouse-down handler; releasing mouse capture lets the system's move loop take
    ''' over the drag.
    ''' </summary>
    Public Sub DropForm_No_Title(ByVal ptr_Handle As IntPtr)
        ReleaseCapture()
        ' SC_MOVE plus HTCAPTION moves the window as if its title bar were dragged.
        SendMessage(ptr_Handle, WM_SYSCOMMAND, SC_MOVE + HTCAPTION, 0)
    End Sub

    ''' <summary>
    ''' Set once when the module initialises; CopyCallMain looks in its App\Bin subfolder.
    ''' </summary>
    Public sDownloadPath As String = My.Application.Info.DirectoryPath & "\Update"
    ' VerTools.exe <exe name without extension> <application caption> [other info, comma-separated]
    Sub Main(ByVal args() As String)
        ' At least two arguments are required, or args(1) throws IndexOutOfRangeException; the
        ' third defaults to an empty string.
        Check_One_Update(args(0), args(1), If(args.Length > 2, args(2), ""))
    End Sub
    Public Sub Check_One_Update(ByVal sExeName_NoExt As String, ByVal sAppInfo As String, ByVal sOtherInfo As String)
        ' The fields must be set before ShowDialog, which blocks until the form closes.
        Dim frmUpdate As New frm_Update
        frmUpdate.sExeName_NoExt = sExeName_NoExt
        frmUpdate.sAppInfo = sAppInfo
        frmUpdate.sOtherInfo = sOtherInfo
        frmUpdate.ShowDialog()
    End Sub
    ''' <summary>由于调回更新程序只能更新一个程序.所以需要先把一个调回程序COPY到主更新文件夹,再调回该程序.Update目录下始终只有一个调回程序Call.Exe.
    ''' </summary>
    ''' <remarks></remarks>
    Sub CopyCallMain()
        Dim sMainPath As String
        sMainPath = sDownloadPath & "\App\Bin"

        ' With no downloaded CallMain.exe there is nothing to move.
        If My.Computer.FileSystem.FileExists(sMainPath & "\CallMain.exe") = False Then
            Exit Sub
        End If

        ' 如果Update中无更新文件可更新,则不结束CallMain.exe.
        KillApp("CallMain")

        Dim sToPath As String = My.Application.Info.DirectoryPath

        Try
            ' Overwrites any existing copy. The source is deleted only after a successful copy; on
            ' failure both files stay and the error is shown.
            My.Computer.FileSystem.CopyFile(sMainPath & "\CallMain.exe", sToPath & "\CallMain.exe", True)
            My.Computer.FileSystem.DeleteFile(sMainPath & "\CallMain.exe")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Sub KillApp(ByVal sname As String)
        ' The name is given without ".exe". If no process matches, nothing is killed. Each one is
        ' waited for, since Kill returns before the process has exited and released its file.
        Dim thisProcessArray As Process() = Process.GetProcessesByName(sname)
        For Each thisProcess As Process In thisProcessArray
            thisProcess.Kill()
            thisProcess.WaitForExit()
        Next thisProcess
    End Sub

    ''' <summary>读取可执行文件的版本信息--exe文件名[器件型号]+版本-->得到*.exe信息.Rar的信息,主要用于显示.
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <param name="sName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFileVerV2(ByVal sFile As String, ByVal sName As String) As String
        '根据PE结构使用FileVersionInfo可以读取可执行exe文件的属性信息,包括名称,版本号等.
        Try

            If Not My.Computer.FileSystem.FileExists(sFile) Then
                Return ""
            End If
            Dim vInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(sFile)
            Return "[" & System.IO.Path.GetFileNameWithoutExtension(sFile) & "][" & vInfo.ProductVersion.ToString & "].Rar"

        Catch ex As Exception
            ' Any read failure yields an empty string, which callers treat as "no version".
            Return ""
        End Try

    End Function

End Module
