' Stands in for the IDE's C++ code model (VCCodeModel), which can't be had here: only the types and
' members that the macro projects call. The host program (Host.vb) fills them from a solution file.
Imports EnvDTE

Namespace Global.Microsoft.VisualStudio.VCCodeModel

    Public Class VCCodeElements
        Inherits CodeElements

        ''' <summary>
        ''' The first element of that name, else Nothing.
        ''' </summary>
        Public Function Find(ByVal name As String) As CodeElement
            Return Items.Find(Function(e) e.Name = name)
        End Function

        Friend Function OfKind(Of T As CodeElement)() As VCCodeElements
            Dim found As New VCCodeElements
            found.Items.AddRange(Items.OfType(Of T)())
            Return found
        End Function
    End Class

    Public Class VCCodeModel
        Inherits CodeModel

        Public ReadOnly Property Classes As VCCodeElements
            Get
                Return Elements.OfKind(Of VCCodeClass)()
            End Get
        End Property

        Public ReadOnly Property Interfaces As VCCodeElements
            Get
                Return Elements.OfKind(Of VCCodeInterface)()
            End Get
        End Property
    End Class

    Public Class VCCodeClass
        Inherits CodeClass

        Public ReadOnly Property ImplementedInterfaces As New VCCodeElements

        Public ReadOnly Property Functions As VCCodeElements
            Get
                Return Children.OfKind(Of VCCodeFunction)()
            End Get
        End Property
    End Class

    Public Class VCCodeInterface
        Inherits CodeElement

        Public ReadOnly Property Functions As VCCodeElements
            Get
                Return Children.OfKind(Of VCCodeFunction)()
            End Get
        End Property
    End Class

    Public Class VCCodeFunction
        Inherits CodeFunction

        Public Property Comment As String = ""
        Public Property IsVirtual As Boolean
        Public Property IsInjected As Boolean
        Public Property InfoLocation As vsCMInfoLocation = vsCMInfoLocation.vsCMInfoLocationProject
        Public ReadOnly Property Attributes As VCCodeElements = Children
    End Class

    ''' <summary>
    ''' Keeps the user keywords it last read, one name a line, for the host to show.
    ''' </summary>
    Public Class VCLanguageManager
        Friend ReadOnly Keywords As New List(Of String)

        Public Sub RefreshUserKeywords(ByVal fileName As String)
            Keywords.Clear()
            Keywords.AddRange(IO.File.ReadAllLines(fileName).Where(Function(l) l.Trim() <> ""))
        End Sub
    End Class

End Namespace
