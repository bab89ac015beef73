' Remotable object that allows its bytes to be returned one Chunk at a time.
Public Class ReadOnlyRemoteFile
    Inherits MarshalByRefObject
    Implements IReadOnlyRemoteFile, IDisposable

    ''' <summary>
    ''' Nothing once the file has been read to its end or disposed; GetChunk and TotalSize check for
    ''' this.
    ''' </summary>
    Protected mzFileStream As IO.Stream
    Private mdteLastUpdatedTimeUTC As DateTime
    Private mzAttribs As IO.FileAttributes

    Friend Sub New(ByVal rstrFilePath As String)
        If Not IO.File.Exists(rstrFilePath) Then Throw New IO.FileNotFoundException(rstrFilePath)

        ' FileShare.Read lets other readers open the file but blocks writers while this stream is
        ' open.
        mzFileStream = New IO.FileStream(rstrFilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        ' Time and attributes are captured at open, so later changes to the file are not
        ' reflected.
        mdteLastUpdatedTimeUTC = IO.File.GetLastWriteTimeUtc(rstrFilePath)
        mzAttribs = IO.File.GetAttributes(rstrFilePath)
    End Sub

    Public Function GetChunk(ByVal rintChunkSize As Integer) As Byte() Implements IReadOnlyRemoteFile.GetChunk
        If mzFileStream Is Nothing Then Return Nothing

        ' get the smaller of the chunk size requested and what is left.
        Dim lintChunkLength As Integer = Convert.ToInt32(Math.Min(Convert.ToInt64(rintChunkSize), mzFileStream.Length - mzFileStream.Position))
        ' At the end the stream is closed and dropped, so this call and every later one return
        ' Nothing and TotalSize returns 0.
        If lintChunkLength <= 0 Then
            mzFileStream.Close()
            mzFileStream = Nothing
            Return Nothing
        Else
            Dim lbytChunk(lintChunkLength - 1) As Byte
            Dim lintReadBytes As Integer = mzFileStream.Read(lbytChunk, 0, lintChunkLength)
            Return lbytChunk
        End If
    End Function

    Public ReadOnly Property TotalSize() As Integer Implements IReadOnlyRemoteFile.TotalSize
        Get
            ' Returns 0 once the stream has been closed, either at the end of reading or by
            ' Dispose.
            If mzFileStream Is Nothing Then Return 0

            ' Send the file size
            Return Convert.ToInt32(mzFileStream.Length)
        End Get
    End Property

    Public ReadOnly Property LastUpdatedTimeUTC() As DateTime Implements IReadOnlyRemoteFile.LastUpdatedTimeUTC
        Get
            Return mdteLastUpdatedTimeUTC
        End Get
    End Property

    Public ReadOnly Property Attributes() As System.IO.FileAttributes Implements IReadOnlyRemoteFile.Attributes
        Get
            Return mzAttribs
        End Get
    End Property

#Region " IDisposable Members "
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only closes a stream that is still open, so calling Dispose again does nothing.
        If mzFileStream IsNot Nothing Then
            mzFileStream.Close()
            mzFileStream = Nothing
        End If
    End Sub

#End Region
End Class
