Imports System.IO
Imports System.Runtime.InteropServices
Imports EnvDTE
Imports Microsoft.VisualStudio.VCCodeModel

Public Module UserTypeGenerator

    '****************************************************************
    '* Usertype generator.
    '*
    '* Description:
    '*
    '*    Builds usertype.dat from a C++ project's classes.
    '*    Adds the commands to load usertype.dat into the Visual Studio
    '*    development environment.
    '*
    '* Call:    UserType
    '*          
    '* Receive: 
    '* Return:  
    '****************************************************************

    Sub Usertype()
        ' The writer must be closed before RefreshUserKeywords runs, so that every name is on
        ' disk. The file is needed only for that call and is deleted afterwards.
        Try
            ' Check for a valid project
            If DTE.Solution.Count < 1 Then
                ' Item(1) below needs at least one project to exist.
                MsgBox("You must have a C++ project as the first project in the solution.")
                Return
            End If

            'Get the code model to collect all the classes in the solution.
            Dim oCM As VCCodeModel
            oCM = DTE.Solution.Item(1).CodeModel

            'Create a file
            Dim oSW As StreamWriter
            ' One class name is written per line, and each line is taken as a user keyword to
            ' highlight.
            oSW = System.IO.File.CreateText("c:\usertype.dat")

            ' Get all the classes in the solution.
            Dim oCodeClass As VCCodeClass
            For Each oCodeClass In oCM.Classes
                oSW.WriteLine(oCodeClass.Name)
            Next

            'Close the file.
            oSW.Close()

            ' Tell the environment about the new usertype file and close
            DTE.VCLanguageManager.RefreshUserKeywords("c:\usertype.dat")

            ' Delete the file.
            System.IO.File.Delete("c:\usertype.dat")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

End Module
