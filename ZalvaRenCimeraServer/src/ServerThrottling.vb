Imports System.ServiceModel.Description

''' <summary>
''' Builds the WCF throttling behaviour for a named service, using defaults that scale with
''' processor count, each of which can be replaced by an appSettings value keyed by the service
''' name.
''' </summary>
Public MustInherit Class ServerThrottling

    Public Shared Function GetServiceThrottlingBehaviour(rstrServiceName As String) As ServiceThrottlingBehavior

        Dim zServiceThrottlingBehaviour As New ServiceThrottlingBehavior
        ' Defaults scale with cores, e.g. 8 processors give 800 sessions and 128 calls.
        zServiceThrottlingBehaviour.MaxConcurrentSessions = Environment.ProcessorCount * 100       ' default
        zServiceThrottlingBehaviour.MaxConcurrentCalls = Environment.ProcessorCount * 16            ' default

        ' try reading the config settings for maxConcurrentSessions & -Calls
        Dim zstrConfigValue = Configuration.ConfigurationManager.AppSettings($"Throttling_{rstrServiceName}_MaxConcurrentSessions")
        ' A missing key returns Nothing, which equals "" in Visual Basic, so the default stays. A
        ' value like "2.5" passes IsNumeric, and CInt rounds it to 2.
        If Not zstrConfigValue = "" AndAlso IsNumeric(zstrConfigValue) Then zServiceThrottlingBehaviour.MaxConcurrentSessions = CInt(zstrConfigValue)

        ' For service "Main" this reads "Throttling_Main_MaxConcurrentCalls".
        zstrConfigValue = Configuration.ConfigurationManager.AppSettings($"Throttling_" + rstrServiceName + "_MaxConcurrentCalls")
        If Not zstrConfigValue = "" AndAlso IsNumeric(zstrConfigValue) Then zServiceThrottlingBehaviour.MaxConcurrentCalls = CInt(zstrConfigValue)

        Return zServiceThrottlingBehaviour

    End Function

End Class
