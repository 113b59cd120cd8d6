' Tests the scanning, grouping, colouring and file-fact helpers directly on small files written
' under a fresh temporary folder. The two scans are each called once with no filters or loose ones
' and once with strict filters. Each case is worked out from file sizes and names chosen so that
' each filter drops one known file.
Imports DevComponents.AdvTree

Public Class ModuleTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder; the tests that
    ''' write files delete it in Finally.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)

    ''' <summary>Writes a file of the given length below the test's folder, making its folders.</summary>
    Private Function Write(relativePath As String, length As Integer) As String
        Dim fullPath = Path.Combine(root, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(fullPath))
        File.WriteAllText(fullPath, New String("x"c, length))
        Return fullPath
    End Function

    Private Shared Function Names(paths As IEnumerable(Of String)) As IEnumerable(Of String)
        ' Ordinal sorting makes the expected order fixed whatever order a scan returns.
        Return paths.Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal)
    End Function

    <Fact>
    Public Sub WalkingScanFindsFilesBelowAndFiltersThem()
        Write("a.txt", 3)
        Write("sub/b.txt", 4)
        Write("sub/c.DAT", 3)
        Write(".hidden.txt", 5)
        File.SetAttributes(Write("ro.txt", 2), FileAttributes.ReadOnly)
        Write("SkipMe/d.txt", 3)
        Try
            ' a.txt and b.txt remain. The test expects .hidden.txt to drop as hidden, ro.txt as
            ' read-only, c.DAT through the lower-case ".dat" and d.txt through the lower-case
            ' "skipme".
            Assert.Equal({"a.txt", "b.txt"}, Names(GetAllFilesByScaningDirectory(root, IgnoreHidden:=True, IgnoreReadonly:=True,
                ExcludedFileExts:=New List(Of String) From {".dat"}, SkipFolders:=New List(Of String) From {"skipme"})))
            ' Only .txt files of 3 to 4 bytes pass: a.txt (3), b.txt (4) and d.txt (3).
            ' .hidden.txt (5) and ro.txt (2) fail on size, and c.DAT fails on extension.
            Assert.Equal({"a.txt", "b.txt", "d.txt"}, Names(GetAllFilesByScaningDirectory(root, IncludedFileExts:=New List(Of String) From {".txt"},
                SizeGreaterEqualByte:=3, SizeLessEqualByte:=4)))
            ' A missing folder is expected to give an empty result rather than an exception.
            Assert.Empty(GetAllFilesByScaningDirectory(Path.Combine(root, "missing")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub VolumeScanKeepsTheNodesBelowTheFolderAndFiltersThem()
        Write("in/a.txt", 3)
        Write("in/big.txt", 5)
        Write("in/c.dat", 3)
        Write("in/sub.txt/b.txt", 3)
        Write("in2/e.txt", 3)
        Try
            ' With no filters, folders come back alongside files: in, in2 and sub.txt appear among
            ' the names.
            Assert.Equal({"a.txt", "b.txt", "big.txt", "c.dat", "e.txt", "in", "in2", "sub.txt"}, Names(GetAllItemsFromDirectoryByNTFS(root).Select(Function(n) n.FullName)))
            ' Rooted at "in", the test expects ".TXT" to match lower-case names. big.txt (5 bytes)
            ' fails the size limit, c.dat fails on extension, and the folder sub.txt is dropped
            ' despite its name. e.txt lies outside the root.
            Assert.Equal({"a.txt", "b.txt"}, Names(GetAllItemsFromDirectoryByNTFS(Path.Combine(root, "in"), IgnoreDirectory:=True,
                IncludedFileExts:=New List(Of String) From {".TXT"}, SizeLessEqualByte:=3).Select(Function(n) n.FullName)))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub RepeatedKeepsGroupsOfTwoOrMore()
        Dim files = {"A", "B", "A", "A"}.Select(Function(md5, i) New DupFileInfo("f" & i, "f" & i, ".txt", 1, "2020-01-01", md5)).ToList
        Dim groupProps As Func(Of DupFileInfo, Object) = Function(d) d.MD5
        ' MD5 A occurs three times, so all of f0, f2 and f3 count as repeated. The "more than
        ' once" list leaves out the first of the group, which gives f2 and f3.
        Assert.Equal({"f0", "f2", "f3"}, GetAllRepeated(files, groupProps).Select(Function(d) d.Name))
        Assert.Equal({"f2", "f3"}, GetMoreThanOnceRepeated(files, groupProps).Select(Function(d) d.Name))
    End Sub

    <Fact>
    Public Sub GroupsTakeTheTwoColoursInTurn()
        Dim tree As New AdvTree
        For Each md5 In {"H", "X", "Y", "X", "Z"}
            Dim node As New Node With {.Visible = md5 <> "H"}
            For Each cellText In {"name", "full name", ".txt", "1", "2020-01-01", md5}
                node.Cells.Add(New Cell(cellText))
            Next
            tree.Nodes.Add(node)
        Next
        PaintAdvTreeGroupBgColor(tree)
        Assert.Null(tree.Nodes(0).Style)
        ' The hidden first node gets no style. X, Y and Z, differing only in the last cell, take
        ' Wheat, LightCyan and Wheat in turn, and the second X shares the first X's Wheat.
        Assert.Equal({Color.Wheat, Color.LightCyan, Color.Wheat, Color.Wheat}, tree.Nodes.Skip(1).Select(Function(n) n.Style.BackColor))
    End Sub

    <Fact>
    Public Sub FileFactsAreReadFromTheFile()
        Try
            Assert.Equal("0", GetFileSize(Write("empty", 0)))
            Assert.Equal("1,234,567", GetFileSize(Write("large", 1234567)))
            ' 1610612736 bytes is 1.5 times 1073741824, so it shows as 1.5.
            Assert.Equal("1.5", ByteToGB(1610612736))
            Dim hello = Write("hello", 0)
            File.WriteAllText(hello, "hello")
            Assert.Equal("5D41402ABC4B2A76B9719D911017C592", GetMD5Checksum(hello))
            ' A missing file yields an empty checksum rather than an exception.
            Assert.Equal("", GetMD5Checksum(Path.Combine(root, "missing")))
            Assert.False(IsReadOnlyFile(hello))
            Assert.False(IsSysFile(hello))
            File.SetAttributes(hello, FileAttributes.ReadOnly)
            Assert.True(IsReadOnlyFile(hello))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub
End Class
