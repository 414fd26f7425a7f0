Imports System.IO
Imports System.IO.Compression
Imports System.Net.Sockets

''' <summary>Runs the update service's stand-in from stubs/ on a folder of its own.</summary>
Public Class UpdateServiceFixture
    Implements IDisposable
    ''' <summary>
    ''' A fresh temp folder for each fixture, so the packages of one run never meet those of
    ''' another.
    ''' </summary>
    Public ReadOnly sFolder As String = Path.Combine(Path.GetTempPath(), "VerToolsService" & Guid.NewGuid().ToString("N"))
    Private ReadOnly pService As Process

    Public Sub New()
        Directory.CreateDirectory(sFolder)
        pService = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdateService.exe") & """ """ & sFolder & """") With {.UseShellExecute = False})
        ' Waits until port 58922 accepts a connection, at most 100 tries of 100 ms (about 10 s).
        ' If the port never opens, the constructor still returns and the tests fail at their first
        ' call.
        For i As Integer = 1 To 100
            Try
                Using c As New TcpClient("localhost", 58922)
                    Exit For
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>Lays a zip package, with setup.ini open all day, under sApps\Shop.</summary>
    Public Sub AddPackage(ByVal sApps As String, ByVal sName As String, ByVal entries As Dictionary(Of String, Byte()))
        Dim sDir As String = Path.Combine(sFolder, sApps, "Shop")
        Directory.CreateDirectory(sDir)
        File.WriteAllText(Path.Combine(sDir, "setup.ini"), "[Update]" & vbCrLf & "T1=00:00:00" & vbCrLf & "T2=23:59:59" & vbCrLf)
        ' ZipFile.Open in Create mode fails on an existing file, and one fixture is shared by
        ' every test in UpdateTests, so each test lays its package under an sApps of its own.
        Using zip As ZipArchive = ZipFile.Open(Path.Combine(sDir, sName), ZipArchiveMode.Create)
            For Each kv In entries
                Using s As Stream = zip.CreateEntry(kv.Key, CompressionLevel.NoCompression).Open()
                    s.Write(kv.Value, 0, kv.Value.Length)
                End Using
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        pService.Kill()
        Directory.Delete(sFolder, True)
    End Sub
End Class

Public Class UpdateTests
    Implements IClassFixture(Of UpdateServiceFixture)
    ''' <summary>
    ''' IClassFixture hands the same service instance to every test of this class.
    ''' </summary>
    Private ReadOnly service As UpdateServiceFixture

    Public Sub New(ByVal service As UpdateServiceFixture)
        Me.service = service
    End Sub

    ''' <summary>Clicks 升级 as the button does, answering OK to a prompt; returns the dialog's log.</summary>
    Private Function CheckForUpdate(ByVal sApps As String, Optional ByVal sUrl As String = "localhost:58922") As String
        Dim frm As New frm_Update With {.sExeName_NoExt = "Shop", .sAppInfo = "门店系统", .sAppServerPath = sApps, .sUpdateUrl = sUrl}
        Dim onIdle As EventHandler =
            Sub()
                ' GetUPdateFromWeb_Single pumps messages while its prompt is modal, so this
                ' handler finds the prompt by its caption and sets DialogResult, which closes it
                ' as if OK were pressed.
                Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "发现新版本")
                If box IsNot Nothing Then box.DialogResult = DialogResult.OK
            End Sub
        AddHandler Application.Idle, onIdle
        Try
            frm.GetUPdateFromWeb_Single()
        Finally
            RemoveHandler Application.Idle, onIdle
        End Try
        Return frm.Controls.Find("text_Log", True)(0).Text
    End Function

    <Fact>
    Public Sub NoNewerPackageShowsNone()
        Dim dVerTab As DataTable = Update_M.createVerTab()
        Update_M.GetLocalVerFile_Single(dVerTab, "Shop")
        ' The package is named as the local version table's first oldfile, so the server holds
        ' nothing newer than the client.
        service.AddPackage("AppsSame", dVerTab.Rows(0)("oldfile"), New Dictionary(Of String, Byte()) From {{"readme.txt", {1}}})
        Assert.Contains("没有发现新版本", CheckForUpdate("AppsSame"))
    End Sub

    <Fact>
    Public Sub NewerPackageIsDownloadedInBlocksAndUnpacked()
        ' Larger than two of the dialog's 200 KB blocks, so it arrives in three.
        Dim bBig(450000) As Byte
        ' A fixed seed keeps the data the same on every run.
        Call New Random(7).NextBytes(bBig)
        service.AddPackage("AppsNewer", "[VerTools][9.9.9].Rar", New Dictionary(Of String, Byte()) From {{"Bin/CallMain.exe", {77}}, {"data.bin", bBig}})
        ' The program folder is sDownloadPath without its trailing \Update.
        Dim sProgramDir As String = Update_M.sDownloadPath.Substring(0, Update_M.sDownloadPath.Length - "\Update".Length)
        ' Removes a copy left by an earlier run, so the assertion below proves this run placed it.
        File.Delete(sProgramDir & "/CallMain.exe")

        Dim sLog As String = CheckForUpdate("AppsNewer")

        Assert.Contains("最新的升级包已经下载并解压完毕", sLog)
        Assert.Equal(bBig, File.ReadAllBytes(Update_M.sDownloadPath & "\App\data.bin"))
        ' Bin/CallMain.exe from the package must end up in the program folder and not under
        ' Update\App\Bin.
        Assert.Equal({CByte(77)}, File.ReadAllBytes(sProgramDir & "/CallMain.exe"))
        Assert.False(File.Exists(Update_M.sDownloadPath & "\App\Bin\CallMain.exe"))
    End Sub

    <Fact>
    Public Sub CallMainHasExitedWhenKillAppReturns()
        Dim sCallMain As String = Path.Combine(service.sFolder, "CallMain")
        ' Copies /bin/sleep under the name CallMain, so KillApp sees a process by that name. The
        ' test therefore needs a Unix system.
        File.Copy("/bin/sleep", sCallMain)
        ' Several rounds, since one killed without a wait has often exited already.
        For i As Integer = 1 To 8
            Dim pRunning As Process = Process.Start(sCallMain, "60")
            Threading.Thread.Sleep(100)

            Update_M.KillApp("CallMain")

            ' Checked at once, with no wait, so the round passes only if KillApp returns after the
            ' process has exited.
            Assert.True(pRunning.HasExited)
        Next
    End Sub

    <Fact>
    Public Sub ServiceDownShowsLoginError()
        ' Nothing listens on port 1, so the connection fails before any SOAP call is made.
        Assert.Contains("登陆升级服务器发生错误!!", CheckForUpdate("AppsNewer", "localhost:1"))
    End Sub

    <Fact>
    Public Sub EntryLeavingItsFolderIsRefused()
        ' The entry's path climbs out of the folder it would be unpacked into.
        service.AddPackage("AppsEscape", "[VerTools][9.9.9].Rar", New Dictionary(Of String, Byte()) From {{"../escaped.txt", {1}}})

        Dim sLog As String = CheckForUpdate("AppsEscape")

        Assert.Contains("升级包中的文件路径无效", sLog)
        Assert.False(File.Exists(Update_M.sDownloadPath & "\escaped.txt"))
    End Sub
End Class
