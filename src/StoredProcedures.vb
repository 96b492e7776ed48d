Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Microsoft.SqlServer.Server
Imports System.IO
Imports Ionic.Zip
Imports System.Text

Public Class StoredProcedures
    ''' <summary>
    ''' Holds one row of the backup listing until SQL Server asks for it; the fields line up with
    ''' the columns declared in the TableDefinition of asf_GetListOfBackups.
    ''' </summary>
    Private Class BackupsRow
        Public Sub New(ByVal Comment As SqlBinary, ByVal FileName As SqlString, ByVal DateCreated As SqlDateTime, ByVal CompSize As SqlInt64)
            Me.fCOMMENT = Comment
            Me.fFILENAME = FileName
            Me.fDATECREATED = DateCreated
            Me.fCOMPSIZE = CompSize
        End Sub
        Public fCOMMENT As SqlBinary
        Public fFILENAME As SqlString
        Public fDATECREATED As SqlDateTime
        Public fCOMPSIZE As SqlInt64
    End Class

#Region "Constants"
    ''' <summary>
    ''' The assembly version reported to callers by asf_GetVersion.
    ''' </summary>
    Private Enum Version As UInt16
        V001 = 1
    End Enum
#End Region

#Region "Handlers"

    ''' <summary>
    ''' Sends the percentage saved so far as a text message to the client. The percentage is bytes
    ''' done divided by one percent of the total, so 500 of 2000 bytes gives 500 / 20 = 25, sent as
    ''' "25".
    ''' </summary>
    Private Shared Sub HandleSaveProgress(ByVal sender As Object, ByVal e As Ionic.Zip.SaveProgressEventArgs)
        If e.EventType = ZipProgressEventType.Saving_EntryBytesRead Then
            SqlContext.Pipe.Send(CStr(CShort(e.BytesTransferred / (0.01 * e.TotalBytesToTransfer))))
        End If
    End Sub

    ''' <summary>
    ''' Reports extraction progress the same way as HandleSaveProgress, as a whole-number percentage
    ''' string.
    ''' </summary>
    Private Shared Sub HandleExtractProgress(ByVal sender As Object, ByVal e As Ionic.Zip.ExtractProgressEventArgs)
        If e.EventType = ZipProgressEventType.Extracting_EntryBytesWritten Then
            SqlContext.Pipe.Send(CStr(CShort(e.BytesTransferred / (0.01 * e.TotalBytesToTransfer))))
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Resolves the entry name against the folder and accepts it only if the result still lies
    ''' under that folder. A trailing separator is added first so that "C:\bak2\x" does not count as
    ''' inside "C:\bak". With folder "C:\bak", the entry "..\x.bak" resolves to "C:\x.bak" and is
    ''' rejected.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal folder As String, ByVal entryName As String) As Boolean
        Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath &= Path.DirectorySeparatorChar
        End If
        Dim target As String = Path.GetFullPath(Path.Combine(basePath, entryName))
        Return target.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Compresses BackupFile + ".bak" into an archive named BackupFile + Extension, storing the
    ''' entry at the archive root. The comment bytes are decoded with the system default encoding,
    ''' which is the same encoding the listing and comment functions use to turn the comment back
    ''' into bytes.
    ''' </summary>
    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Sub asp_Zip(ByVal BackupFile As SqlString, ByVal Comment As SqlBinary, ByVal Extension As SqlString)
        Using AZip As ZipFile = New ZipFile(BackupFile.Value + Extension.Value, System.Text.Encoding.Default)
            With AZip
                ' Zip64 is used only when sizes need it, and parallel deflate is turned off.
                .UseZip64WhenSaving = Zip64Option.AsNecessary
                .ParallelDeflateThreshold = -1
                AddHandler .SaveProgress, AddressOf HandleSaveProgress
                .AddFile(BackupFile.Value + ".bak", "")
                .Comment = If(Comment.IsNull, Nothing, System.Text.Encoding.Default.GetString(CType(Comment, Byte())))
                .Save()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Extracts the single entry of an archive into BackupPath and returns the entry's relative
    ''' name through BackupFile.
    ''' </summary>
    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Sub asp_Unzip(ByVal BackupPath As SqlString, ByVal BackupArchive As SqlString, <Runtime.InteropServices.Out()> ByRef BackupFile As SqlString)
        Dim archivepath As String = Path.Combine(BackupPath.Value, BackupArchive.Value)
        Using SZip As ZipFile = ZipFile.Read(archivepath)
            With SZip
                AddHandler .ExtractProgress, AddressOf HandleExtractProgress
                ' Archives with zero entries or with more than one entry are refused before
                ' anything is written to disk.
                If .Entries.Count <> 1 Then
                    Throw New System.Exception("Archive file must contain only one backup file")
                End If
                Dim ze As ZipEntry
                For Each ze In SZip
                    ' Each entry name is checked before extraction so that it cannot write outside
                    ' BackupPath.
                    If Not IsInsideFolder(BackupPath.Value, ze.FileName) Then
                        Throw New System.Exception("Archive entry must stay inside the backup folder")
                    End If
                    BackupFile = ze.FileName
                    ze.Extract(BackupPath.Value)
                Next
            End With
        End Using
    End Sub

    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Sub asp_DeleteFile(ByVal BackupFile As SqlString)
        File.Delete(CStr(BackupFile))
    End Sub

    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function asf_FileExists(ByVal BackupFile As SqlString) As SqlBoolean
        Return File.Exists(CStr(BackupFile))
    End Function

    ''' <summary>
    ''' Lists every file in the folder whose extension matches and whose archive comment can be
    ''' read. A folder that does not exist gives an empty table. Extension is compared
    ''' case-insensitively with FileInfo.Extension, which includes the leading dot, so callers pass
    ''' a value such as ".zip".
    ''' </summary>
    <Microsoft.SqlServer.Server.SqlFunction(DataAccess:=DataAccessKind.Read, FillRowMethodName:="asf_GetListOfBackups_FillRow", TableDefinition:="fCOMMENT VARBINARY(128), fFILENAME NVARCHAR(50), fDATECREATED SMALLDATETIME, fCOMPSIZE BIGINT")> _
    Public Shared Function asf_GetListOfBackups(ByVal path As SqlString, ByVal Extension As SqlString) As IEnumerable
        Dim backups As New System.Collections.ArrayList
        If Not Directory.Exists(CStr(path)) Then
            Return backups
        End If
        For Each item As String In Directory.GetFiles(CStr(path))
            ' Any file that fails to open or read is left out of the list, and the loop goes on to
            ' the next file.
            Try
                Dim fileInfo As New FileInfo(item)
                With fileInfo
                    If UCase(.Extension) = UCase(Extension.Value) Then
                        Using SZip As ZipFile = New ZipFile(.FullName, Encoding.Default)
                            ' The last write time fills the date column, and the archive's length
                            ' on disk fills the size column.
                            backups.Add(New BackupsRow(System.Text.Encoding.Default.GetBytes(If(SZip.Comment, "")), .Name, .LastWriteTime, .Length))
                        End Using
                    End If
                End With
            Catch ex As System.Exception
            End Try
        Next
        Return backups
    End Function

    ''' <summary>
    ''' SQL Server calls this once for each BackupsRow returned by asf_GetListOfBackups, to split
    ''' the row into its output columns.
    ''' </summary>
    Public Shared Sub asf_GetListOfBackups_FillRow(ByVal ResultObj As Object, <Runtime.InteropServices.Out()> ByRef fCOMMENT As SqlBinary, <Runtime.InteropServices.Out()> ByRef fFILENAME As SqlString, <Runtime.InteropServices.Out()> ByRef fDATECREATED As SqlDateTime, <Runtime.InteropServices.Out()> ByRef fCOMPSIZE As SqlInt64)
        Dim row As BackupsRow = CType(ResultObj, BackupsRow)
        fCOMMENT = row.fCOMMENT
        fCOMPSIZE = row.fCOMPSIZE
        fDATECREATED = row.fDATECREATED
        fFILENAME = row.fFILENAME
    End Sub

    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function asf_GetBackupComment(ByVal BackupFile As SqlString) As SqlBinary
        Using SZip As ZipFile = New ZipFile(CStr(BackupFile), System.Text.Encoding.Default)
            Return System.Text.Encoding.Default.GetBytes(If(SZip.Comment, ""))
        End Using
    End Function

    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function asf_FileStreamLength(ByVal SourceFile As SqlString) As SqlInt64
        Using stream As FileStream = New FileStream(CStr(SourceFile), FileMode.Open, FileAccess.Read)
            Return stream.Length
        End Using
    End Function

    ''' <summary>
    ''' Reads one chunk of up to 100000 bytes starting at Offset. Buffer always holds the whole
    ''' 100000-byte array, so only the first BytesRead bytes are valid. The caller moves Offset
    ''' forward by BytesRead until BytesRead is 0.
    ''' </summary>
    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Sub asp_Export(ByVal SourceFile As SqlString, ByVal Offset As SqlInt64, <Runtime.InteropServices.Out()> ByRef Buffer As SqlBytes, <Runtime.InteropServices.Out()> ByRef BytesRead As SqlInt32)
        Dim bytes(99999) As Byte
        Using stream As FileStream = New FileStream(CStr(SourceFile), FileMode.Open, FileAccess.Read)
            stream.Position = CLng(Offset)
            BytesRead = stream.Read(bytes, 0, bytes.Length)
            Buffer = New SqlBytes(bytes)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the first bytesRead bytes of buffer at offset. OpenOrCreate does not truncate the
    ''' file, so chunks from asp_Export, written at increasing offsets, rebuild the source file
    ''' piece by piece.
    ''' </summary>
    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Sub asp_SendFile(ByVal DestFile As SqlString, ByVal buffer As SqlBytes, ByVal offset As SqlInt64, ByVal bytesRead As SqlInt32)
        Using filestream As System.IO.FileStream = New FileStream(CStr(DestFile), FileMode.OpenOrCreate, FileAccess.Write)
            filestream.Position = CLng(offset)
            filestream.Write(buffer.Buffer, 0, CInt(bytesRead))
        End Using
    End Sub

    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function asf_GetFileSize(ByVal BackupFile As SqlString) As SqlInt64
        Dim finfo As New FileInfo(CStr(BackupFile))
        Return finfo.Length
    End Function

    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function asf_GetVersion() As SqlInt16
        ' Always returns 1.
        Return CShort(Version.V001)
    End Function

End Class
