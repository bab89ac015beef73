' Wraps an open data reader over CI link query results and converts one record per Read call into
' a CILink plus its source and target object specs. The conversion is done by
' CILinkControl.BuildCILinkFromRecord. Callers call Read, then the three properties, which reflect
' only the current record, and finally Close.
Imports ZalvaRen.Cimera.Common
Imports System.Data

Public Class CILinkReader
	Inherits MarshalByRefObject

 Private mirdr As IDataReader
 Private mzQuery As CILinkQuery
 Private mzCILink As CILink
 Private mstrDiagnosticSQL As String
 Private mzSourceCIObjSpec, mzTargetCIObjSpec As ObjectSpec

 Public Sub New(ByVal rzQuery As CILinkQuery, ByVal rirdr As IDataReader, ByVal rstrDiagnosticSQL As String)
   mzQuery = rzQuery
   mirdr = rirdr
   mstrDiagnosticSQL = rstrDiagnosticSQL
 End Sub

 Public Function Read() As Boolean
   Dim lblnRead As Boolean = False
   ' A missing or closed reader makes Read return False instead of throwing, so Read after Close
   ' ends the loop quietly.
   If (mirdr Is Nothing = False AndAlso mirdr.IsClosed = False) Then
     lblnRead = mirdr.Read()
   End If
   ' Cleared before building so that, once Read returns False, the properties give Nothing instead
   ' of the previous record.
   mzCILink = Nothing
   mzSourceCIObjSpec = Nothing
   mzTargetCIObjSpec = Nothing
   If (lblnRead = True) Then
     CILinkControl.BuildCILinkFromRecord(mirdr, mzQuery, mzCILink, mzSourceCIObjSpec, mzTargetCIObjSpec)
   End If
   Return lblnRead
 End Function

 Public Sub Close()
   mirdr.Close()
   mirdr = Nothing
 End Sub

 Public ReadOnly Property CILink() As CILink
   Get
     Return mzCILink
   End Get
 End Property

 Public ReadOnly Property SourceCIObjectSpec() As ObjectSpec
   Get
     Return mzSourceCIObjSpec
   End Get
 End Property

 Public ReadOnly Property TargetCIObjectSpec() As ObjectSpec
   Get
     Return mzTargetCIObjSpec
   End Get
 End Property

 Public ReadOnly Property DiagnosticSQL() As String
   Get
     Return mstrDiagnosticSQL
   End Get
 End Property

End Class
