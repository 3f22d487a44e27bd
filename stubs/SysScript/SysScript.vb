' Stand-in for the maker's script engine (Fennoza.SysScript), which lies outside this repository.
' SysScript compiles a Visual Basic source with Roslyn (Microsoft.CodeAnalysis.VisualBasic) against
' the running assemblies (the loaded ones and the platform's trusted assemblies) and the added
' references, and runs it.
'
' The contract between a script body and this engine: the body is a whole Visual Basic file that declares
'     Public Class Script
'         Public Shared Function Main(objSvc As Fennoza.AWSysBase.SysServer, oParas() As Object, oArgs() As Object) As Object
' and Running(objSvc, oParas, oArgs) calls Script.Main(objSvc, oParas, oArgs) and returns what it returns.
' The body compiles with Option Strict Off and the imports System, System.Data, System.Collections.Generic
' and Microsoft.VisualBasic; a body that does not compile makes Running throw with the compiler's errors.
Imports System.IO
Imports System.Reflection
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace Fennoza.SysScript

    Public Class SysScript
        Private ReadOnly colReferences As New List(Of String)

        ''' <summary>The caller asks for a debug build (bDebug True): the script is compiled without optimizations.</summary>
        Public Sub New(bDebug As Boolean)
        End Sub

        Public Property SourceCode As String = ""

        ''' <summary>Adds an assembly file the script is compiled against. Callers name Windows paths under a
        ''' web site's bin\ folder: the separators are read as this machine's, and where that bin folder does
        ''' not exist the file is taken from the folder above it (a program's own folder).</summary>
        Public Sub AddReference(strAssemblyPath As String)
            Dim strPath As String = strAssemblyPath.Replace("\"c, Path.DirectorySeparatorChar)
            Dim strDir As String = Path.GetDirectoryName(strPath)
            If Not Directory.Exists(strDir) Then strPath = Path.Combine(Path.GetDirectoryName(strDir), Path.GetFileName(strPath))
            colReferences.Add(strPath)
        End Sub

        ''' <summary>Compiles SourceCode and calls Script.Main(objSvc, oParas, oArgs); throws with the compiler's messages when it does not compile.</summary>
        Public Function Running(objSvc As Object, oParas() As Object, oArgs() As Object) As Object
            Dim colPaths As New HashSet(Of String)(CStr(AppContext.GetData("TRUSTED_PLATFORM_ASSEMBLIES")).Split(Path.PathSeparator, StringSplitOptions.RemoveEmptyEntries))
            For Each objAsm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If Not objAsm.IsDynamic AndAlso objAsm.Location.Length > 0 Then colPaths.Add(objAsm.Location)
            Next
            colPaths.UnionWith(colReferences)
            Dim objOptions As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optionStrict:=OptionStrict.Off,
                                                                optimizationLevel:=OptimizationLevel.Debug,
                                                                globalImports:=GlobalImport.Parse("System", "System.Data", "System.Collections.Generic", "Microsoft.VisualBasic"))
            Dim objCompilation = VisualBasicCompilation.Create("SysScript" & Guid.NewGuid().ToString("N"), {VisualBasicSyntaxTree.ParseText(SourceCode)},
                                                               colPaths.Select(Function(s) MetadataReference.CreateFromFile(s)), objOptions)
            Using objStream As New MemoryStream
                Dim objResult = objCompilation.Emit(objStream)
                If Not objResult.Success Then
                    Throw New InvalidOperationException(String.Join(Environment.NewLine, objResult.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error).Select(Function(d) d.ToString())))
                End If
                Dim objType As Type = Assembly.Load(objStream.ToArray()).GetType("Script", True)
                Return objType.GetMethod("Main").Invoke(Nothing, BindingFlags.DoNotWrapExceptions, Nothing, {objSvc, oParas, oArgs}, Nothing)
            End Using
        End Function
    End Class

    ''' <summary>The helper handed to a script as its first argument; the project only creates it.</summary>
    Public Class SysBaseAjax
    End Class

End Namespace
