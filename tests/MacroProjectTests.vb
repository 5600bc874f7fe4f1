Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.CompilerServices
Imports ATLPages
Imports MacroHost
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Start, stop and shut-down of each macro project, through the host program's own calls.
''' </summary>
Public Class MacroProjectTests
    Implements IDisposable

    ''' <summary>
    ''' Collects the "was stopped" line that Run writes.
    ''' </summary>
    Private ReadOnly m_Host As New Host With {.Output = New StringWriter}

    ''' <summary>
    ''' A site that has no DebuggerEvents source.
    ''' </summary>
    Private Class SiteWithoutDebuggerEvents
        Inherits Site
        Public Sub New(ByVal dte As EnvDTE._DTE)
            MyBase.New(dte)
        End Sub
        ''' <summary>
        ''' Lets the test check that Startup leaves an event field as it is when the site gives no
        ''' source for it.
        ''' </summary>
        Public Overrides Function GetEventSourceInstance(ByVal itemName As String, ByVal eventSourceName As String) As Object
            If eventSourceName = "DebuggerEvents" Then Return Nothing
            Return MyBase.GetEventSourceInstance(itemName, eventSourceName)
        End Function
    End Class

    ''' <summary>
    ''' The location of the compiled macro project's assembly; any name but ATLPages gives
    ''' CodeModelMacros.
    ''' </summary>
    Friend Shared Function PartFile(ByVal part As String) As String
        If part = "ATLPages" Then Return GetType(ATLPages._Startup).Assembly.Location
        Return GetType(CodeModelMacros._Startup).Assembly.Location
    End Function

    ''' <summary>
    ''' The twelve WithEvents fields, which compile to properties.
    ''' </summary>
    Private Shared Function EventFields() As Reflection.PropertyInfo()
        ' The fields are Shared, so their values are read with GetValue(Nothing).
        Return GetType(EnvironmentEvents).GetProperties()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' EnvironmentEvents and DTE are shared between tests, so a loaded project is shut down to
        ' clear them before the next test.
        If m_Host.Startup IsNot Nothing Then m_Host.Unload()
    End Sub

    <Theory, InlineData("ATLPages"), InlineData("CodeModelMacros")>
    Public Sub StartupBindsEachSourceTheSiteGivesAndTheDTE(ByVal part As String)
        ' The test sets this value first; it has to survive Startup, because the site gives
        ' Nothing for DebuggerEvents.
        Dim before As New EnvDTE.DebuggerEvents
        EnvironmentEvents.DebuggerEvents = before
        m_Host.Site = New SiteWithoutDebuggerEvents(m_Host.DTE)

        m_Host.Load(PartFile(part))

        ' The site gives ProjectItemsEvents for both SolutionItemsEvents and MiscFilesEvents, so
        ' two fields hold that type.
        Assert.Equal(12, EventFields().Length)
        For Each field In EventFields()
            Assert.IsType(field.PropertyType, field.GetValue(Nothing))
        Next
        Assert.Same(before, EnvironmentEvents.DebuggerEvents)
        ' DTE here is the macro project's own, which the site gave through GetGlobalInstance.
        Assert.Same(m_Host.DTE, DTE)
    End Sub

    <Theory, InlineData("ATLPages"), InlineData("CodeModelMacros")>
    Public Sub ShutdownClearsEverySourceAndTheDTE(ByVal part As String)
        m_Host.Load(PartFile(part))

        m_Host.Unload()

        For Each field In EventFields()
            Assert.Null(field.GetValue(Nothing))
        Next
        Assert.Null(DTE)
    End Sub

    <Theory, InlineData("ATLPages"), InlineData("CodeModelMacros")>
    Public Sub StartupIsTheHostWindowWithTheTitleAndHandleSet(ByVal part As String)
        m_Host.Load(PartFile(part))
        ' PushVBHostIntoLibrary in Load puts the _Startup instance here.
        Dim vbHost As IVbHost = HostServices.VBHost

        Assert.Same(m_Host.Startup, vbHost)
        Assert.Equal(part, vbHost.GetWindowTitle())
        ' Load passes handle 0, which gives no parent window; a nonzero handle makes _Startup its
        ' own parent window with that handle.
        Assert.Null(vbHost.GetParentWindow())
        m_Host.Startup.SetHandle(42)
        Assert.Same(m_Host.Startup, vbHost.GetParentWindow())
        Assert.Equal(New IntPtr(42), vbHost.GetParentWindow().Handle)
    End Sub

    <Theory, InlineData("ATLPages", "_Utility.StopDebuggingStep1"), InlineData("CodeModelMacros", "_Utility.StopDebugging")>
    Public Sub AMacroThatStopsItselfIsCancelledAndShutDown(ByVal part As String, ByVal macro As String)
        m_Host.Load(PartFile(part))

        ' Run catches the abort and cancels it through StopDebuggingStep2 where the project has
        ' it, or through ResetAbort otherwise.
        m_Host.Run(macro)
        m_Host.Unload()

        Assert.Equal(macro & " was stopped." & Environment.NewLine, m_Host.Output.ToString())
        ' No abort may stay pending, or the test thread would be aborted after the test ends.
        Assert.Equal(0, Threading.Thread.CurrentThread.ThreadState And Threading.ThreadState.AbortRequested)
        Assert.Null(DTE)
    End Sub
End Class
