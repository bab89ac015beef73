' Keeps one SharedResource per resource name, created the first time that name is requested. Each
' request is passed to that resource's own Enqueue, and the lock it returns is handed back.
Imports ZalvaRen.Cimera.Common

Public Class SharedResourceManager

    Private mzResources As New Hashtable

    Public Function Enqueue(ByRef rzResourceRequest As SharedResourceRequest) As SharedResourceLock
        Dim zSharedResource As SharedResource

        With rzResourceRequest
            ' Requests with the same ResourceName share one SharedResource and therefore one
            ' queue.
            If mzResources.ContainsKey(.ResourceName) Then
                zSharedResource = mzResources.Item(.ResourceName)
            Else
                zSharedResource = New SharedResource(.ResourceName)
                mzResources.Add(.ResourceName, zSharedResource)
            End If
        End With
        Return zSharedResource.Enqueue(rzResourceRequest)
    End Function

End Class
