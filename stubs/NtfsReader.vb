' Stand-in for the NtfsReader library, which reads a volume's NTFS master file table from its raw
' device: that needs Windows and administrator rights, so this one walks the folders through
' System.IO instead, with only the members that the program calls.
Namespace System.IO.Filesystem.Ntfs
    <Flags> Public Enum RetrieveMode
        StandardInformations = 1
        FileName = 2
        Streams = 4
    End Enum
    ''' <summary>Windows' file attribute names and values, as System.IO.FileAttributes has them.</summary>
    <Flags> Public Enum Attributes
        [ReadOnly] = 1
        Hidden = 2
        System = 4
        Directory = 16
        Archive = 32
        Device = 64
        Normal = 128
        Temporary = 256
        SparseFile = 512
        ReparsePoint = 1024
        Compressed = 2048
        Offline = 4096
        NotContentIndexed = 8192
        Encrypted = 16384
        IntegrityStream = 32768
        NoScrubData = 131072
    End Enum
    Public Interface INode
        ReadOnly Property Name As String
        ReadOnly Property FullName As String
        ReadOnly Property Attributes As Attributes
        ReadOnly Property Size As Long
    End Interface
    Public Class NtfsReader
        Sub New(drive As DriveInfo, mode As RetrieveMode)
        End Sub
        ''' <summary>Every file and folder below rootPath, not into symbolic links, skipping a folder it may not read.</summary>
        Public Function GetNodes(rootPath As String) As List(Of INode)
            Dim nodes As New List(Of INode)
            AddNodes(New DirectoryInfo(rootPath), nodes)
            Return nodes
        End Function
        Private Sub AddNodes(folder As DirectoryInfo, nodes As List(Of INode))
            Dim entries As FileSystemInfo()
            Try
                entries = folder.GetFileSystemInfos()
            Catch ex As Exception
                Return
            End Try
            For Each entry In entries
                ' An entry gone since its folder was listed, such as a process's under /proc, is skipped.
                Try
                    nodes.Add(New Node(entry))
                    If TypeOf entry Is DirectoryInfo AndAlso (entry.Attributes And FileAttributes.ReparsePoint) = 0 Then AddNodes(entry, nodes)
                Catch ex As IOException
                End Try
            Next
        End Sub
        Private Class Node
            Implements INode
            Sub New(entry As FileSystemInfo)
                Name = entry.Name
                FullName = entry.FullName
                Attributes = entry.Attributes
                If TypeOf entry Is FileInfo Then Size = CType(entry, FileInfo).Length
            End Sub
            Public ReadOnly Property Name As String Implements INode.Name
            Public ReadOnly Property FullName As String Implements INode.FullName
            Public ReadOnly Property Attributes As Attributes Implements INode.Attributes
            Public ReadOnly Property Size As Long Implements INode.Size
        End Class
    End Class
End Namespace
