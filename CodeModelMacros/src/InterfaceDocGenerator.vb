' Writes an HTML page that documents the interfaces of every C++ project in the open solution.
' Each interface gets one table, which lists the methods of a class that implements it, together
' with their comments. The entry sub walks projects, interfaces and classes through the Visual C++
' code model and calls the writer subs, which all append to the shared module-level StreamWriter.
' OpenFile must run first to create that writer, and CloseFile must run last to finish and close
' it. OpenInterface and CloseInterface bracket each table, with AddMethod rows written between
' them.
Imports System.IO
Imports System.Runtime.InteropServices
Imports EnvDTE
Imports Microsoft.VisualStudio.VCCodeModel

Public Module InterfaceDocGenerator
    '****************************************************************
    '* Interface Document Generator
    '*
    '* Description:
    '*
    '*    Generates html for interfaces.  
    '*    Adds a tasklist item if an interface method has no comments.
    '* 
    '* Call:    InterfaceDocGenerator
    '*          
    '* Receive: 
    '* Return:  
    '****************************************************************

    Public oFile As StreamWriter

    ''' <summary>
    ''' Any exception after the file is opened shows its message and closes the writer without the
    ''' closing HTML tags, so a partial page stays on disk.
    ''' </summary>
    Sub InterfaceDocGenerator()

        Dim oCodeModel As VCCodeModel
        Dim oCodeINTF As Microsoft.VisualStudio.VCCodeModel.VCCodeInterface
        Dim oCodeCLS As Microsoft.VisualStudio.VCCodeModel.VCCodeClass
        Dim oCodeMethod As Microsoft.VisualStudio.VCCodeModel.VCCodeFunction
        Dim strMethodName As String
        Dim oTempMethod As Microsoft.VisualStudio.VCCodeModel.VCCodeFunction
        Dim oTempINTF As Microsoft.VisualStudio.VCCodeModel.VCCodeInterface

        Try
            If DTE.Solution Is Nothing Then
                MsgBox("You must open a solution before running this macro.")
                Exit Sub
            End If

            ' Open a file.
            OpenFile("Documentation.html", "Interface Documentation")

            ' Go thru all the projects in the solution.
            Dim oProject As Project
            For Each oProject In DTE.Solution
                oCodeModel = oProject.CodeModel()

                ' Make sure it is a C++ project.
                If IsCppProject(oCodeModel) Then

                    ' Process all interfaces
                    For Each oCodeINTF In oCodeModel.Interfaces

                        OpenInterface(oCodeINTF.Name)

                        ' Only the first class whose implemented-interface list holds this
                        ' interface's name is documented, because the Exit For after its methods
                        ' ends the class search. When no class implements the interface, its table
                        ' keeps only the header row.
                        For Each oCodeCLS In oCodeModel.Classes()

                            oTempINTF = oCodeCLS.ImplementedInterfaces.Find(oCodeINTF.Name)
                            If Not (oTempINTF Is Nothing) Then
                                ' Process all methods in the interface.
                                For Each oCodeMethod In oCodeINTF.Functions()

                                    ' Property accessors are searched in the class under their
                                    ' generated names. For example, a propget method Name is
                                    ' looked up as get_Name.
                                    strMethodName = oCodeMethod.Name

                                    ' Check to see if the method is not a property.
                                    If oCodeMethod.Attributes.Find("propput") IsNot Nothing Then _
                                        strMethodName = "put_" & strMethodName
                                    If oCodeMethod.Attributes.Find("propget") IsNot Nothing Then _
                                        strMethodName = "get_" & strMethodName
                                    If oCodeMethod.Attributes.Find("propputref") IsNot Nothing Then _
                                        strMethodName = "putref_" & strMethodName

                                    ' Interface methods with no same-named function in the class
                                    ' are skipped silently. The row shows the class function's
                                    ' name and comment, not the interface's.
                                    oTempMethod = oCodeCLS.Functions.Find(strMethodName)

                                    If Not (oTempMethod Is Nothing) Then

                                        ' Add a method
                                        AddMethod(oTempMethod.Name, oTempMethod.Comment)

                                    End If

                                Next
                                Exit For
                            End If
                        Next

                        ' Close an interface
                        CloseInterface()

                    Next

                Else
                    ' A non-C++ project gets a plain text line in the page body, outside any
                    ' table.
                    oFile.WriteLine(oProject.Name & " is not a C++ project.")
                End If
            Next
            CloseFile()

        Catch ex As Exception
            MsgBox("An error occurred while generating the documentation. " & ex.Message)
            If Not (oFile Is Nothing) Then oFile.Close()
        End Try
    End Sub

    Sub OpenInterface(ByVal strInterface As String)

        ' Open a table.
        oFile.WriteLine("<TABLE cellSpacing=1 cellPadding=1 width=""80%"" border=0>")
        oFile.WriteLine("		<TR>")
        oFile.WriteLine("				<TD bgcolor=DarkBlue><FONT face=Tahoma size=5 color=White><STRONG>" & strInterface & "</STRONG></FONT></TD>")
        oFile.WriteLine("		</TR>")

    End Sub

    Sub CloseInterface()

        ' Close the table.
        oFile.WriteLine("</TABLE>")

    End Sub

    Sub AddMethod(ByVal strMethodName As String, ByVal strMethodComment As String)
        oFile.WriteLine("		<TR>")
        oFile.WriteLine("				<TD bgcolor=LightGrey><FONT face=Tahoma size=4><STRONG>" & strMethodName & "</STRONG></FONT></TD>")
        oFile.WriteLine("		</TR>")
        oFile.WriteLine("		<TR>")
        oFile.WriteLine("				<TD>" & ReplaceEOL(strMethodComment) & "</TD>")
        oFile.WriteLine("		</TR>")

    End Sub

    ''' <summary>
    ''' Appends &lt;BR&gt; after each CR-separated piece, restarting the search just past each CR
    ''' because Next adds one to the reassigned loop variable. Example: "ab" &amp; vbCr &amp; "cd"
    ''' (length 5) finds CR at 3 and appends "ab&lt;BR&gt;". Next, from 4, it finds none, uses 6,
    ''' and appends "cd&lt;BR&gt;". For CRLF text the LF stays at the start of the next piece. An
    ''' empty comment skips the loop and returns Nothing, which concatenates as empty.
    ''' </summary>
    Function ReplaceEOL(ByVal strComment As String) As String
        Dim intStartChar As Integer
        Dim intEOLChar As Integer
        Dim intLenComment As Integer
        Dim strEOL As String

        strEOL = vbCr

        intStartChar = 1
        intLenComment = Len(strComment)
        For intEOLChar = intStartChar To intLenComment

            intStartChar = intEOLChar
            intEOLChar = InStr(intEOLChar, strComment, strEOL)

            ' If no EOL, move to the end.
            If intEOLChar = 0 Then
                intEOLChar = intLenComment + 1
            End If
            ReplaceEOL = ReplaceEOL & Mid(strComment, intStartChar, (intEOLChar - intStartChar)) & "<BR>"
        Next

    End Function

    ''' <summary>
    ''' The page goes beside the solution file. "C:\Work\App.sln" keeps "C:\Work\" and adds the
    ''' name; with no backslash the name stays relative. CreateText replaces any existing file of
    ''' that name.
    ''' </summary>
    Sub OpenFile(ByVal strFileName As String, ByVal strFileTitle As String)
        Dim strFullFileName As String
        Dim strCurrentFolder As String

        ' Get the location of the solution file.
        strCurrentFolder = DTE.Solution.FullName

        ' Strip it to get the file path.
        strFullFileName = Mid(strCurrentFolder, 1, InStrRev(strCurrentFolder, "\")) & strFileName

        ' Create the file.
        oFile = System.IO.File.CreateText(strFullFileName)

        'Write the beginning.
        oFile.WriteLine("<HTML>")
        oFile.WriteLine("<HEAD>")
        oFile.WriteLine("<TITLE>" & strFileTitle & "</TITLE>")
        oFile.WriteLine("</HEAD>")
        oFile.WriteLine("<BODY>")

        ' Add the file to the project.
        DTE.Solution.Item(1).ProjectItems.AddFromFile(strFullFileName)

    End Sub

    Sub CloseFile()

        ' Write the end.
        oFile.WriteLine("</BODY>")
        oFile.WriteLine("</HTML>")

        ' Close the file.
        oFile.Close()
    End Sub

    ''' <summary>
    ''' Compares the code model's language identifier with one fixed GUID string as an exact match;
    ''' every other value returns False.
    ''' </summary>
    Function IsCppProject(ByVal oCM As CodeModel) As Boolean
        If oCM.Language = "{B5E9BD32-6D3E-4B5D-925E-8A43B79820B4}" Then
            Return True
        Else
            Return False
        End If
    End Function

End Module
