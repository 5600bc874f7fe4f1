' Stands in for the IDE's automation model (EnvDTE), which can't be had here: only the types and
' members that the macro projects call. The host program (Host.vb) fills them from a solution file.
Imports Microsoft.VisualStudio.VCCodeModel

Namespace Global.EnvDTE

    ' The event sources. Nothing in the macro projects handles their events, so they have no members.
    Public Class DTEEvents
    End Class
    Public Class DocumentEvents
    End Class
    Public Class WindowEvents
    End Class
    Public Class TaskListEvents
    End Class
    Public Class FindEvents
    End Class
    Public Class OutputWindowEvents
    End Class
    Public Class SelectionEvents
    End Class
    Public Class BuildEvents
    End Class
    Public Class SolutionEvents
    End Class
    Public Class ProjectItemsEvents
    End Class
    Public Class DebuggerEvents
    End Class

    ''' <summary>
    ''' The automation root. Solution is Nothing while no solution is open.
    ''' </summary>
    Public Class _DTE
        Public Property Solution As Solution
        Public ReadOnly Property VCLanguageManager As New VCLanguageManager
    End Class

    ''' <summary>
    ''' The open solution's projects, in their order; Item counts from 1.
    ''' </summary>
    Public Class Solution
        Implements IEnumerable

        Friend ReadOnly Projects As New List(Of Project)
        Public Property FullName As String

        Public ReadOnly Property Count As Integer
            Get
                Return Projects.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As Project
            Return Projects(index - 1)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Projects.GetEnumerator()
        End Function
    End Class

    Public Class Project
        Public Property Name As String
        Public Property CodeModel As CodeModel
        Public ReadOnly Property ProjectItems As New ProjectItems
    End Class

    ''' <summary>
    ''' Keeps the files added to the project, for the host to show.
    ''' </summary>
    Public Class ProjectItems
        Friend ReadOnly Files As New List(Of String)

        Public Sub AddFromFile(ByVal fileName As String)
            Files.Add(fileName)
        End Sub
    End Class

    Public Class CodeModel
        Friend ReadOnly Elements As New VCCodeElements
        Public Property Language As String

        ''' <summary>
        ''' The project's top-level elements.
        ''' </summary>
        Public ReadOnly Property CodeElements As CodeElements
            Get
                Return Elements
            End Get
        End Property
    End Class

    Public Class CodeElements
        Implements IEnumerable

        Friend ReadOnly Items As New List(Of CodeElement)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' An element of the code model; Children are what its own element holds in the solution file.
    ''' </summary>
    Public Class CodeElement
        Friend ReadOnly Children As New VCCodeElements
        Public Property Name As String
    End Class

    Public Class CodeFunction
        Inherits CodeElement
        Public ReadOnly Property CanOverride As Boolean
    End Class

    Public Class CodeClass
        Inherits CodeElement
        Public ReadOnly Property Members As CodeElements = Children
    End Class

    Public Class CodeStruct
        Inherits CodeElement
        Public ReadOnly Property Members As CodeElements = Children
    End Class

    Public Class CodeNamespace
        Inherits CodeElement
        Public ReadOnly Property Members As CodeElements = Children
    End Class

    Public Enum vsCMInfoLocation
        vsCMInfoLocationProject = 1
        vsCMInfoLocationExternal = 2
    End Enum

End Namespace
