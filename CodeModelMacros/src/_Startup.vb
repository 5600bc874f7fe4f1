' Hosts the macro library inside the development environment. The _Startup object stores the site,
' window title and window handle it is given, and it serves as the Visual Basic runtime host, so
' runtime dialogs can find a parent window and title. Startup pulls each environment event source
' and the DTE object from the site into shared members, and Shutdown releases the site and clears
' those members. SetSite has to be called before Startup, because Startup reads every value
' through the stored site.
Imports Microsoft.Vsa
Imports EnvDTE
Imports System.Threading

Public Module _Utility
	''' <summary>
	''' Aborting the current thread raises ThreadAbortException in it, which ends the running macro
	''' code.
	''' </summary>
	Public Sub StopDebugging()
		Thread.CurrentThread.Abort()
	End Sub
End Module
''' <summary>
''' Startup module which will be called when the macro library is loaded and
''' unloaded.
''' </summary>
Public Class _Startup
	Implements Microsoft.VisualBasic.CompilerServices.IVbHost, System.Windows.Forms.IWin32Window

	''' <summary>
	''' The site supplies every event source and the DTE instance; it is read in Startup and
	''' released in Shutdown.
	''' </summary>
	Public m_pSite As IVsaSite
	Public m_strTitle As String
	Public m_Handle As IntPtr
	Public m_VBHost As Microsoft.VisualBasic.CompilerServices.HostServices

	Public Sub SetSite(ByVal o As IVsaSite)
		m_pSite = o
	End Sub

	Public Sub SetTitle(ByVal str As String)
		m_strTitle = str
	End Sub

    ''' <summary>
    ''' The integer becomes the window handle returned by Handle; zero means no parent window, as
    ''' GetParentWindow checks.
    ''' </summary>
    Public Sub SetHandle(ByVal [int] As Integer)
        m_Handle = New IntPtr([int])
    End Sub

	''' <summary>
	''' Registering this object as HostServices.VBHost makes the runtime call GetParentWindow and
	''' GetWindowTitle when it needs a window or title.
	''' </summary>
	Public Sub PushVBHostIntoLibrary()
		m_VBHost = New Microsoft.VisualBasic.CompilerServices.HostServices
		Microsoft.VisualBasic.CompilerServices.HostServices.VBHost = Me
	End Sub

	''' <summary>
	''' Until a nonzero handle is set, no parent is offered. After that, this object itself acts as
	''' the IWin32Window, exposing m_Handle through Handle.
	''' </summary>
	Public Function GetParentWindow() As System.Windows.Forms.IWin32Window Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetParentWindow
		If (m_Handle.Equals(IntPtr.Zero)) Then
			Return Nothing
		End If
		Return Me
	End Function

	Public Function GetWindowTitle() As String Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetWindowTitle
		Return m_strTitle
	End Function

    ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_Handle
        End Get
    End Property

	''' <summary>
	''' Called when the macro library is loaded.
	''' </summary>
	Sub StartupHelper()
		'here you can add your customized code which will be 
		'executed when the library is initialized
	End Sub

	Sub ShutdownHelper()
		'here you can add your customized code which will be
		'executed when the customized code is unloaded
	End Sub

	''' <summary>
	''' Each event source is requested by name. A source is assigned only when the site returns one,
	''' otherwise that member keeps its previous value. o is cleared before the next request, and
	''' DTE is taken from the site at the end.
	''' </summary>
	Public Sub Startup()
		StartupHelper()

		'Bind Dev Studio events here
		Dim o As Object
		o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DebuggerEvents")
		If Not o Is Nothing Then
			EnvironmentEvents.DebuggerEvents = CType(o, EnvDTE.DebuggerEvents)
			o = Nothing
		End If

		o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "MiscFilesEvents")
		If Not o Is Nothing Then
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

		'Assign the global extensibility DTE instance
		DTE = CType(m_pSite.GetGlobalInstance("DTE"), EnvDTE._DTE)
	End Sub

	''' <summary>
	''' The site's COM reference is released before ShutdownHelper runs and before the shared
	''' members are cleared, so code run later in Shutdown cannot use m_pSite.
	''' </summary>
	Sub Shutdown()
		If Not m_pSite Is Nothing Then
			If System.Runtime.InteropServices.Marshal.IsComObject(m_pSite) Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pSite)
			End If
		End If
		ShutdownHelper()

		'Clean up Dev Studio events here
		EnvironmentEvents.DebuggerEvents = Nothing
		' Every event member that Startup can set is cleared here, so no stale event source
		' outlives the library.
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

		DTE = Nothing
	End Sub
End Class
