''' <summary>
''' Per-context DTE automation object, set by Startup and cleared by Shutdown.
''' </summary>
Public Module _ApplicationObjects
    <System.ContextStatic()> _
    Public DTE As EnvDTE._DTE
End Module
