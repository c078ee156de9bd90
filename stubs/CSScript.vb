' Stand-in for CS-Script, which no registry serves: only the members that this project calls.
' Roslyn compiles the scripts (C# for .cs files, Visual Basic for .vb files).
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports Microsoft.CodeAnalysis

Namespace csscript

  Public NotInheritable Class CSSEnvironment

    ''' <summary>
    ''' Makes the folder the script engine works in. Load writes each assembly to the file it is
    ''' given, so nothing else here needs the folder.
    ''' </summary>
    Public Shared Sub SetScriptTempDir(path As String)
      Directory.CreateDirectory(path)
    End Sub

  End Class

End Namespace

Namespace CSScriptLibrary

  Public NotInheritable Class Settings
    Public InMemoryAsssembly As Boolean
    Public OptimisticConcurrencyModel As Boolean
  End Class

  Public NotInheritable Class CSScript

    Public Shared CacheEnabled As Boolean = True
    Public Shared KeepCompilingHistory As Boolean
    Public Shared ShareHostRefAssemblies As Boolean
    Public Shared ReadOnly GlobalSettings As New Settings()

    ''' <summary>Assemblies loaded by Load in this process, by full file name.</summary>
    Private Shared ReadOnly Loaded As New ConcurrentDictionary(Of String, Assembly)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Compiles <paramref name="scriptFile"/> into <paramref name="assemblyFile"/> and loads it.
    ''' With CacheEnabled, an assembly already loaded or already on disk is not compiled again.
    ''' </summary>
    Public Shared Function Load(scriptFile As String, assemblyFile As String, debugBuild As Boolean, ParamArray refAssemblies As String()) As Assembly
      assemblyFile = Path.GetFullPath(assemblyFile)
      Dim asm As Assembly = Nothing
      If CacheEnabled AndAlso Loaded.TryGetValue(assemblyFile, asm) Then Return asm
      If Not (CacheEnabled AndAlso File.Exists(assemblyFile)) Then Compile(scriptFile, assemblyFile, debugBuild, refAssemblies)
      Dim pdbFile As String = Path.ChangeExtension(assemblyFile, ".pdb")
      asm = If(GlobalSettings.InMemoryAsssembly,
        Assembly.Load(File.ReadAllBytes(assemblyFile), If(File.Exists(pdbFile), File.ReadAllBytes(pdbFile), Nothing)),
        Assembly.LoadFrom(assemblyFile))
      Return Loaded.GetOrAdd(assemblyFile, asm)
    End Function

    Private Shared Sub Compile(scriptFile As String, assemblyFile As String, debugBuild As Boolean, refAssemblies As String())
      Dim code As String = File.ReadAllText(scriptFile)
      Dim references As New Dictionary(Of String, MetadataReference)(StringComparer.OrdinalIgnoreCase)
      Dim files As IEnumerable(Of String) = refAssemblies
      If ShareHostRefAssemblies Then
        files = files.Concat(From a In AppDomain.CurrentDomain.GetAssemblies()
                             Where Not a.IsDynamic AndAlso Not String.IsNullOrEmpty(a.Location)
                             Select a.Location)
      End If
      For Each file As String In files
        Dim name As String = Path.GetFileName(file)
        If Not references.ContainsKey(name) Then references.Add(name, MetadataReference.CreateFromFile(file))
      Next
      Dim optimization As OptimizationLevel = If(debugBuild, OptimizationLevel.Debug, OptimizationLevel.Release)
      Dim assemblyName As String = Path.GetFileNameWithoutExtension(assemblyFile)
      Dim compilation As Compilation
      If Path.GetExtension(scriptFile).Equals(".vb", StringComparison.OrdinalIgnoreCase) Then
        compilation = VisualBasic.VisualBasicCompilation.Create(assemblyName,
          {VisualBasic.VisualBasicSyntaxTree.ParseText(code, path:=scriptFile)}, references.Values,
          New VisualBasic.VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optimizationLevel:=optimization))
      Else
        compilation = CSharp.CSharpCompilation.Create(assemblyName,
          {CSharp.CSharpSyntaxTree.ParseText(code, path:=scriptFile)}, references.Values,
          New CSharp.CSharpCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optimizationLevel:=optimization))
      End If
      Directory.CreateDirectory(Path.GetDirectoryName(assemblyFile))
      Dim result As Emit.EmitResult
      Using dll As FileStream = File.Create(assemblyFile),
            pdb As Stream = If(debugBuild, File.Create(Path.ChangeExtension(assemblyFile, ".pdb")), Nothing)
        result = compilation.Emit(dll, pdb)
      End Using
      If Not result.Success Then
        File.Delete(assemblyFile)
        File.Delete(Path.ChangeExtension(assemblyFile, ".pdb"))
        Throw New InvalidOperationException(String.Join(Environment.NewLine,
          From diagnostic In result.Diagnostics Where diagnostic.Severity = DiagnosticSeverity.Error Select message = diagnostic.ToString()))
      End If
    End Sub

  End Class

  Public Class AsmHelper

    Private ReadOnly Asm As Assembly

    Public Sub New(asm As Assembly)
      Me.Asm = asm
    End Sub

    ''' <summary>
    ''' Creates the class of the given name ("*": the assembly's first public class) and returns
    ''' it as <typeparamref name="T"/>, through a proxy where it does not implement T.
    ''' </summary>
    Public Function CreateAndAlignToInterface(Of T As Class)(typeName As String) As T
      Dim type As Type = If(typeName = "*",
        Asm.GetExportedTypes().First(Function(candidate) candidate.IsClass AndAlso Not candidate.IsAbstract),
        Asm.GetType(typeName, True))
      Dim instance As Object = Activator.CreateInstance(type)
      If TypeOf instance Is T Then Return DirectCast(instance, T)
      Return DirectCast(New AlignedProxy(GetType(T), instance).GetTransparentProxy(), T)
    End Function

    ''' <summary>Forwards each call to the target's public method of the same name and parameter types.</summary>
    Private NotInheritable Class AlignedProxy
      Inherits RealProxy

      Private ReadOnly Target As Object

      Public Sub New(interfaceType As Type, target As Object)
        MyBase.New(interfaceType)
        Me.Target = target
      End Sub

      Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim methodCall As IMethodCallMessage = DirectCast(msg, IMethodCallMessage)
        Dim parameterTypes As Type() = DirectCast(methodCall.MethodBase, MethodInfo).GetParameters().Select(Function(p) p.ParameterType).ToArray()
        Dim method As MethodInfo = Target.GetType().GetMethod(methodCall.MethodName, parameterTypes)
        If method Is Nothing Then Return New ReturnMessage(New MissingMethodException(Target.GetType().FullName, methodCall.MethodName), methodCall)
        Try
          Return New ReturnMessage(method.Invoke(Target, methodCall.Args), Nothing, 0, methodCall.LogicalCallContext, methodCall)
        Catch ex As TargetInvocationException
          Return New ReturnMessage(ex.InnerException, methodCall)
        End Try
      End Function

    End Class

  End Class

End Namespace
