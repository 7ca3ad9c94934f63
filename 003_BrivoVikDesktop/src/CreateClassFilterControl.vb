' Builds a UserControl subclass at run time as a CodeDOM graph and compiles it in memory as VB.
' The control holds one checked checkbox per class name, stacked vertically, with a "Class
' Leaders" checkbox below them. The compiler results are cached in a shared field.
' GenerateClassFilterControl must succeed before the parameterless GetNewClassFilterControl
' returns anything. The two-argument overload generates only when nothing is cached yet.
Imports System.CodeDom
Imports System.CodeDom.Compiler

Public Class CreateClassFilterControl
    ''' <summary>
    ''' Holds the last successful compilation and is shared by every caller. It stays Nothing until
    ''' a generation finishes without errors.
    ''' </summary>
    Private Shared results As CompilerResults
    Public Shared Sub GenerateClassFilterControl(classNames As String(), classIDs As String(), overwriteExisting As Boolean)
        ' Once a control has been compiled, later calls return at once and keep it, unless
        ' overwriteExisting is True.
        If results IsNot Nothing And overwriteExisting = False Then
            Exit Sub
        End If

        'An object of CodeCompileUnit is required to store all 
        'the containers that are added to the user control class
        Dim targetUnit As New CodeCompileUnit()

        'Add a new namespace and add 
        'the reference of System namespace 
        Dim targetNamespace As New CodeNamespace("MyControls")
        targetNamespace.Imports.Add(New CodeNamespaceImport("System"))
        targetNamespace.Imports.Add(New CodeNamespaceImport("System.Drawing"))
        targetNamespace.Imports.Add(New CodeNamespaceImport("System.Windows.Forms"))
        targetNamespace.Imports.Add(New CodeNamespaceImport("DevComponents"))
        targetNamespace.Imports.Add(New CodeNamespaceImport("DevComponents.DotNetBar"))
        targetNamespace.Imports.Add(New CodeNamespaceImport("DevComponents.DotNetBar.Controls"))
        targetUnit.Namespaces.Add(targetNamespace)

        'Declare a user control and add a base type of UserControl  
        Dim target As New CodeTypeDeclaration("CategoryFilterControl")
        target.BaseTypes.Add(GetType(UserControl))
        targetNamespace.Types.Add(target)

        Dim constructor As CodeConstructor = New CodeConstructor()
        ' New CodeExpression(-1) {} is an empty argument array, so the generated constructor calls
        ' InitializeComponent with no arguments.
        constructor.Statements.Add(New CodeMethodInvokeExpression(New CodeThisReferenceExpression(), "InitializeComponent",
                                                               New CodeExpression(-1) {}))
        constructor.Attributes = MemberAttributes.Public
        target.Members.Add(constructor)


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' Code to create the "InitializeComponent" method.
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim InitializeComponentMethod As CodeMemberMethod = New CodeMemberMethod()
        InitializeComponentMethod.Name = "InitializeComponent"
        InitializeComponentMethod.ReturnType = New CodeTypeReference(GetType(Void))
        InitializeComponentMethod.Statements.Add(New CodeMethodInvokeExpression(New CodeThisReferenceExpression(), "SuspendLayout", New CodeExpression(-1) {}))

        '' Create the checklist for Class Leaders
        If classNames IsNot Nothing Then
            ' An empty classNames array gives a zero-length array here, so the loop runs zero
            ' times and only the Class Leaders checkbox is generated, at y = 8.
            Dim classNameControlNames = New String(classNames.Count() - 1) {}
            Dim i As Integer
            For i = 0 To classNames.Count() - 1
                ' Any character that is not a letter or digit becomes an underscore and the index is
                ' appended, so each class name forms a valid, unique field name, e.g. "GT-3 Pro" at
                ' index 0 gives chb_GT_3_Pro_0.
                classNameControlNames(i) = New String(classNames(i).Select(Function(c) If(Char.IsLetterOrDigit(c), c, "_"c)).ToArray()) & "_" & i.ToString()
                classNameControlNames(i) = classNameControlNames(i).Replace(" ", "_")

                ' Create the field to store the checkbox
                Dim fld2 As New CodeMemberField(GetType(CheckBox), "chb_" & classNameControlNames(i))
                target.Members.Add(fld2)

                '' Create the checkbox, define its persistent properties
                InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodeVariableReferenceExpression("chb_" & classNameControlNames(i)), New CodeObjectCreateExpression(GetType(CheckBox), New CodeExpression(-1) {})))
                InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("chb_" & classNameControlNames(i)), "Text"), New CodePrimitiveExpression(classNames(i))))
                InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("chb_" & classNameControlNames(i)), "Tag"), New CodePrimitiveExpression("CLASS_SELECTION_CHECK_BOX")))
                InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("chb_" & classNameControlNames(i)), "Checked"), New CodePrimitiveExpression(True)))
                InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("chb_" & classNameControlNames(i)), "Location"), New CodeObjectCreateExpression(GetType(Point), New CodePrimitiveExpression(8), New CodePrimitiveExpression(8 + 23 * i))))
                InitializeComponentMethod.Statements.Add(New CodeMethodInvokeExpression(New CodePropertyReferenceExpression(New CodeThisReferenceExpression(), "Controls"), "Add", New CodeVariableReferenceExpression("chb_" & classNameControlNames(i))))
            Next i

            ' Create the field to store the Class Leader checkbox
            Dim fld As New CodeMemberField(GetType(CheckBox), "chb_ClassLeaders")
            ' Class Leaders sits directly below the last class checkbox. With three names, the
            ' class boxes are at y 8, 31 and 54, and this one is at 8 + 23 * 3 = 77.
            target.Members.Add(fld)

            '' Create the Class Leaders checkbox, define its persistent properties
            InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodeVariableReferenceExpression("chb_ClassLeaders"), New CodeObjectCreateExpression(GetType(CheckBox), New CodeExpression(-1) {})))
            InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("chb_ClassLeaders"), "Text"), New CodePrimitiveExpression("Class Leaders")))
            InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("chb_ClassLeaders"), "Tag"), New CodePrimitiveExpression("CLASS_LEADER_SELECTION_CHECK_BOX")))
            InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("chb_ClassLeaders"), "Checked"), New CodePrimitiveExpression(True)))
            InitializeComponentMethod.Statements.Add(
                    New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("chb_ClassLeaders"), "Location"), New CodeObjectCreateExpression(GetType(Point), New CodePrimitiveExpression(8), New CodePrimitiveExpression(8 + 23 * classNames.Count()))))
            InitializeComponentMethod.Statements.Add(New CodeMethodInvokeExpression(New CodePropertyReferenceExpression(New CodeThisReferenceExpression(), "Controls"), "Add", New CodeVariableReferenceExpression("chb_ClassLeaders")))
        End If

        '' Finish the code to create the "InitializeComponent" method.
        InitializeComponentMethod.Statements.Add(New CodeMethodInvokeExpression(New CodeThisReferenceExpression(), "ResumeLayout", New CodePrimitiveExpression(False)))
        ' The ResumeLayout(False) added above closes the SuspendLayout that opens the method, so
        ' layout runs once after all checkboxes are added.
        target.Members.Add(InitializeComponentMethod)

        '' Add the control to the CodeDom and compile it as VB code
        Dim codeProvider = New VBCodeProvider()
        Dim icc As ICodeCompiler = DirectCast(codeProvider.CreateGenerator(), ICodeCompiler)
        ' The generated code is compiled against these framework assemblies.
        Dim param = New CompilerParameters(New String() {"System.dll", "System.Windows.Forms.dll", "System.Drawing.dll"})
        param.GenerateInMemory = True
        param.OutputAssembly = "AutoGenerated"
        Dim compiled = icc.CompileAssemblyFromDom(param, targetUnit)
        ' Any error that is not a warning throws with its text before results is assigned, so a
        ' failed regeneration leaves any earlier control in place.
        For Each CompilerError As CompilerError In compiled.Errors
            If Not CompilerError.IsWarning Then
                Throw New InvalidOperationException(CompilerError.ToString())
            End If
        Next CompilerError
        results = compiled
    End Sub

    Public Shared Function GetNewClassFilterControl() As Control
        If results IsNot Nothing Then
            ' Each call creates a new, independent instance by looking up the generated type by
            ' its full name. Its constructor runs InitializeComponent.
            Return DirectCast(Activator.CreateInstance(results.CompiledAssembly.GetType("MyControls.CategoryFilterControl")), Control)
        End If
        ' Returns Nothing when no compilation has succeeded yet.
        Return Nothing
    End Function

    Public Shared Function GetNewClassFilterControl(classNames As String(), classIDs As String()) As Control
        If results Is Nothing Then
            ' Passing False means the names given here are used only for the first build. After
            ' that, only a call to GenerateClassFilterControl with True rebuilds the control.
            GenerateClassFilterControl(classNames, classIDs, False)
        End If
        Return GetNewClassFilterControl()
    End Function
End Class
