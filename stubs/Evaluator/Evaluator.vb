' A small stand-in for the outside library Evaluator, written from its callers (BELSAZO.Script frmScript): it compiles one
' Visual Basic method in memory with Roslyn's Visual Basic compiler and invokes it through reflection.
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

''' <summary>
''' Describes Visual Basic: the module that holds the method and the namespaces imported for it.
''' </summary>
Public Class VBLanguage
    Friend ReadOnly Property Namespaces As String() = {"System", "System.Collections.Generic", "System.Linq", "Microsoft.VisualBasic"}

    ' One header line, so line N of the full source is line N of the method code.
    Friend Function WrapMethod(ByVal code As String) As String
        Return "Public Module VirtualModule" & Environment.NewLine & code & Environment.NewLine & "End Module"
    End Function
End Class

Public Class Eval
    ''' <summary>
    ''' Compiles code (a whole method) against the given assemblies and returns it ready to invoke.
    ''' The compiler argument is kept for its callers; Roslyn does the compiling.
    ''' </summary>
    Public Shared Function CreateVirtualMethod(ByVal compiler As ICodeCompiler, ByVal code As String, ByVal methodName As String, ByVal language As VBLanguage, ByVal debug As Boolean, ByVal ParamArray references() As String) As MethodResults
        Dim c_Framework As String = Path.GetDirectoryName(GetType(Object).Assembly.Location)
        Dim c_Paths = references.Concat({"mscorlib.dll", "System.dll", "System.Core.dll", "Microsoft.VisualBasic.dll"}.Select(Function(f) Path.Combine(c_Framework, f)))
        Dim c_References = c_Paths.GroupBy(Function(p) Path.GetFileName(p).ToLower).Select(Function(g) MetadataReference.CreateFromFile(g.First))

        Dim c_Options As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, globalImports:=GlobalImport.Parse(language.Namespaces), optionStrict:=OptionStrict.Off, optimizationLevel:=If(debug, OptimizationLevel.Debug, OptimizationLevel.Release))
        Dim c_Compilation = VisualBasicCompilation.Create("VirtualAssembly_" & Guid.NewGuid.ToString("N"), {VisualBasicSyntaxTree.ParseText(language.WrapMethod(code))}, c_References, c_Options)

        Using ms As New MemoryStream
            Dim c_Result = c_Compilation.Emit(ms)
            If Not c_Result.Success Then
                Throw New CompilationException(c_Result.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error))
            End If
            Dim c_Assembly As Assembly = Assembly.Load(ms.ToArray)
            Return New MethodResults(c_Assembly.GetType("VirtualModule").GetMethod(methodName))
        End Using
    End Function
End Class

Public Class MethodResults
    Private m_Method As MethodInfo

    Public Sub New(ByVal method As MethodInfo)
        m_Method = method
    End Sub

    ''' <summary>
    ''' Runs the method; whatever it throws comes wrapped in a TargetInvocationException.
    ''' </summary>
    Public Function Invoke(ByVal ParamArray args() As Object) As Object
        Return m_Method.Invoke(Nothing, args)
    End Function
End Class

Public Class CompilationException : Inherits Exception

    ' The method code starts with the Function header that the caller wraps around the script: its line N + 1 is the
    ' script's line N.
    Public Sub New(ByVal errors As IEnumerable(Of Diagnostic))
        MyBase.New(String.Join(Environment.NewLine, errors.Select(Function(d) "Line " & (d.Location.GetLineSpan.StartLinePosition.Line - 1) & ": " & d.Id & ": " & d.GetMessage)))
    End Sub

    ' Lists the compiler errors, one a line.
    Public Overrides Function ToString() As String
        Return Message
    End Function
End Class
