' Stands in for the IDE's script-engine site (Microsoft.Vsa), which can't be had here.
Namespace Global.Microsoft.Vsa

    Public Interface IVsaSite
        Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object
        Function GetGlobalInstance(ByVal name As String) As Object
    End Interface

End Namespace
