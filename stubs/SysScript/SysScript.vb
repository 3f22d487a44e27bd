' Stand-in for the maker's script engine (Fennoza.SysScript), which lies outside this repository.
' SysScript compiles a Visual Basic source with Roslyn (Microsoft.CodeAnalysis.VisualBasic) against
' the running assemblies and the added references, and runs it.
'
' The contract between a script body and this engine: the body declares
'     Public Class Script
'         Public Shared Function Main(objSvc As Fennoza.AWSysBase.SysServer, oParas() As Object, oArgs() As Object) As Object
' and Running calls Script.Main with the service, the parameters and the arguments it is given.
Imports System.IO
Imports System.Reflection
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace Fennoza.SysScript

    Public Class SysScript
        Private ReadOnly colReferences As New List(Of String)

        ''' <summary>bDebug keeps the compiled script's debug information.</summary>
        Public Sub New(bDebug As Boolean)
            bKeepDebug = bDebug
        End Sub

        Private ReadOnly bKeepDebug As Boolean

        Public Property SourceCode As String = ""

        ''' <summary>Adds an assembly file the script is compiled against.</summary>
        Public Sub AddReference(strAssemblyPath As String)
            colReferences.Add(strAssemblyPath)
        End Sub

        ''' <summary>Compiles SourceCode and calls Script.Main(objSvc, oParas, oArgs); throws with the compiler's messages when it does not compile.</summary>
        Public Function Running(objSvc As Object, oParas() As Object, oArgs() As Object) As Object
            Dim objTree As SyntaxTree = VisualBasicSyntaxTree.ParseText(SourceCode)
            Dim colRefs As New List(Of MetadataReference)
            For Each objAsm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If Not objAsm.IsDynamic AndAlso objAsm.Location.Length > 0 Then colRefs.Add(MetadataReference.CreateFromFile(objAsm.Location))
            Next
            For Each strPath As String In colReferences
                colRefs.Add(MetadataReference.CreateFromFile(strPath))
            Next
            Dim objOptions As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optionStrict:=OptionStrict.Off,
                                                                optimizationLevel:=If(bKeepDebug, OptimizationLevel.Debug, OptimizationLevel.Release),
                                                                globalImports:=GlobalImport.Parse("System", "System.Data", "System.Collections.Generic", "Microsoft.VisualBasic"))
            Dim objCompilation = VisualBasicCompilation.Create("SysScript" & Guid.NewGuid().ToString("N"), {objTree}, colRefs, objOptions)
            Using objStream As New MemoryStream
                Dim objResult = objCompilation.Emit(objStream)
                If Not objResult.Success Then
                    Throw New InvalidOperationException(String.Join(Environment.NewLine, objResult.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error).Select(Function(d) d.ToString())))
                End If
                Dim objType As Type = Assembly.Load(objStream.ToArray()).GetType("Script", True)
                Return objType.GetMethod("Main").Invoke(Nothing, {objSvc, oParas, oArgs})
            End Using
        End Function
    End Class

    ''' <summary>The helper handed to a script as its first argument.</summary>
    Public Class SysBaseAjax
    End Class

End Namespace
