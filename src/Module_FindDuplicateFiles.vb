' Gathers candidate files for a duplicate-file search and colors the result tree by group. There
' are two ways to collect files. GetAllItemsFromDirectoryByNTFS reads every node of an NTFS volume
' through NtfsReader, then narrows the list by folder, attributes, extension, skipped folders and
' size. GetAllFilesByScaningDirectory walks folders recursively and filters the collected paths
' afterwards. The grouping helpers return the repeated items for a key, and
' PaintAdvTreeGroupBgColor alternates the module colors bk1 and bk2 across groups of visible tree
' rows.
Imports System.IO, System.IO.Filesystem.Ntfs, Microsoft.VisualBasic.FileIO
Imports W10MPCL.MyClsRegex
Imports W10MPCL.MathClass
Module Module_FindDuplicateFiles
    Public bk1 As Color = Color.LightCyan
    Public bk2 As Color = Color.Wheat
    ''' <summary>List All Proteted Folders of Windows , For scanning files, we need to exclude these file to avoid error : Access Denial</summary>
    Public listProtectedFolders As New List(Of String)
    Public o_OptionsParameter As OptionsParameter = Nothing
    ''' <summary>
    ''' One file's details for comparison. The constructor turns the creation-time text into a Date
    ''' with CDate, which throws when the text cannot be read as a date.
    ''' </summary>
    Public Class DupFileInfo
        Sub New(Name As String, FullName As String, FileExt As String, Size As Long, CreationTime As String, MD5 As String)
            _Name = Name
            _FullName = FullName
            _FileExt = FileExt
            _Size = Size
            _CreationTime = CDate(CreationTime)
            _MD5 = MD5
        End Sub
        Public Property Name As String
        Public Property FullName As String
        Public Property FileExt As String
        Public Property Size As Long
        Public Property CreationTime As Date
        Public Property MD5 As String
    End Class
    ''' <summary>
    ''' Groups by the key and skips the first member of each group, so only the extra copies come
    ''' back. For keys A, A, A, B it returns the second and third A.
    ''' </summary>
    Public Function GetMoreThanOnceRepeated(Of T As Class)(extList As IEnumerable(Of T), groupProps As Func(Of T, Object)) As IEnumerable(Of T)
        Return extList.GroupBy(groupProps).SelectMany(Function(z) z.Skip(1))
    End Function
    ''' <summary>
    ''' Returns every member of each group that has more than one item. For keys A, A, A, B it
    ''' returns all three A items and no B.
    ''' </summary>
    Public Function GetAllRepeated(Of T As Class)(extList As IEnumerable(Of T), groupProps As Func(Of T, Object)) As IEnumerable(Of T)
        Return extList.GroupBy(groupProps).Where(Function(z) z.Count > 1).SelectMany(Function(z) z)
    End Function
    ''' <summary>
    ''' The scan reads the whole volume's file table in one pass, and every filter below is then
    ''' applied in memory over that list. TipLabelName is late-bound: any object with a Text
    ''' property works. DoEvents lets the label repaint before the long read starts.
    ''' </summary>
    Public Function GetAllItemsFromDirectoryByNTFS(ScannedDir As String, Optional IgnoreUnusual As Boolean = True, Optional IgnoreDirectory As Boolean = False, Optional IgnoreArchive As Boolean = False, Optional IgnoreSystem As Boolean = False, Optional IgnoreHidden As Boolean = False, Optional IgnoreReadonly As Boolean = False, Optional IncludedFileExts As List(Of String) = Nothing, Optional ExcludedFileExts As List(Of String) = Nothing, Optional SkipFolders As List(Of String) = Nothing, Optional SizeGreaterEqualByte As Long = -1, Optional SizeLessEqualByte As Long = -1, Optional TipLabelName As Object = Nothing) As List(Of INode)
        If TipLabelName IsNot Nothing Then
            TipLabelName.Text = ScannedDir
            Application.DoEvents()
        End If
        Dim result As List(Of INode)
        ' Only the first character of the path is used, so the path must start with a drive
        ' letter. For example, "D:\Photos" reads volume "D".
        Dim driveLetter As String = ScannedDir.Substring(0, 1)
        Dim driveInfo As New DriveInfo(driveLetter)
        result = (New NtfsReader(driveInfo, RetrieveMode.StandardInformations Or RetrieveMode.FileName Or RetrieveMode.Streams)).GetNodes(driveInfo.Name)


        If ScannedDir.Length > 3 Then
            ' For a path longer than a drive root such as "C:\", keep only nodes whose lowered
            ' full path contains the lowered folder path and a separator, and drop the folder's own
            ' node. A root keeps the whole volume.
            result = result.Where(Function(n) n.FullName.ToLower.Contains(ScannedDir.ToLower.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar) And n.FullName.ToLower <> ScannedDir.ToLower).ToList
        End If

        ' Drops each node for which ContainNumber reports true on the text form of its attribute
        ' flags.
        If IgnoreUnusual = True Then result = result.Where(Function(n) ContainNumber(n.Attributes.ToString) = False).ToList
        ' The attribute filters test substrings of the flag text. For example, "Archive, Hidden"
        ' contains "Hidden", so that node is removed when IgnoreHidden is set.
        If IgnoreDirectory = True Then result = result.Where(Function(n) n.Attributes.ToString.Contains(Attributes.Directory.ToString) = False).ToList
        If IgnoreArchive = True Then result = result.Where(Function(n) n.Attributes.ToString.Contains(Attributes.Archive.ToString) = False).ToList
        If IgnoreSystem = True Then result = result.Where(Function(n) n.Attributes.ToString.Contains(Attributes.System.ToString) = False).ToList
        If IgnoreHidden = True Then result = result.Where(Function(n) n.Attributes.ToString.Contains(Attributes.Hidden.ToString) = False).ToList
        If IgnoreReadonly = True Then result = result.Where(Function(n) n.Attributes.ToString.Contains(Attributes.ReadOnly.ToString) = False).ToList

        If IncludedFileExts IsNot Nothing Then
            ' Path.GetExtension keeps the leading dot, so entries must look like ".jpg". A file
            ' with no extension yields "" and never matches.
            IncludedFileExts = IncludedFileExts.ConvertAll(Function(n) n.ToLower)
            result = result.Where(Function(n) IncludedFileExts.Contains(Path.GetExtension(n.Name).ToLower)).ToList
        End If

        If ExcludedFileExts IsNot Nothing Then
            ExcludedFileExts = ExcludedFileExts.ConvertAll(Function(n) n.ToLower)
            result = result.Where(Function(n) ExcludedFileExts.Contains(Path.GetExtension(n.Name).ToLower) = False).ToList
        End If

        '·····Skip_User  
        If SkipFolders IsNot Nothing Then
            SkipFolders = SkipFolders.ConvertAll(Function(n) n.ToLower)
            ' A skip entry matches anywhere in the lowered full path. An entry "temp" therefore
            ' also removes files under "c:\temporary\".
            result = result.Where(Function(n) SkipFolders.Any(Function(m) n.FullName.ToLower.Contains(m)) = False).ToList
        End If

        ' Both bounds are inclusive, and -1 turns a bound off. For example, with 100 and 200,
        ' sizes 100 through 200 are kept.
        If SizeGreaterEqualByte <> -1 Then result = result.Where(Function(n) n.Size > SizeGreaterEqualByte Or n.Size = SizeGreaterEqualByte).ToList
        If SizeLessEqualByte <> -1 Then result = result.Where(Function(n) n.Size < SizeLessEqualByte Or n.Size = SizeLessEqualByte).ToList

        Return result
    End Function
    ''' <summary>
    ''' The recursion gathers paths with only the extension and skip-folder settings. The attribute,
    ''' exclusion and size filters run once, on the whole list, in the outermost call, because the
    ''' child calls pass their defaults.
    ''' </summary>
    Public Function GetAllFilesByScaningDirectory(ScannedDir As String, Optional IgnoreSystem As Boolean = False, Optional IgnoreHidden As Boolean = False, Optional IgnoreReadonly As Boolean = False, Optional IncludedFileExts As List(Of String) = Nothing, Optional ExcludedFileExts As List(Of String) = Nothing, Optional SkipFolders As List(Of String) = Nothing, Optional SizeGreaterEqualByte As Long = -1, Optional SizeLessEqualByte As Long = -1) As List(Of String)
        Dim AllFiles As New List(Of String)
        ' The skip entries are not lowered here, unlike in the NTFS scan, so they only match when
        ' already in lowercase. Adding "\" to the folder lets an entry such as "\temp\" match the
        ' folder itself.
        If SkipFolders Is Nothing OrElse (SkipFolders IsNot Nothing AndAlso
            SkipFolders.Any(Function(n) (ScannedDir & "\").ToLower.Contains(n)) = False) Then
            ' Stays empty if GetFiles throws before GetDirectories runs. A folder that cannot be
            ' read therefore contributes no files and no subfolders.
            Dim allFolders As String() = {}
            Try
                '•••••• List all files in current folder 
                If IncludedFileExts IsNot Nothing Then
                    ' Each extension becomes a wildcard pattern, so ".png" is searched as "*.png".
                    AllFiles.AddRange(FileIO.FileSystem.GetFiles(ScannedDir, FileIO.SearchOption.SearchTopLevelOnly, IncludedFileExts.ConvertAll(Function(n) "*" & n).ToArray))
                Else
                    AllFiles.AddRange(FileIO.FileSystem.GetFiles(ScannedDir, FileIO.SearchOption.SearchTopLevelOnly))
                End If

                '•••••• List subFolders/SubDirs 
                allFolders = Directory.GetDirectories(ScannedDir)

            Catch ex As Exception
            End Try
            '•••••• Loop in All subFolders/SubDirs 
            For Each sf In allFolders
                ' A subfolder that fails, for example with access denied, is silently left out
                ' while the remaining ones are still walked.
                Try
                    If SkipFolders Is Nothing OrElse
                        SkipFolders.Any(Function(n) (ScannedDir & "\").ToLower.Contains(n)) = False Then
                        ' Only IncludedFileExts and SkipFolders are passed down, so deeper levels
                        ' filter by nothing else.
                        AllFiles.AddRange(GetAllFilesByScaningDirectory(sf, , , , IncludedFileExts, , SkipFolders))
                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        If IgnoreSystem = True Then AllFiles = AllFiles.Where(Function(f) NotSystemFile(f)).ToList
        If IgnoreHidden = True Then AllFiles = AllFiles.Where(Function(f) NotHiddenFile(f)).ToList
        If IgnoreReadonly = True Then AllFiles = AllFiles.Where(Function(f) NotReadonlyFile(f)).ToList

        If ExcludedFileExts IsNot Nothing Then
            ExcludedFileExts = ExcludedFileExts.ConvertAll(Function(n) n.ToLower)
            AllFiles = AllFiles.Where(Function(n) ExcludedFileExts.Contains(Path.GetExtension(n).ToLower) = False).ToList
        End If

        ' Each bound opens the file's size through a new FileInfo per comparison. Both bounds are
        ' inclusive.
        If SizeGreaterEqualByte <> -1 Then AllFiles = AllFiles.Where(Function(n) New FileInfo(n).Length > SizeGreaterEqualByte Or New FileInfo(n).Length = SizeGreaterEqualByte).ToList
        If SizeLessEqualByte <> -1 Then AllFiles = AllFiles.Where(Function(n) New FileInfo(n).Length < SizeLessEqualByte Or New FileInfo(n).Length = SizeLessEqualByte).ToList

        Return AllFiles
    End Function
    ''' <summary>
    ''' Returns False when the attributes cannot be read, so the filter also drops files that are
    ''' missing or unreadable.
    ''' </summary>
    Private Function NotSystemFile(FileFullPath As String) As Boolean
        Try
            Return (File.GetAttributes(FileFullPath) And FileAttributes.System) <> FileAttributes.System
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Function NotReadonlyFile(FileFullPath As String) As Boolean
        Try
            Return (File.GetAttributes(FileFullPath) And FileAttributes.ReadOnly) <> FileAttributes.ReadOnly
        Catch ex As Exception
        End Try
        Return False
    End Function
    Private Function NotHiddenFile(FileFullPath As String) As Boolean
        Try
            Return (File.GetAttributes(FileFullPath) And FileAttributes.Hidden) <> FileAttributes.Hidden
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Groups visible top-level nodes by the text in cell 5, in order of first appearance. Each
    ''' group gets one background color, alternating between groups. Assuming IsEven reports true
    ''' for even indexes, group 0 gets bk2, group 1 gets bk1 and group 2 gets bk2 again.
    ''' </summary>
    Public Sub PaintAdvTreeGroupBgColor(AdvTreeName As DevComponents.AdvTree.AdvTree)
        Dim visibleNodes As IEnumerable(Of DevComponents.AdvTree.Node) = AdvTreeName.Nodes.Cast(Of DevComponents.AdvTree.Node).Where(Function(f) f.Visible)
        Dim groups As IEnumerable(Of System.Linq.IGrouping(Of String, DevComponents.AdvTree.Node)) = visibleNodes.GroupBy(Function(n) n.Cells(5).Text)
        Dim nonEmptyGroups As IEnumerable(Of System.Linq.IGrouping(Of String, DevComponents.AdvTree.Node)) = groups.Where(Function(n) n.Count > 0)

        Dim groupIndex As Integer = 0
        For Each group In nonEmptyGroups
            Dim bkc As Color
            If IsEven(groupIndex) = False Then
                bkc = bk1
            Else
                bkc = bk2
            End If
            For Each node In group
                If node.Visible = True Then
                    ' A node may have no style yet, so one is created before its back color is
                    ' set.
                    If node.Style Is Nothing Then node.Style = New DevComponents.DotNetBar.ElementStyle
                    node.Style.BackColor = bkc
                End If
            Next
            groupIndex += 1
        Next
    End Sub
    ''' <summary>
    ''' Scan settings in one value. Because this is a structure, assigning it copies every field,
    ''' although the lists inside are still shared references. The size values are paired with the
    ''' Enable flags that switch each bound on.
    ''' </summary>
    Public Structure OptionsParameter
        Public SelectedDrivesOrFolder As List(Of String)
        ''' <summary>Ex: ".png" ".bmp" ".jpg" ".jpeg" ".tiff"</summary>
        Public IncludedFileExts As List(Of String)
        ''' <summary>Ex: ".png" ".bmp" ".jpg" ".jpeg" ".tiff"</summary>
        Public ExcludedFileExts As List(Of String)
        Public SkipFolders As List(Of String)
        Public IgnoreSystemFile As Boolean
        Public IgnoreReadOnlyFile As Boolean
        Public IgnoreHiddenFile As Boolean
        Public EnableSizeGreaterEqual As Boolean
        Public EnableSizeLessEqual As Boolean
        Public SizeGreaterEqualByte As Long
        Public SizeLessEqualByte As Long
        Public NotCompareFileName As Boolean
        Public NotCompareFileDate As Boolean
    End Structure
End Module
