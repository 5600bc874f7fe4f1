Imports System.Runtime.InteropServices
Imports EnvDTE
Imports Microsoft.VisualStudio.VCCodeModel


Public Module VirtualFunctionFinder

    ' Global Variables
    Private nChangeCount As Integer

    '****************************************************************************
    '* Virtual Function Finder
    '*
    '* Description: 
    '*    
    '*    ************************ IMPORTANT NOTE **************************
    '*    
    '*    This macro destroys comments that are beside or above functions.
    '*    Insert this macro into your project, run it, and then save your
    '*    code only if you agree with this destruction.
    '*
    '*    Finds VC functions that are virtual, but don't have the 'virtual' 
    '*    keyword in its declaration. For example:
    '*    
    '*    class A
    '*    {
    '*    public:
    '*        void Foo() {}
    '*    };
    '*
    '*    class B: public A
    '*    {
    '*    public:
    '*        void Foo() {}   // Virtual function. Add 'virtual' keyword.
    '*    };
    '*
    '*
    '*    The program adds a TaskList Item to all functions 
    '*    that are virtual but don't have the virtual keyword in its declaration
    '*    ( So, they should).  
    '*
    '*    After the program executes, open the Task List and check
    '*    each item.
    '*
    '*****************************************************************************

    Sub MainVirtualFunctionFinder()
        ' Index 1 is the first project in the solution, since DTE collections start at 1.
        VirtualFunctionFinder(1)
    End Sub

    '****************************************************************
    '* virtual function finder function.
    '*
    '* Call:    VirtualFunctionFinder( iProject ) 
    '*          
    '* Receive: project index
    '* Return:  
    '****************************************************************

    Sub VirtualFunctionFinder(ByVal project As Integer)
        Dim oCM As CodeModel
        Dim oCE As CodeElement

        ' The counter is module-level and keeps its value between runs, so it must be reset here.
        nChangeCount = 0

        Try
            oCM = DTE.Solution.Item(project).CodeModel

            For Each oCE In oCM.CodeElements
                If TypeOf oCE Is CodeFunction Then
                    CheckFunction(oCE)
                ElseIf TypeOf oCE Is CodeClass Then
                    CheckClass(oCE)
                ElseIf TypeOf oCE Is CodeNamespace Then
                    CheckNamespace(oCE)
                ElseIf TypeOf oCE Is CodeStruct Then
                    CheckStruct(oCE)
                End If
            Next

        Catch ex As Exception
            MsgBox("VirtualFunctionFinder " & ex.Message)
        End Try
        ' This is shown even after an error. In that case it reports only the functions changed
        ' before the failure.
        MsgBox("Found " & Str(nChangeCount) & " virtual functions.")
    End Sub

    '****************************************************************
    '* Check Namespace function.
    '*
    '* Call:    CheckNamespace( a namespace object) 
    '*          
    '* Receive: object
    '* Return:  
    '****************************************************************'

    Sub CheckNamespace(ByVal oCodeNamespace As CodeNamespace)
        Dim oCE As CodeElement

        Try
            ' Each helper catches its own errors. A failure inside one member ends only this loop,
            ' and the caller's loop goes on with its next element.
            For Each oCE In oCodeNamespace.Members
                If TypeOf oCE Is CodeFunction Then
                    CheckFunction(oCE)
                ElseIf TypeOf oCE Is CodeClass Then
                    CheckClass(oCE)
                ElseIf TypeOf oCE Is CodeNamespace Then
                    CheckNamespace(oCE)
                ElseIf TypeOf oCE Is CodeStruct Then
                    CheckStruct(oCE)
                End If
            Next
        Catch ex As Exception
            MsgBox("CheckNamespace " & ex.Message)
        End Try
    End Sub

    '****************************************************************
    '* Check Class function.
    '*
    '* Call:    CheckClass( a class object) 
    '*          
    '* Receive: object
    '* Return:  
    '****************************************************************'

    Sub CheckClass(ByVal oCodeClass As CodeClass)
        Dim oCF As CodeElement

        Try
            ' Classes and structs are followed into nested classes and structs only. Namespaces
            ' are not looked for here.
            For Each oCF In oCodeClass.Members
                If TypeOf oCF Is CodeFunction Then
                    CheckFunction(oCF)
                ElseIf TypeOf oCF Is CodeClass Then
                    CheckClass(oCF)
                ElseIf TypeOf oCF Is CodeStruct Then
                    CheckStruct(oCF)
                End If
            Next
        Catch ex As Exception
            MsgBox("CheckClass " & ex.Message)
        End Try
    End Sub

    '****************************************************************
    '* Check Struct function.
    '*
    '* Call:    CheckStruct( a struct object) 
    '*          
    '* Receive: object
    '* Return:  
    '****************************************************************'

    Sub CheckStruct(ByVal cs As CodeStruct)
        Dim oCF As CodeElement

        Try
            For Each oCF In cs.Members
                If TypeOf oCF Is CodeFunction Then
                    CheckFunction(oCF)
                ElseIf TypeOf oCF Is CodeClass Then
                    CheckClass(oCF)
                ElseIf TypeOf oCF Is CodeStruct Then
                    CheckStruct(oCF)
                End If
            Next
        Catch ex As Exception
            MsgBox("CheckStruct " & ex.Message)
        End Try
    End Sub

    '****************************************************************
    '* Check Function function.
    '*
    '* Call:    CheckFunction( a function object) 
    '*          
    '* Receive: object
    '* Return:  
    '****************************************************************'

    Sub CheckFunction(ByVal oCodeFunction As CodeFunction)
        Dim vcCodeFunction As VCCodeFunction
        Try

            ' VC functions report virtuality directly through IsVirtual. Other code models are
            ' checked through CanOverride instead.
            If TypeOf oCodeFunction Is VCCodeFunction Then
                vcCodeFunction = oCodeFunction
                If vcCodeFunction.IsVirtual Then
                    AddToTaskList(vcCodeFunction)
                End If
            Else
                If oCodeFunction.CanOverride Then
                    AddToTaskList(oCodeFunction)
                End If
            End If

        Catch ex As Exception
            MsgBox("CheckFunction " & ex.Message)
        End Try
    End Sub

    '****************************************************************
    '* Add To Task List function.
    '*
    '* Call:    AddToTaskList( a virtual function code model object) 
    '*          
    '* Receive: object
    '* Return:  
    '****************************************************************'

    Sub AddToTaskList(ByVal oCodeFunction As VCCodeFunction)
        Try
            ' Only functions located in the project are changed. Those found outside it, such as
            ' in external headers, are left alone.
            If oCodeFunction.InfoLocation = vsCMInfoLocation.vsCMInfoLocationProject Then
                ' Injected functions are skipped and not counted.
                If oCodeFunction.IsInjected Then
                    'New Function.
                Else
                    oCodeFunction.Comment = "TODO: VirtualFunctionFinder: This is virtual function! " & vbCrLf & oCodeFunction.Comment
                    ' This is counted only when a comment was actually written.
                    nChangeCount = nChangeCount + 1
                End If
            End If
        Catch ex As Exception
            MsgBox("AddToTaskList " & ex.Message)
        End Try
    End Sub

End Module
