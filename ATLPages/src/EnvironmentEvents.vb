''' <summary>
''' Holds one WithEvents field per environment event source, so handlers declared with Handles on a
''' field attach when _Startup assigns a source object and detach when Shutdown sets it to Nothing.
''' Each field is ContextStatic, so every context keeps its own value. The two ProjectItemsEvents
''' fields share a type but are filled from differently named sources.
''' </summary>
Public Module EnvironmentEvents
#Region "Automation Models Objects"
    <System.ContextStatic()> Public WithEvents DTEEvents As EnvDTE.DTEEvents
    <System.ContextStatic()> Public WithEvents DocumentEvents As EnvDTE.DocumentEvents
    <System.ContextStatic()> Public WithEvents WindowEvents As EnvDTE.WindowEvents
    <System.ContextStatic()> Public WithEvents TaskListEvents As EnvDTE.TaskListEvents
    <System.ContextStatic()> Public WithEvents FindEvents As EnvDTE.FindEvents
    <System.ContextStatic()> Public WithEvents OutputWindowEvents As EnvDTE.OutputWindowEvents
    <System.ContextStatic()> Public WithEvents SelectionEvents As EnvDTE.SelectionEvents
    <System.ContextStatic()> Public WithEvents BuildEvents As EnvDTE.BuildEvents
    <System.ContextStatic()> Public WithEvents SolutionEvents As EnvDTE.SolutionEvents
    <System.ContextStatic()> Public WithEvents SolutionItemsEvents As EnvDTE.ProjectItemsEvents
    <System.ContextStatic()> Public WithEvents MiscFilesEvents As EnvDTE.ProjectItemsEvents
    <System.ContextStatic()> Public WithEvents DebuggerEvents As EnvDTE.DebuggerEvents
#End Region
End Module
