' Connects this code to a host site and to the Visual Basic runtime. SetSite must run before
' Startup, which calls the site for every lookup without checking it. Startup asks the site for
' each named event source, stores it in the matching EnvironmentEvents field, then fetches the
' global DTE object. The same instance serves the runtime as its host, supplying a parent window
' and title for its dialogs. Shutdown releases the site and clears every event field and DTE.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.Vsa
Imports System
Imports System.Windows.Forms

Public Class _Startup
    Implements IVbHost
    Implements IWin32Window

    ''' <summary>
    ''' Source of the event objects and the DTE global; a Nothing site makes Startup throw at its
    ''' first lookup.
    ''' </summary>
    Public m_pSite As IVsaSite
    Public m_strTitle As String
    ''' <summary>
    ''' Zero means there is no parent window, which GetParentWindow reports as Nothing.
    ''' </summary>
    Public m_Handle As IntPtr
    Public m_VBHost As HostServices

    Public Sub SetSite(ByVal o As IVsaSite)
        m_pSite = o
    End Sub

    Public Sub SetTitle(ByVal str As String)
        m_strTitle = str
    End Sub

    ''' <summary>
    ''' Widens the 32-bit value to IntPtr; passing 0 leaves the runtime with no owner window.
    ''' </summary>
    Public Sub SetHandle(ByVal int As Int32)
        m_Handle = New IntPtr(int)
    End Sub

    Public Sub PushVBHostIntoLibrary()
        m_VBHost = New HostServices

        ' Registers this instance as the runtime's host, so runtime dialogs such as MsgBox and
        ' InputBox ask it for their owner window and title.
        HostServices.VBHost = Me
    End Sub

#Region "IVBHost Implementation"

    Public Function GetParentWindow() As System.Windows.Forms.IWin32Window Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetParentWindow
        ' Me is a valid owner only when its Handle is nonzero, because Handle returns m_Handle;
        ' otherwise Nothing lets dialogs open without an owner.
        If Not m_Handle.Equals(IntPtr.Zero) Then
            Return Me
        Else
            Return Nothing
        End If
    End Function

    Public Function GetWindowTitle() As String Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetWindowTitle
        Return m_strTitle
    End Function

#End Region

#Region "IWin32Window Implementation"
    Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_Handle
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Empty hook that Startup calls before any lookup.
    ''' </summary>
    Public Sub StartupHelper()

    End Sub

    ''' <summary>
    ''' Empty hook that Shutdown calls after releasing the site.
    ''' </summary>
    Public Sub ShutdownHelper()

    End Sub

    Public Sub Startup()
        StartupHelper()

        ' Each lookup pairs the module name with a field name; a Nothing result leaves that field
        ' untouched, so a source the site lacks is simply skipped.
        Dim o As Object = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DebuggerEvents")
        If Not o Is Nothing Then
            ' The source is cast to its EnvDTE type so the WithEvents field can bind handlers to it.
            EnvironmentEvents.DebuggerEvents = CType(o, EnvDTE.DebuggerEvents)
            ' Cleared so the next lookup's Nothing check sees only its own result.
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "MiscFilesEvents")
        If Not o Is Nothing Then
            ' This field and SolutionItemsEvents have the same type; only the requested name tells
            ' the two sources apart.
            EnvironmentEvents.MiscFilesEvents = CType(o, EnvDTE.ProjectItemsEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SolutionItemsEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.SolutionItemsEvents = CType(o, EnvDTE.ProjectItemsEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SolutionEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.SolutionEvents = CType(o, EnvDTE.SolutionEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "BuildEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.BuildEvents = CType(o, EnvDTE.BuildEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SelectionEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.SelectionEvents = CType(o, EnvDTE.SelectionEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "OutputWindowEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.OutputWindowEvents = CType(o, EnvDTE.OutputWindowEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "FindEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.FindEvents = CType(o, EnvDTE.FindEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "TaskListEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.TaskListEvents = CType(o, EnvDTE.TaskListEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "WindowEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.WindowEvents = CType(o, EnvDTE.WindowEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DocumentEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.DocumentEvents = CType(o, EnvDTE.DocumentEvents)
            o = Nothing
        End If

        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DTEEvents")
        If Not o Is Nothing Then
            EnvironmentEvents.DTEEvents = CType(o, EnvDTE.DTEEvents)
            o = Nothing
        End If

        ' No Nothing check here: a missing global leaves DTE as Nothing, and an object of another
        ' type raises InvalidCastException.
        DTE = CType(m_pSite.GetGlobalInstance("DTE"), EnvDTE._DTE)
    End Sub

    Public Sub Shutdown()
        If (Not m_pSite Is Nothing) Then
            ' ReleaseComObject throws for an object that is not a COM object, so it is called only
            ' after this check.
            If (System.Runtime.InteropServices.Marshal.IsComObject(m_pSite)) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pSite)
            End If
        End If

        ShutdownHelper()

        ' Setting each WithEvents field to Nothing detaches its Handles handlers, so no
        ' environment event reaches them after shutdown.
        EnvironmentEvents.DebuggerEvents = Nothing
        EnvironmentEvents.MiscFilesEvents = Nothing
        EnvironmentEvents.SolutionItemsEvents = Nothing
        EnvironmentEvents.SolutionEvents = Nothing
        EnvironmentEvents.BuildEvents = Nothing
        EnvironmentEvents.SelectionEvents = Nothing
        EnvironmentEvents.OutputWindowEvents = Nothing
        EnvironmentEvents.FindEvents = Nothing
        EnvironmentEvents.TaskListEvents = Nothing
        EnvironmentEvents.WindowEvents = Nothing
        EnvironmentEvents.DocumentEvents = Nothing
        EnvironmentEvents.DTEEvents = Nothing
        _ApplicationObjects.DTE = Nothing
    End Sub
End Class
