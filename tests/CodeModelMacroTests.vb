Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports MacroHost
Imports Xunit

''' <summary>
''' The three code-model macros, run by the host program on a solution file in a folder of their own.
''' </summary>
Public Class CodeModelMacroTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test gets its own empty
    ''' folder under the temp path.
    ''' </summary>
    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Dispose restores this directory before it deletes the folder, so the process is not left in
    ''' a folder that no longer exists.
    ''' </summary>
    Private ReadOnly m_WasIn As String = Environment.CurrentDirectory
    ''' <summary>
    ''' Output is a StringWriter, so Run can hand back everything the host wrote as one string
    ''' through ToString.
    ''' </summary>
    Private ReadOnly m_Host As New Host With {.Output = New StringWriter}
    ''' <summary>
    ''' The text of each dialog the macro opened, in the order AnswerDialogs closed them.
    ''' </summary>
    Private ReadOnly m_Dialogs As New List(Of String)

    ''' <summary>
    ''' The solution the macros read. CShape and CCircle both implement IShape, and IUnused has no
    ''' implementer. The &amp;#13; in Draw's comment becomes a lone carriage return. The second
    ''' project's Language differs from the first, and the documentation test expects it to be
    ''' reported as not a C++ project.
    ''' </summary>
    Private ReadOnly m_Shapes As XElement =
        <Solution>
            <Project Name="Shapes" Language="{B5E9BD32-6D3E-4B5D-925E-8A43B79820B4}">
                <Interface Name="IShape">
                    <Function Name="Draw"/>
                    <Function Name="Color"><Attribute Name="propget"/></Function>
                    <Function Name="Size"><Attribute Name="propput"/></Function>
                    <Function Name="Erase"/>
                </Interface>
                <Interface Name="IUnused"/>
                <Class Name="CBase"/>
                <Class Name="CShape" Implements="IShape">
                    <Function Name="Draw" Comment="Draws it.&#13;Twice." IsVirtual="true"/>
                    <Function Name="get_Color" Comment="Gives the colour."/>
                    <Function Name="put_Size" Comment="Sets the size." IsVirtual="true" IsInjected="true"/>
                </Class>
                <Class Name="CCircle" Implements="IShape">
                    <Function Name="Draw" Comment="Draws a circle."/>
                </Class>
                <Namespace Name="Geo">
                    <Struct Name="Point">
                        <Function Name="Move" IsVirtual="true"/>
                        <Function Name="Hide" IsVirtual="true" InfoLocation="External"/>
                    </Struct>
                </Namespace>
            </Project>
            <Project Name="Scripts" Language="{B5E9BD33-6D3E-4B5D-925E-8A43B79820B4}"/>
        </Solution>

    ''' <summary>
    ''' Making the folder current means the relative paths Solution.xml and Documentation.html, and
    ''' whatever the macros write, land inside it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(m_Folder)
        Environment.CurrentDirectory = m_Folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = m_WasIn
        Directory.Delete(m_Folder, True)
    End Sub

    ''' <summary>
    ''' Runs the macro as MacroHost does, on the solution if one is given, and answers each dialog
    ''' it opens, keeping its text in m_Dialogs. Gives what the host shows.
    ''' </summary>
    Private Function Run(ByVal macro As String, Optional ByVal solution As XElement = Nothing) As String
        ' With no solution, DTE.Solution stays Nothing, which the no-solution tests rely on.
        If solution IsNot Nothing Then
            solution.Save("Solution.xml")
            m_Host.OpenSolution("Solution.xml")
        End If
        ' Load has to come first: it runs the project's _Startup, which binds the DTE the macro
        ' uses.
        m_Host.Load(MacroProjectTests.PartFile("CodeModelMacros"))
        ' A Forms timer ticks through the message loop that a modal message box runs, so
        ' AnswerDialogs runs on this thread while the macro waits inside the dialog.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub() AnswerDialogs()
            timer.Start()
            m_Host.Run(macro)
        End Using
        ' Show and Unload follow the macro as in MacroHost.Main, so the returned text holds any
        ' stop line, the user keywords, the added files and the Task List, in that order.
        m_Host.Show()
        m_Host.Unload()
        Return m_Host.Output.ToString()
    End Function

    Private Sub AnswerDialogs()
        ' The list is copied because closing a form changes OpenForms during the loop; closing the
        ' dialog lets the waiting macro go on.
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            ' Mono's message box draws its text itself and keeps it in this field.
            m_Dialogs.Add(form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form))
            form.Close()
        Next
    End Sub

    <Fact>
    Public Sub InterfaceDocGeneratorDocumentsEachInterfaceFromItsFirstImplementer()
        ' Only CShape, the first implementer, gives IShape its functions, so CCircle's Draw is
        ' absent; IUnused still gets a heading.
        Dim shown As String = Run("InterfaceDocGenerator.InterfaceDocGenerator", m_Shapes)

        Dim page As String = File.ReadAllText("Documentation.html")
        Dim names = Regex.Matches(page, "<STRONG>(.*?)</STRONG>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)
        Assert.Equal({"IShape", "Draw", "get_Color", "put_Size", "IUnused"}, names)
        ' ReplaceEOL turns "Draws it." CR "Twice." into "Draws it.<BR>Twice.<BR>".
        Assert.Contains("<TD>Draws it.<BR>Twice.<BR></TD>", page)
        Assert.Contains("Scripts is not a C++ project.", page)
        Assert.EndsWith("</HTML>" & Environment.NewLine, page)
        Assert.Contains("Added to Shapes: Documentation.html", shown)
        Assert.Empty(m_Dialogs)
    End Sub

    <Fact>
    Public Sub InterfaceDocGeneratorWithNoSolutionSaysSoAndWritesNothing()
        Run("InterfaceDocGenerator.InterfaceDocGenerator")

        Assert.Equal({"You must open a solution before running this macro."}, m_Dialogs)
        Assert.False(File.Exists("Documentation.html"))
    End Sub

    <Fact>
    Public Sub VirtualFunctionFinderMarksAndCountsTheVirtualFunctionsOfTheProject()
        ' The test expects only Draw and Move to be counted and marked: put_Size is virtual but
        ' injected, and Hide is virtual but external.
        Dim shown As String = Run("VirtualFunctionFinder.MainVirtualFunctionFinder", m_Shapes)

        Assert.Equal({"Found  2 virtual functions."}, m_Dialogs)
        Dim tasks As String() = shown.Substring(shown.IndexOf("Task List:")).Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"Task List:",
                      "  CShape::Draw  TODO: VirtualFunctionFinder: This is virtual function!  Draws it." & vbCr & "Twice.",
                      "  Point::Move  TODO: VirtualFunctionFinder: This is virtual function!  "}, tasks)
    End Sub

    <Fact>
    Public Sub UsertypeHandsTheFirstProjectsClassNamesToTheIDE()
        Dim shown As String = Run("UserTypeGenerator.Usertype", m_Shapes)

        ' Only classes are handed over, in file order; interfaces, the namespace and the struct
        ' are not.
        Assert.StartsWith("User keywords: CBase CShape CCircle" & Environment.NewLine, shown)
        Assert.False(File.Exists("c:\usertype.dat"))
        Assert.Empty(m_Dialogs)
    End Sub

    <Fact>
    Public Sub UsertypeWithNoProjectSaysSo()
        ' An empty Solution element gives a solution with no projects.
        Run("UserTypeGenerator.Usertype", <Solution/>)

        Assert.Equal({"You must have a C++ project as the first project in the solution."}, m_Dialogs)
        Assert.False(File.Exists("c:\usertype.dat"))
    End Sub

    <Fact>
    Public Sub ReplaceEOLEndsEachLineWithABreak()
        Assert.Equal("a<BR>", CodeModelMacros.InterfaceDocGenerator.ReplaceEOL("a"))
        ' Each CR ends a line with <BR>, and so does the end of the text; two CRs in a row give an
        ' empty line. An empty string gives Nothing.
        Assert.Equal("ab<BR>c<BR>", CodeModelMacros.InterfaceDocGenerator.ReplaceEOL("ab" & vbCr & "c"))
        Assert.Equal("a<BR><BR>b<BR>", CodeModelMacros.InterfaceDocGenerator.ReplaceEOL("a" & vbCr & vbCr & "b"))
        Assert.Null(CodeModelMacros.InterfaceDocGenerator.ReplaceEOL(""))
    End Sub
End Class
