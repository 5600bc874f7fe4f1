' Stands in for the IDE's side of the script site: hands the macro project's _Startup its event
' sources and the DTE.
Imports Microsoft.Vsa

Public Class Site
    Implements IVsaSite

    Private ReadOnly m_DTE As EnvDTE._DTE

    Public Sub New(ByVal dte As EnvDTE._DTE)
        m_DTE = dte
    End Sub

    ''' <summary>
    ''' A new source for each of the EnvironmentEvents sources, Nothing for any other name.
    ''' </summary>
    Public Overridable Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object Implements IVsaSite.GetEventSourceInstance
        If itemName <> "EnvironmentEvents" Then Return Nothing
        Select Case eventSourceName
            Case "DTEEvents" : Return New EnvDTE.DTEEvents
            Case "DocumentEvents" : Return New EnvDTE.DocumentEvents
            Case "WindowEvents" : Return New EnvDTE.WindowEvents
            Case "TaskListEvents" : Return New EnvDTE.TaskListEvents
            Case "FindEvents" : Return New EnvDTE.FindEvents
            Case "OutputWindowEvents" : Return New EnvDTE.OutputWindowEvents
            Case "SelectionEvents" : Return New EnvDTE.SelectionEvents
            Case "BuildEvents" : Return New EnvDTE.BuildEvents
            Case "SolutionEvents" : Return New EnvDTE.SolutionEvents
            Case "SolutionItemsEvents", "MiscFilesEvents" : Return New EnvDTE.ProjectItemsEvents
            Case "DebuggerEvents" : Return New EnvDTE.DebuggerEvents
        End Select
        Return Nothing
    End Function

    Public Function GetGlobalInstance(ByVal name As String) As Object Implements IVsaSite.GetGlobalInstance
        If name = "DTE" Then Return m_DTE
        Return Nothing
    End Function
End Class
