Imports System.Data.SqlTypes
Imports System.IO
Imports System.IO.Compression
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test, so each test gets its own temporary folder, which
''' Dispose deletes with all its contents.
''' </summary>
Public Class StoredProceduresTests
    Implements IDisposable
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' Fixed comment bytes, compared after a zip and read-back round trip.
    ''' </summary>
    Private ReadOnly comment As Byte() = {77, 111, 110}

    ''' <summary>
    ''' Writes random bytes to name.bak, then zips it by passing the path without an extension,
    ''' which yields name.qvb. The bytes are returned so the caller can compare the restored
    ''' content.
    ''' </summary>
    Private Function Backup(ByVal name As String, ByVal size As Integer) As Byte()
        Dim bytes(size - 1) As Byte
        Random.Shared.NextBytes(bytes)
        File.WriteAllBytes(Path.Combine(folder, name & ".bak"), bytes)
        StoredProcedures.asp_Zip(Path.Combine(folder, name), comment, ".qvb")
        Return bytes
    End Function

    ''' <summary>
    ''' Builds a zip directly with the given entry names, each holding the text "backup", so
    ''' asp_Unzip can be fed archives it should refuse.
    ''' </summary>
    Private Sub MakeArchive(ByVal name As String, ParamArray entries As String())
        Using archive As ZipArchive = ZipFile.Open(Path.Combine(folder, name), ZipArchiveMode.Create)
            For Each entry As String In entries
                Using writer As New StreamWriter(archive.CreateEntry(entry).Open())
                    writer.Write("backup")
                End Using
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Zip_MakesArchiveWithComment()
        Backup("acc", 1000)
        Assert.True(File.Exists(Path.Combine(folder, "acc.qvb")))
        Assert.Equal(comment, StoredProcedures.asf_GetBackupComment(Path.Combine(folder, "acc.qvb")).Value)
        File.WriteAllBytes(Path.Combine(folder, "none.bak"), comment)
        ' A null comment reads back as an empty array rather than failing.
        StoredProcedures.asp_Zip(Path.Combine(folder, "none"), SqlBinary.Null, ".qvb")
        Assert.Empty(StoredProcedures.asf_GetBackupComment(Path.Combine(folder, "none.qvb")).Value)
        ' Two archives exist by now, acc.qvb and none.qvb.
        Assert.Equal(2, StoredProcedures.asf_GetListOfBackups(folder, ".qvb").Cast(Of Object)().Count())
    End Sub

    <Fact>
    Public Sub Unzip_RestoresBackup()
        Dim bytes As Byte() = Backup("acc", 1000)
        ' Removing the original proves the restored file comes from the archive.
        File.Delete(Path.Combine(folder, "acc.bak"))
        Dim restored As SqlString
        StoredProcedures.asp_Unzip(folder, "acc.qvb", restored)
        Assert.Equal("acc.bak", restored.Value)
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(folder, "acc.bak")))
    End Sub

    <Fact>
    Public Sub Unzip_RefusesTwoEntriesAndEntryOutsideFolder()
        MakeArchive("two.qvb", "a.bak", "b.bak")
        ' The entry name points one level above the temporary folder.
        MakeArchive("out.qvb", "../out.bak")
        Assert.Throws(Of Exception)(Sub() StoredProcedures.asp_Unzip(folder, "two.qvb", Nothing))
        Assert.Throws(Of Exception)(Sub() StoredProcedures.asp_Unzip(folder, "out.qvb", Nothing))
        ' No extracted file may remain, so both archives are refused with nothing written.
        Assert.False(File.Exists(Path.Combine(folder, "a.bak")))
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(folder), "out.bak")))
    End Sub

    <Fact>
    Public Sub GetListOfBackups_GivesOneRowPerArchive()
        Backup("acc", 1000)
        Dim row As Object = Assert.Single(StoredProcedures.asf_GetListOfBackups(folder, ".qvb").Cast(Of Object)())
        Dim rowComment As SqlBinary, name As SqlString, created As SqlDateTime, size As SqlInt64
        StoredProcedures.asf_GetListOfBackups_FillRow(row, rowComment, name, created, size)
        Assert.Equal(comment, rowComment.Value)
        Assert.Equal("acc.qvb", name.Value)
        Assert.Equal(New FileInfo(Path.Combine(folder, "acc.qvb")).Length, size.Value)
    End Sub

    <Fact>
    Public Sub GetListOfBackups_PassesOverMissingFolderAndNonArchive()
        ' A file with the archive extension that is not a zip is skipped, and a missing folder
        ' also gives an empty list.
        File.WriteAllText(Path.Combine(folder, "junk.qvb"), "no archive")
        Assert.Empty(StoredProcedures.asf_GetListOfBackups(folder, ".qvb"))
        Assert.Empty(StoredProcedures.asf_GetListOfBackups(Path.Combine(folder, "missing"), ".qvb"))
    End Sub

    <Fact>
    Public Sub Export_ReadsChunkAtOffset()
        Dim source As String = Path.Combine(folder, "acc.bak")
        ' With 250000 bytes, a read at offset 200000 returns only the remaining 50000. The buffer
        ' may be longer, hence Take(50000).
        Dim bytes As Byte() = Backup("acc", 250000)
        Dim buffer As SqlBytes = Nothing, bytesRead As SqlInt32
        Assert.Equal(250000L, StoredProcedures.asf_FileStreamLength(source).Value)
        StoredProcedures.asp_Export(source, 200000, buffer, bytesRead)
        Assert.Equal(50000, bytesRead.Value)
        Assert.Equal(bytes.Skip(200000), buffer.Value.Take(50000))
    End Sub

    <Fact>
    Public Sub SendFile_WritesChunkAtOffset()
        Dim dest As String = Path.Combine(folder, "copy.bak")
        ' Offset 2, count 3: the first three buffer bytes go to positions 2 to 4, the gap before
        ' them is zero-filled, and the 9 is never written.
        StoredProcedures.asp_SendFile(dest, New SqlBytes(New Byte() {1, 2, 3, 9}), 2, 3)
        Assert.Equal(New Byte() {0, 0, 1, 2, 3}, File.ReadAllBytes(dest))
    End Sub

    <Fact>
    Public Sub FileExists_GetFileSize_DeleteFile()
        Dim file As String = Path.Combine(folder, "acc.bak")
        ' The VB bound 6 is the upper index, so the file holds 7 bytes.
        IO.File.WriteAllBytes(file, New Byte(6) {})
        Assert.True(StoredProcedures.asf_FileExists(file).Value)
        Assert.Equal(7L, StoredProcedures.asf_GetFileSize(file).Value)
        StoredProcedures.asp_DeleteFile(file)
        Assert.False(StoredProcedures.asf_FileExists(file).Value)
    End Sub

    <Fact>
    Public Sub GetVersion_IsOne()
        Assert.Equal(CShort(1), StoredProcedures.asf_GetVersion().Value)
    End Sub
End Class
