Imports System.IO

Public Class VerToolsTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test has its own root, which Dispose
    ''' removes.
    ''' </summary>
    Private ReadOnly sRoot As String = Path.Combine(Path.GetTempPath(), "VerToolsTests" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(sRoot)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(sRoot, True)
    End Sub

    Private Shared Function VerTab(ParamArray rows()() As String) As DataTable
        Dim dt As DataTable = Update_M.createVerTab()
        For Each r() As String In rows
            dt.Rows.Add(r(0), r(1), "", "", "")
        Next
        ' AcceptChanges leaves every row Unchanged before the code under test edits the table.
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>Lays empty packages under sRoot\server\sMode; setup.ini holds the given lines, then an all-day window.</summary>
    Private Function Folder(ByVal sMode As String, ByVal sSetup As String, ParamArray sFiles() As String) As String
        Dim sDir As String = Path.Combine(sRoot, "server", sMode)
        Directory.CreateDirectory(sDir)
        ' When sSetup holds its own T1 and T2, the file has two pairs and the given pair comes
        ' first. The first InlineData expects that pair to decide.
        File.WriteAllText(Path.Combine(sDir, "setup.ini"), "[Update]" & vbCrLf & sSetup & vbCrLf & "T1=00:00:00" & vbCrLf & "T2=23:59:59")
        For Each f As String In sFiles
            File.WriteAllText(Path.Combine(sDir, f), "")
        Next
        Return sDir
    End Function

    Private Shared Function Rows(ByVal dt As DataTable) As String()
        ' Each row becomes mode, oldfile, newfile and op joined by spaces, then the rows are
        ' sorted so their order doesn't matter. An empty field leaves a double or trailing space.
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r("mode"), r("oldfile"), r("newfile"), r("op"))).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub CheckUpdateMarksNewerNewAndDeletedPackagesAndDropsTheRest()
        Dim sShop As String = Folder("Shop", "", "[Up][2.40.1096].Rar", "[Up][2.40.1103].Rar", "[Pos][1.0.1].Rar", "[Same][3.0].Rar", "[Big][1.8].Rar", "[Big][1.9].Rar", "[Big][1.10].Rar")
        Dim dt As DataTable = VerTab({"Shop", "[Up][2.40.1096].Rar"}, {"Shop", "[Same][3.0].Rar"}, {"Shop", "[Gone][1.0].Rar"}, {"Old", "[Tool][1.0].Rar"}, {"Shop", "[Big][1.8].Rar"})

        VerTools.CheckUpdate(dt, sRoot & "\server", "0000", "SC")

        ' Worked through: Up at 1096 on the client against 1103 on the server gets newfile with an
        ' empty op. Pos, found only on the server, comes in as NEW under both names. Same, at an
        ' equal version, is dropped. Gone and the whole Old mode, absent on the server, become
        ' DEL. Big picks 1.10 over 1.9, so versions are compared part by part as numbers, not as
        ' text.
        Assert.Equal({"Old [Tool][1.0].Rar  DEL",
                      "Shop [Big][1.8].Rar [Big][1.10].Rar ",
                      "Shop [Gone][1.0].Rar  DEL",
                      "Shop [Pos][1.0.1].Rar [Pos][1.0.1].Rar NEW",
                      "Shop [Up][2.40.1096].Rar [Up][2.40.1103].Rar "}, Rows(dt))
        Dim sDay As String = Format(DateTime.Now, "yyyyMMdd")
        ' The check writes its log and UpdateLog.Ini into the mode folder itself.
        Assert.Contains("需要升级", File.ReadAllText(sShop & "\Log\" & sDay & "\" & sDay & ".Log"))
        Assert.Contains("现在 [Up][2.40.1103].Rar", File.ReadAllText(sShop & "\UpdateLog.Ini"))
    End Sub

    <Fact>
    Public Sub GetLocalVerFileListsPackagesOneFolderDownWithTheFolderAsMode()
        Folder("Shop", "", "[Up][1.0].RAR", "notes.txt")
        File.WriteAllText(sRoot & "\server\[Top][1.0].Rar", "")
        Dim dt As DataTable = VerTab()

        VerTools.GetLocalVerFile(dt, sRoot & "\server")

        ' The top-level package and notes.txt are left out, and the upper-case .RAR is taken.
        Assert.Equal({"Shop [Up][1.0].RAR  "}, Rows(dt))
    End Sub

    ''' <summary>The folder's setup.ini decides: the time window, then BM for the scheme, MD for the store.</summary>
    <Theory>
    <InlineData("T1=00:00:00" & vbCrLf & "T2=00:00:01", False)>
    <InlineData("BM=ALL" & vbCrLf & "MD=ALL", True)>
    <InlineData("BM=XX,sc", True)>
    <InlineData("BM=XX,YY", False)>
    <InlineData("MD=0100,0150", True)>
    <InlineData("MD=100-199", True)>
    <InlineData("MD=200-299,300", False)>
    Public Sub CheckUpdateAdmitsAFolderOnlyWithinItsSetup(ByVal sSetup As String, ByVal bAdmitted As Boolean)
        Folder("Shop", sSetup, "[Up][1.0].Rar")
        Dim dt As DataTable = VerTab()

        ' Worked with 0150 and SC as arguments: BM=XX,sc matches SC regardless of case, and
        ' MD=100-199 admits 0150 as a number within the range. MD=200-299,300 covers neither.
        VerTools.CheckUpdate(dt, sRoot & "\server", "0150", "SC")

        Assert.Equal(If(bAdmitted, 1, 0), dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub IniKeysAreAppendedInsertedBeforeTheNextHeaderAndReplacedInPlace()
        Dim sIni As String = sRoot & "\a.ini"
        Assert.False(VerTools.CheckSection(sIni, "A"))
        ' This file must come through the rewrites of a.ini below untouched.
        File.WriteAllText("/__Ini__.txt", "another rewrite's copy")

        VerTools.WiniMb(sIni, "A", "k1", "1")
        VerTools.WiniMb(sIni, "B", "k1", "2")
        VerTools.WiniMb(sIni, "A", "k2", "3")
        ' Worked through: k2 of A goes in before the [B] header, and the second k1 of A replaces
        ' the first where it stands.
        VerTools.WiniMb(sIni, "A", "k1", "4")

        ' TrimStart drops a byte order mark that the written file may begin with.
        Assert.Equal({"[A]", "k1=4", "k2=3", "[B]", "k1=2"}, File.ReadAllLines(sIni).Select(Function(l) l.TrimStart(ChrW(&HFEFF))).ToArray())
        ' Section and key are found regardless of case.
        Assert.Equal("3", VerTools.RiniMb(sIni, "a", "K2"))
        Assert.Equal("none", VerTools.RiniMb(sIni, "C", "k1", "none"))
        Assert.True(VerTools.CheckSection(sIni, "B"))
        Assert.True(New VerTools().CheckKey(sIni, "B", "k1"))
        Assert.False(New VerTools().CheckKey(sIni, "B", "k2"))
        Assert.Equal("another rewrite's copy", File.ReadAllText("/__Ini__.txt"))
        File.Delete("/__Ini__.txt")
    End Sub

    <Fact>
    Public Sub LogsAreWrittenUnderTheDaysFolder()
        Dim sDay As String = Format(DateTime.Now, "yyyyMMdd")
        Dim sMark As String = Guid.NewGuid().ToString()

        ' WriteFileLocalPath logs under the given folder and WriteFile under the program's base
        ' directory, both in Log\yyyyMMdd\yyyyMMdd.Log.
        VerTools.WriteFileLocalPath(sRoot, sMark)
        VerTools.WriteFile(sMark)

        Assert.Contains(sMark, File.ReadAllText(sRoot & "\Log\" & sDay & "\" & sDay & ".Log"))
        Assert.Contains(sMark, File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "Log\" & sDay & "\" & sDay & ".Log"))
    End Sub

    <Fact>
    Public Sub TextHelpersSplitCountAndQuote()
        Dim v As New VerTools()
        Assert.Equal("b", VerTools.getstring("a=b=c", 2, "=", "V"))
        ' A field number past the last field gives the last field.
        Assert.Equal("c", VerTools.getstring("a=b=c", 9, "=", "V"))
        ' In mode N an empty field reads as 0.
        Assert.Equal("0", VerTools.getstring("a==c", 2, "=", "N"))
        Assert.Equal(3, VerTools.getall("a=b=c", "="))
        ' An empty string counts as having no fields.
        Assert.Equal(0, VerTools.getall("", "="))
        Assert.Equal(5, VerTools.GetTime("a=b=c", "=", 2))
        Assert.Equal(2, v.GetAllPart("[Up][2.40.1096].Rar", "[", "]"))
        Assert.Equal("2.40.1096", VerTools.GetPartnew("[Up][2.40.1096].Rar", 2, "[", "]", ""))
        Assert.Equal("-", VerTools.GetPartnew("Up.Rar", 1, "[", "]", "-"))
        ' CsV drops the embedded quote and wraps the rest in single quotes.
        Assert.Equal("'ab'", v.CsV("a'b"))
        Assert.Equal("", v.CVT(DBNull.Value))
        Assert.Equal(0, v.CNT("x"))
        ' GetAppPath is the base directory without its trailing slash.
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c), v.GetAppPath())
    End Sub
End Class
