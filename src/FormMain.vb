' Collects the search options from the window's fields and lists the files below each chosen
' folder with one of two scanners. It reads each file's name, size, creation time and MD5
' checksum, then groups equal files and shows every member of a group of two or more as a row in
' the result tree. All of this happens in one pass on the Find click. o_OptionsParameter is filled
' first and the rest of the handler reads it back, so the scan, the grouping key and the summary
' line all use one set of options.
Imports System.IO
''' <summary>The main window: takes the folders and the options, finds the duplicate files and shows them, each group on its colour.</summary>
Public Class FormMain
    Inherits Form
    ''' <summary>
    ''' The fields are Friend; the tests reach them to fill in options and press Find.
    ''' </summary>
    Friend TextFolders As New TextBox With {.Width = 300}
    Friend TextIncludedFileExts As New TextBox
    Friend TextExcludedFileExts As New TextBox
    Friend TextSkipFolders As New TextBox
    Friend CheckIgnoreSystemFile As New CheckBox With {.Text = "Ignore system files", .AutoSize = True}
    Friend CheckIgnoreReadOnlyFile As New CheckBox With {.Text = "Ignore read-only files", .AutoSize = True}
    Friend CheckIgnoreHiddenFile As New CheckBox With {.Text = "Ignore hidden files", .AutoSize = True}
    Friend CheckEnableSizeGreaterEqual As New CheckBox With {.Text = "Size >= bytes", .AutoSize = True}
    ''' <summary>
    ''' A maximum of Long.MaxValue keeps any entered size convertible to Long at the Find click, and
    ''' the minimum stays at its default of 0.
    ''' </summary>
    Friend NumericSizeGreaterEqualByte As New NumericUpDown With {.Maximum = Long.MaxValue}
    Friend CheckEnableSizeLessEqual As New CheckBox With {.Text = "Size <= bytes", .AutoSize = True}
    Friend NumericSizeLessEqualByte As New NumericUpDown With {.Maximum = Long.MaxValue}
    Friend CheckNotCompareFileName As New CheckBox With {.Text = "Don't compare names", .AutoSize = True}
    Friend CheckNotCompareFileDate As New CheckBox With {.Text = "Don't compare dates", .AutoSize = True}
    Friend WithEvents ButtonFind As New Button With {.Text = "Find"}
    Friend LabelTip As New Label With {.AutoSize = True}
    Friend AdvTreeResult As New DevComponents.AdvTree.AdvTree With {.Dock = DockStyle.Fill}

    ''' <summary>
    ''' Command-line arguments become the folder list, joined with the same ";" that Entries splits
    ''' on, so the arguments C:\a and D:\b fill the field with C:\a;D:\b.
    ''' </summary>
    <STAThread> Shared Sub Main(args As String())
        Dim form As New FormMain
        form.TextFolders.Text = String.Join(";", args)
        Application.Run(form)
    End Sub

    Sub New()
        Text = "Duplicate Files Finder"
        Size = New Size(1000, 600)
        Dim fields As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        fields.Controls.AddRange({Caption("Folders (;)"), TextFolders, Caption("Included exts (.png;...)"), TextIncludedFileExts,
            Caption("Excluded exts"), TextExcludedFileExts, Caption("Skip folders"), TextSkipFolders,
            CheckIgnoreSystemFile, CheckIgnoreReadOnlyFile, CheckIgnoreHiddenFile, CheckEnableSizeGreaterEqual, NumericSizeGreaterEqualByte,
            CheckEnableSizeLessEqual, NumericSizeLessEqualByte, CheckNotCompareFileName, CheckNotCompareFileDate, ButtonFind, LabelTip})
        ' The fill control goes in first because Windows Forms docks from the end of the
        ' collection: the top panel claims its strip before the tree fills what remains.
        Controls.AddRange({AdvTreeResult, fields})
    End Sub

    Private Shared Function Caption(text As String) As Label
        ' Anchored only to the left, a label in a flow panel is centred vertically beside the
        ' field that follows it.
        Return New Label With {.Text = text, .AutoSize = True, .Anchor = AnchorStyles.Left}
    End Function

    ''' <summary>The field's entries split on ";", or Nothing when it has none.</summary>
    Private Shared Function Entries(field As TextBox) As List(Of String)
        ' For the text " a ; ;b " the list is a, b, and a blank field gives Nothing rather than an
        ' empty list.
        Dim list = field.Text.Split(";"c).Select(Function(s) s.Trim).Where(Function(s) s <> "").ToList
        Return If(list.Count = 0, Nothing, list)
    End Function

    Private Sub ButtonFind_Click(sender As Object, e As EventArgs) Handles ButtonFind.Click
        ' Folders fall back to an empty list, so a blank field makes the loop below run zero
        ' times. The filter lists stay Nothing when blank.
        o_OptionsParameter = New Module_FindDuplicateFiles.OptionsParameter With {.SelectedDrivesOrFolder = If(Entries(TextFolders), New List(Of String)),
            .IncludedFileExts = Entries(TextIncludedFileExts), .ExcludedFileExts = Entries(TextExcludedFileExts), .SkipFolders = Entries(TextSkipFolders),
            .IgnoreSystemFile = CheckIgnoreSystemFile.Checked, .IgnoreReadOnlyFile = CheckIgnoreReadOnlyFile.Checked, .IgnoreHiddenFile = CheckIgnoreHiddenFile.Checked,
            .EnableSizeGreaterEqual = CheckEnableSizeGreaterEqual.Checked, .SizeGreaterEqualByte = NumericSizeGreaterEqualByte.Value,
            .EnableSizeLessEqual = CheckEnableSizeLessEqual.Checked, .SizeLessEqualByte = NumericSizeLessEqualByte.Value,
            .NotCompareFileName = CheckNotCompareFileName.Checked, .NotCompareFileDate = CheckNotCompareFileDate.Checked}
        Dim opt = o_OptionsParameter
        ' When a bound is unchecked, -1 is passed in its place, a value the up-down, with its
        ' minimum of 0, can never give.
        Dim greaterEqual As Long = If(opt.EnableSizeGreaterEqual, opt.SizeGreaterEqualByte, -1)
        Dim lessEqual As Long = If(opt.EnableSizeLessEqual, opt.SizeLessEqualByte, -1)
        Dim files As New List(Of DupFileInfo)
        For Each folder In opt.SelectedDrivesOrFolder
            Dim found As IEnumerable(Of String)
            ' The scanner is chosen by the volume named by the folder's first character: for
            ' D:\Photos that is drive D. An NTFS format goes to the volume reader, and any other
            ' format goes to the folder walk.
            If New DriveInfo(folder.Substring(0, 1)).DriveFormat = "NTFS" Then
                found = GetAllItemsFromDirectoryByNTFS(folder, IgnoreDirectory:=True, IgnoreSystem:=opt.IgnoreSystemFile, IgnoreHidden:=opt.IgnoreHiddenFile,
                    IgnoreReadonly:=opt.IgnoreReadOnlyFile, IncludedFileExts:=opt.IncludedFileExts, ExcludedFileExts:=opt.ExcludedFileExts,
                    SkipFolders:=If(opt.SkipFolders, New List(Of String)).Concat(listProtectedFolders).ToList,
                    SizeGreaterEqualByte:=greaterEqual, SizeLessEqualByte:=lessEqual, TipLabelName:=LabelTip).Select(Function(n) n.FullName)
            Else
                ' The skip entries must be lower case.
                found = GetAllFilesByScaningDirectory(folder, opt.IgnoreSystemFile, opt.IgnoreHiddenFile, opt.IgnoreReadOnlyFile,
                    opt.IncludedFileExts, opt.ExcludedFileExts, opt.SkipFolders?.ConvertAll(Function(x) x.ToLower), greaterEqual, lessEqual)
            End If
            For Each f In found.Select(Function(n) New FileInfo(n))
                ' Creation time is kept as text. The checksum of each file's contents becomes the
                ' first part of the grouping key below.
                files.Add(New DupFileInfo(f.Name, f.FullName, f.Extension, f.Length, f.CreationTime.ToString, GetMD5Checksum(f.FullName)))
            Next
        Next

        ' Key fields give the anonymous type value equality, so two files group only when MD5,
        ' size, name and time all match. A ticked option makes its field the same for every file,
        ' which removes it from the comparison. For example, a.txt and b.txt with one content but
        ' different creation times group only when dates are not compared.
        Dim groupProps As Func(Of DupFileInfo, Object) = Function(d) New With {Key d.MD5, Key d.Size,
            Key .Name = If(opt.NotCompareFileName, "", d.Name), Key .Time = If(opt.NotCompareFileDate, Nothing, CObj(d.CreationTime))}
        Dim repeated = GetAllRepeated(files, groupProps).ToList
        ' Rows from an earlier search are dropped first, so a search that finds nothing leaves the
        ' tree empty.
        AdvTreeResult.Nodes.Clear()
        For Each d In repeated
            Dim node As New DevComponents.AdvTree.Node
            ' The second cell holds the full path that the form test reads. The size shown is read
            ' again from the file as formatted text rather than taken from d.Size.
            For Each cellText In {d.Name, d.FullName, d.FileExt, GetFileSize(d.FullName), d.CreationTime.ToString, d.MD5}
                node.Cells.Add(New DevComponents.AdvTree.Cell(cellText))
            Next
            AdvTreeResult.Nodes.Add(node)
        Next
        PaintAdvTreeGroupBgColor(AdvTreeResult)
        ' Adding nodes does not itself repaint the tree, so a repaint is requested here.
        AdvTreeResult.Invalidate()
        ' The count covers every copy, while the size sums only the copies beyond the first of
        ' each group: three 1 GB copies of one file report 3 files and 2 GB.
        LabelTip.Text = String.Format("{0} duplicate files found, {1} GB in extra copies", repeated.Count,
            ByteToGB(GetMoreThanOnceRepeated(files, groupProps).Sum(Function(d) d.Size)))
    End Sub
End Class
