' The host program: stands in for the IDE's macro engine. It does the IDE's part of loading a macro
' project, starting it, running one macro and shutting it down, and shows what the IDE would show.
'   MacroHost <macro project .dll> [<Module.Macro> [<solution file>]]
Imports System.Reflection
Imports System.Threading
Imports Microsoft.VisualStudio.VCCodeModel

Public Class Host
    Public ReadOnly DTE As New EnvDTE._DTE
    Public Site As Microsoft.Vsa.IVsaSite
    Public Output As IO.TextWriter = Console.Out
    Public Project As [Assembly]
    Public Startup As Object

    Public Sub New()
        Site = New Site(DTE)
    End Sub

    Public Shared Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: MacroHost <macro project .dll> [<Module.Macro> [<solution file>]]")
            Return 2
        End If
        Dim host As New Host
        If args.Length > 2 Then host.OpenSolution(args(2))
        host.Load(args(0))
        If args.Length > 1 Then
            host.Run(args(1))
            host.Show()
        End If
        host.Unload()
        Return 0
    End Function

    Public Sub OpenSolution(ByVal fileName As String)
        DTE.Solution = SolutionFile.Read(fileName)
    End Sub

    ''' <summary>
    ''' Loads the macro project and starts its _Startup as the macro engine does.
    ''' </summary>
    Public Sub Load(ByVal projectFile As String)
        Project = [Assembly].LoadFrom(projectFile)
        Startup = Activator.CreateInstance(ProjectType("_Startup"))
        Startup.SetSite(Site)
        Startup.SetTitle(Project.GetName().Name)
        Startup.SetHandle(0)
        Startup.PushVBHostIntoLibrary()
        Startup.Startup()
    End Sub

    ''' <summary>
    ''' Runs Module.Macro, a public parameterless Sub of a Module. A macro that stops itself is
    ''' cancelled with the project's _Utility.StopDebuggingStep2 where it has one.
    ''' </summary>
    Public Sub Run(ByVal macroName As String)
        Dim names As String() = macroName.Split("."c)
        Try
            Macro(names(0), names(1)).Invoke()
        Catch ex As ThreadAbortException
            Dim utility As Type = ProjectType("_Utility")
            If utility IsNot Nothing AndAlso utility.GetMethod("StopDebuggingStep2", Type.EmptyTypes) IsNot Nothing Then
                Macro("_Utility", "StopDebuggingStep2").Invoke()
            Else
                Thread.ResetAbort()
            End If
            Output.WriteLine(macroName & " was stopped.")
        End Try
    End Sub

    Public Sub Unload()
        Startup.Shutdown()
    End Sub

    ''' <summary>
    ''' Shows the files added to each project, the user keywords, and the Task List: each function
    ''' whose comment holds a TODO token, with its class.
    ''' </summary>
    Public Sub Show()
        Dim keywords As List(Of String) = DTE.VCLanguageManager.Keywords
        If keywords.Count > 0 Then Output.WriteLine("User keywords: " & String.Join(" ", keywords))
        If DTE.Solution Is Nothing Then Return
        For Each oProject As EnvDTE.Project In DTE.Solution
            For Each fileName As String In oProject.ProjectItems.Files
                Output.WriteLine("Added to " & oProject.Name & ": " & fileName)
            Next
        Next
        Output.WriteLine("Task List:")
        For Each oProject As EnvDTE.Project In DTE.Solution
            ShowTasks(oProject.CodeModel.CodeElements, "")
        Next
    End Sub

    Private Sub ShowTasks(ByVal elements As EnvDTE.CodeElements, ByVal parent As String)
        For Each element As EnvDTE.CodeElement In elements
            Dim oFunction As VCCodeFunction = TryCast(element, VCCodeFunction)
            If oFunction IsNot Nothing AndAlso oFunction.Comment.Contains("TODO") Then
                Output.WriteLine("  " & parent & "::" & oFunction.Name & "  " & oFunction.Comment.Replace(vbCrLf, " "))
            End If
            ShowTasks(element.Children, element.Name)
        Next
    End Sub

    Private Function ProjectType(ByVal name As String) As Type
        Return Project.GetTypes().FirstOrDefault(Function(t) t.Name = name)
    End Function

    Private Function Macro(ByVal moduleName As String, ByVal name As String) As Action
        Return CType([Delegate].CreateDelegate(GetType(Action), ProjectType(moduleName).GetMethod(name, Type.EmptyTypes)), Action)
    End Function
End Class

''' <summary>
''' Reads a solution file: one element for each object, an attribute for each member that the macros
''' read. The stand-in does not parse C++; the file describes the code model.
''' </summary>
Friend Module SolutionFile
    Function Read(ByVal fileName As String) As EnvDTE.Solution
        Dim solution As New EnvDTE.Solution With {.FullName = IO.Path.GetFullPath(fileName)}
        For Each xProject As XElement In XDocument.Load(fileName).Root.<Project>
            Dim model As New VCCodeModel With {.Language = xProject.@Language}
            Dim implementers As New List(Of KeyValuePair(Of VCCodeClass, String))
            ReadElements(xProject, model.Elements, implementers)
            For Each pair In implementers
                For Each name As String In pair.Value.Split(","c)
                    Dim oInterface As EnvDTE.CodeElement = model.Interfaces.Find(name.Trim())
                    If oInterface IsNot Nothing Then pair.Key.ImplementedInterfaces.Items.Add(oInterface)
                Next
            Next
            solution.Projects.Add(New EnvDTE.Project With {.Name = xProject.@Name, .CodeModel = model})
        Next
        Return solution
    End Function

    Private Sub ReadElements(ByVal parent As XElement, ByVal into As VCCodeElements, ByVal implementers As List(Of KeyValuePair(Of VCCodeClass, String)))
        For Each x As XElement In parent.Elements()
            Dim element As EnvDTE.CodeElement
            Select Case x.Name.LocalName
                Case "Namespace" : element = New EnvDTE.CodeNamespace
                Case "Struct" : element = New EnvDTE.CodeStruct
                Case "Interface" : element = New VCCodeInterface
                Case "Class"
                    element = New VCCodeClass
                    If x.@Implements IsNot Nothing Then implementers.Add(New KeyValuePair(Of VCCodeClass, String)(element, x.@Implements))
                Case "Function"
                    element = New VCCodeFunction With {
                        .Comment = If(x.@Comment, ""),
                        .IsVirtual = x.@IsVirtual = "true",
                        .IsInjected = x.@IsInjected = "true",
                        .InfoLocation = If(x.@InfoLocation = "External", EnvDTE.vsCMInfoLocation.vsCMInfoLocationExternal, EnvDTE.vsCMInfoLocation.vsCMInfoLocationProject)}
                Case Else : element = New EnvDTE.CodeElement
            End Select
            element.Name = x.@Name
            ReadElements(x, element.Children, implementers)
            into.Items.Add(element)
        Next
    End Sub
End Module
