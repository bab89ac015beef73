' Remotable file object that allows chunks to be appended one at a time
' and becomes "finalized" to the file system (including setting its attributes)
' upon the call to Save().
Public Class NewRemoteFile
    Inherits MarshalByRefObject
    Implements INewRemoteFile, IDisposable

    Dim mstrFilePath As String
    Dim mzAttributes As IO.FileAttributes

    Protected mzFileStream As IO.FileStream

    Friend Sub New(ByVal rstrFilePath As String, ByVal rzAttributes As IO.FileAttributes)
        mstrFilePath = rstrFilePath
        mzAttributes = rzAttributes

        ' Make the directory if it doesn't exist.
        Dim lstrDirectory As String = System.IO.Path.GetDirectoryName(mstrFilePath)
        If Not IO.Directory.Exists(lstrDirectory) Then
            IO.Directory.CreateDirectory(lstrDirectory)
        End If

        If IO.File.Exists(mstrFilePath) Then
            Throw New FileAlreadyExistsException(mstrFilePath)
        End If

        mzFileStream = New IO.FileStream(mstrFilePath, IO.FileMode.CreateNew)
    End Sub

    Public Sub SendChunk(ByVal rbytChunk() As Byte, ByVal rintLength As Integer) Implements INewRemoteFile.SendChunk
        mzFileStream.Write(rbytChunk, 0, rintLength)
    End Sub

    Public Sub Save() Implements INewRemoteFile.Save
        mzFileStream.Close()
        mzFileStream = Nothing
        IO.File.SetAttributes(mstrFilePath, mzAttributes)
    End Sub

#Region " IDisposable Members "
    Public Sub Dispose() Implements IDisposable.Dispose
        If mzFileStream IsNot Nothing Then
            mzFileStream.Close()
            mzFileStream = Nothing
        End If
    End Sub

#End Region
End Class
