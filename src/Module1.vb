' Reads file size and attributes through a shared FileInfo field, formats byte counts, and builds
' an MD5 hex digest of a file's contents. It also holds one module-wide options instance with
' scan, filter, delete and comparison settings. Each file helper replaces ObjFI before reading it,
' so the field only holds the last path inspected.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Module Module1

    Private ObjFI As FileInfo

    Public Function GetFileSize(ByVal FilePath As String) As String
        ObjFI = New FileInfo(FilePath)
        ' Groups thousands, so 1234567 becomes "1,234,567", and zero still prints "0".
        Return Format(ObjFI.Length, "###,###,##0")
    End Function
    Public Function IsSysFile(ByVal FilePath As String) As Boolean
        ObjFI = New FileInfo(FilePath)
        ' Attributes.ToString lists combined flag names such as "ReadOnly, System", so a lowercase
        ' substring test finds one flag among several.
        If InStr(ObjFI.Attributes.ToString.ToLower, "system") > 0 Then Return True

        Return False
    End Function
    Public Function IsReadOnlyFile(ByVal FilePath As String) As Boolean
        ObjFI = New FileInfo(FilePath)

        If InStr(ObjFI.Attributes.ToString.ToLower, "readonly") > 0 Then Return True

        Return False
    End Function
    Public Function ByteToGB(ByVal lngByte As Long) As String
        ' Dividing by 1024 three times turns 1610612736 bytes into "1.5".
        ByteToGB = Format(lngByte / 1024 / 1024 / 1024, "###,###,##0.0")
    End Function
    Public Function GetMD5Checksum(ByVal filePath As String) As String
        Try
            Dim md5Hasher As New System.Security.Cryptography.MD5CryptoServiceProvider
            Using fileStream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
                md5Hasher.ComputeHash(fileStream)
            End Using
            Dim hashData() As Byte = md5Hasher.Hash

            Dim objStringBuilder As New StringBuilder
            Dim b As Byte

            For Each b In hashData
                ' Each of the 16 hash bytes becomes two uppercase hex digits, giving 32
                ' characters.
                objStringBuilder.Append(String.Format("{0:X2}", b))
            Next
            Return objStringBuilder.ToString
        Catch ex As Exception
            ' Any exception returns an empty string instead of a digest.
            Return ""
        End Try

    End Function

    Public Structure OptionsParameter
        Public SelectedDrivesOrFolder As ArrayList
        Public blnCheckAllFile As Boolean
        Public Filter As ArrayList
        Public SkipFolders As ArrayList
        Public AllowScanSysFile As Boolean
        Public AllowScanReadOnly As Boolean
        Public AllowScanZeroByte As Boolean
        Public DelType As String
        Public MovePath As String
        Public NotCompareFileSize As Boolean
        Public NotCompareFileDate As Boolean
        Public NotCompareFileMD5 As Boolean
    End Structure
    Public objOptionsParameter As New OptionsParameter


End Module
