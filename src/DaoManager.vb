Imports CSScriptLibrary
Imports DalvaNo.Collections.[ReadOnly]
Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.IO
Imports System.Runtime.CompilerServices

''' <summary>
''' Holds process-wide parameters shared by every DAO. Its constructor configures CS-Script
''' once, before any script is loaded.
''' </summary>
Public Module DaoManager

    ''' <summary>
    ''' Splits compiled file names into script name and timestamp, as
    ''' "Name@yyyy-MM-dd-HH-mm-ss-fff.dll".
    ''' </summary>
    Friend Const Separator As Char = "@"c

    ''' <summary>
    ''' Concurrent dictionary containing global parameters.
    ''' </summary>
    Private ReadOnly CachedParameters As ConcurrentDictionary(Of String, Object)

    ''' <summary>
    ''' Read-only object which exposes the concurrent dictionary above.
    ''' </summary>
    Private ReadOnly ReadOnlyParameters As ReadOnlyDictionary(Of String, Object)

    ''' <summary>Module constructor.</summary>
    Sub New()
        CachedParameters = New ConcurrentDictionary(Of String, Object)()
        ' Must follow the line above, since the wrapper is built over CachedParameters.
        ReadOnlyParameters = New ReadOnlyDictionary(Of String, Object)(CachedParameters)
        ' Enables script caching, avoiding unnecessary compilation.
        CSScriptLibrary.CSScript.CacheEnabled = True
        ' Assemblies will be generated directly within memory, avoiding IO overhead.
        CSScriptLibrary.CSScript.GlobalSettings.InMemoryAsssembly = True
        ' Introduces a more optimistic concurrecy model, which avoids complex synchronizations ops.
        CSScriptLibrary.CSScript.GlobalSettings.OptimisticConcurrencyModel = True
        ' Does not store compiled script history, because we do not need it.
        CSScriptLibrary.CSScript.KeepCompilingHistory = False
        ' Avoids multiple copies of shared assemblies, which are common to all data scripts.
        CSScriptLibrary.CSScript.ShareHostRefAssemblies = True
        ' Makes CS-Script use our compiled scripts path. It will be used to store dlls as well.
        csscript.CSSEnvironment.SetScriptTempDir(GEnvironment.MapPath(My.Settings.CompiledScriptsPath))
        ' Runs after the temp dir is set, so stale compiled copies in that folder are removed
        ' before the first load.
        ClearCompiledScripts()
    End Sub

    ''' <summary>
    ''' Gets a read-only wrapper for thread-safe global parameters.
    ''' </summary>
    Public ReadOnly Property Parameters As IDictionary(Of String, Object)
        Get
            Return ReadOnlyParameters
        End Get
    End Property

    ''' <summary>
    ''' Adds or updates a global parameter (thread-safe).
    ''' </summary>
    ''' <param name="key">Name of the parameter.</param>
    ''' <param name="value">Value of the parameter.</param>
    ''' <remarks>If <paramref name="key"/> is already associated to another value, it gets overwritten.</remarks>
    Public Sub AddParameter(ByVal key As String, ByVal value As String)
        ' The update function ignores the old value, so the last caller wins.
        CachedParameters.AddOrUpdate(key, value, Function(k, oldValue) value)
    End Sub

    ''' <summary>
    ''' Gets a global parameter (thread-safe).
    ''' </summary>
    ''' <param name="key">Name of the parameter.</param>
    ''' <returns>Value of the parameter.</returns>
    Public Function GetParameter(Of T)(ByVal key As String) As T
        Dim parameter As Object = Nothing
        CachedParameters.TryGetValue(key, parameter)
        ' A missing key leaves parameter as Nothing, so the caller gets Nothing converted to
        ' T.
        Return parameter
    End Function

    ''' <summary>
    ''' Checks if a global parameter is present (thread-safe).
    ''' </summary>
    ''' <param name="key">Name of the parameter.</param>
    ''' <returns>True if the <paramref name="key"/> is contained, false otherwise.</returns>
    Public Function HasParameter(ByVal key As String) As Boolean
        Return CachedParameters.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Removes a global parameter (thread-safe).
    ''' </summary>
    ''' <param name="key">Name of the parameter.</param>
    Public Sub RemoveParameter(ByVal key As String)
        Dim parameter As Object = Nothing
        ' Removing a key that is not present does nothing.
        CachedParameters.TryRemove(key, parameter)
    End Sub

    ''' <summary>
    ''' Clears the compiled data scripts folder, removing old and invalid compiled scripts.
    ''' </summary>
    Public Sub ClearCompiledScripts()
        Try

            Dim csPath As String = GEnvironment.MapPath(My.Settings.CompiledScriptsPath)
            ' Only .dll files in the top folder are grouped. Their .pdb files are deleted
            ' alongside them below.
            Dim csFiles As String() = Directory.GetFiles(csPath, "*.dll", SearchOption.TopDirectoryOnly)

            ' This dictionary contains the names of the compile data scripts.
            Dim csNames = New Dictionary(Of String, SortedSet(Of String))()

            For Each csFile As String In csFiles

                Dim currentName As String

                currentName = Path.GetFileName(csFile)
                ' Strips the 4-character ".dll" extension.
                currentName = currentName.Substring(0, currentName.Length - 4)
                ' A name without Separator gives one element. splittedName(1) then throws, and
                ' the Catch below ends the whole cleanup.
                Dim splittedName As String() = currentName.Split(Separator)

                Dim timestampNames As SortedSet(Of String) = Nothing
                ' SortedSet orders timestamps as strings. The zero-padded format makes string
                ' order match time order, so the last entry is the newest. A duplicate
                ' timestamp is ignored.
                If csNames.TryGetValue(splittedName(0), timestampNames) Then
                    ' We are in the middle of a list: simply add the next entry.
                    timestampNames.Add(splittedName(1))
                Else
                    ' We encountered a new "kind" of data script. Time to create a new list here.
                    timestampNames = New SortedSet(Of String)()
                    timestampNames.Add(splittedName(1))
                    csNames.Add(splittedName(0), timestampNames)
                End If

            Next

            ' For each different data script found...
            For Each csPair As KeyValuePair(Of String, SortedSet(Of String)) In csNames

                ' Now remove all its old versions. We are keeping only the latest one.
                For i As Integer = 0 To csPair.Value.Count - 2
                    ' Count - 2 keeps the last (newest) entry. With three timestamps, indexes
                    ' 0 and 1 are deleted; with one, the loop does not run.
                    File.Delete(Path.Combine(csPath, String.Concat(csPair.Key, Separator, csPair.Value(i), ".dll")))
                    ' File.Delete does not throw when the .pdb is absent.
                    File.Delete(Path.Combine(csPath, String.Concat(csPair.Key, Separator, csPair.Value(i), ".pdb")))
                Next

            Next

        Catch
            ' We absolutely do not care about any exception at this point. We may have been
            ' unable the read the directory content. We agree with this situation.
        End Try
    End Sub

    ''' <summary>Initializes the library.</summary>
    Friend Sub Init()
    End Sub

End Module

''' <summary>
''' Static class used to produce automatically-generated data script classes. It implements an
''' instance factory for that objects, starting from an interface which specifies the available
''' contracts.
''' </summary>
''' <typeparam name="TDao">Data interface containing the contract declarations.</typeparam>
Public NotInheritable Class DaoManager(Of TDao As {Class, IDao})

    ''' <summary>Flags which tells me that <typeparamref name="TDao"/> is an interface.</summary>
    Private Shared ReadOnly IsInterface As Boolean

    ''' <summary>The script name.</summary>
    Private Shared ReadOnly ScriptName As String

    ''' <summary>The input path.</summary>
    Private Shared ReadOnly InputPath As String

    ''' <summary>
    ''' The output path without extension. We know that <see cref="My.MySettings.CompiledScriptsPath" />
    ''' cannot be changed at runtime, so we can use this static constant without any problem.
    ''' </summary>
    Private Shared ReadOnly OutputName As String

    ''' <summary>
    ''' Static constructor.
    ''' </summary>
    Shared Sub New()
        ' Runs once per closed type DaoManager(Of TDao). An exception here surfaces as
        ' TypeInitializationException, and this type then stays unusable in the process.
        IsInterface = GetType(TDao).IsInterface
        ' For interfaces, the first character is dropped, so ICustomerDao maps to script
        ' CustomerDao.
        ScriptName = If(IsInterface, GetType(TDao).Name.Substring(1), GetType(TDao).Name)
        ' Needs ScriptName set above. It also reads ScriptsFileExtension, so the language
        ' setting is checked here.
        InputPath = EncodeInputPath()
        ' No extension yet: EncodeOutputPath appends the separator, the timestamp and ".dll".
        OutputName = Path.Combine(GEnvironment.MapPath(My.Settings.CompiledScriptsPath), ScriptName)
        ' Concrete types must derive from DaoBase. Interfaces are built from scripts instead.
        Diagnostics.Raise(Of InvalidCastException).IfNot(IsInterface OrElse GetType(DaoBase).IsAssignableFrom(GetType(TDao)))
    End Sub

    ''' <summary>
    ''' We do not want an instance of this class.
    ''' </summary>
    Private Sub New()
        ' Only reachable through reflection, since the constructor is private.
        Throw New InvalidOperationException(My.Resources.ErrorMessages.NotInstanciableClass)
    End Sub

    ''' <summary>
    ''' Gets the scripts file extension, according to the current configuration.
    ''' </summary>
    Private Shared ReadOnly Property ScriptsFileExtension As String
        Get
            ' ToUpper makes the comparison case-insensitive, so "c#" and "vb.net" are
            ' accepted.
            Dim language As String = My.Settings.ScriptsLanguage.ToUpper
            Diagnostics.Raise(Of ConfigurationException).IfNot(language = "C#" OrElse language = "VB.NET")
            Return If(language = "C#", "cs", "vb")
        End Get
    End Property

    ''' <summary>
    ''' Create a new DAO instance.
    ''' </summary>
    ''' <returns>The newly created DAO instance.</returns>
    Public Shared Function CreateInstance() As TDao
        ' Ensures class library initialization at first use.
        DaoManager.Init()
        ' Generates new DAO instance from the interface.
        Dim instance As TDao
        ' Concrete types need a public parameterless constructor. Every call returns a new
        ' instance.
        If Not IsInterface Then
            instance = Activator.CreateInstance(Of TDao)()
        Else
            instance = EvaluateDataScript()
        End If
        ' Injects global parameters.
        instance.SetParameters(DaoManager.Parameters)
        ' Injects DB connection.
        instance.SetContext(instance.CreateContext())
        ' Parameters are injected before CreateContext runs, so CreateContext can read them.
        Return instance
    End Function

    ''' <summary>
    ''' Loads or compiles the data script file.
    ''' </summary>
    ''' <returns>Newly created DAO instance.</returns>
    Private Shared Function EvaluateDataScript() As TDao
        Dim scriptDebug As Boolean = My.Settings.EnableScriptsDebug

        ' Checks if the compiled data script assembly is up-to-date.
        Dim lastWriteTimeUtc As DateTime = File.GetLastWriteTimeUtc(InputPath)
        ' The file name embeds the script's last write time. An edited script gets a new name
        ' and is recompiled, while an unchanged one reuses the same name.
        Dim outputPath As String = EncodeOutputPath(lastWriteTimeUtc)

        ' Loads the latest version of the data script: loaded assemblies are cached by CS-Script.
        Dim asm As Reflection.Assembly = CSScriptLibrary.CSScript.Load(InputPath, outputPath, scriptDebug, New String() {})

        ' With the assembly in our hands, we can almost easily get a new instance.
        Dim asmHelper As CSScriptLibrary.AsmHelper = New CSScriptLibrary.AsmHelper(asm)
        ' The "*" wildcard type name lets AsmHelper pick a type from the script assembly and
        ' align it to TDao.
        Return asmHelper.CreateAndAlignToInterface(Of TDao)("*")
    End Function

    ''' <summary>
    ''' Allows to specify custom CS-Script paths.
    ''' </summary>
    ''' <returns>The actual data script path.</returns>
    Private Shared Function EncodeInputPath() As String
        Dim safeName As String = ScriptName.Replace(DaoManager.Separator, ControlChars.NullChar)
        Return Path.Combine(GEnvironment.MapPath(My.Settings.ScriptsPath), safeName + "." + ScriptsFileExtension)
    End Function

    ''' <summary>
    ''' Allows to specify custom CS-Script paths.
    ''' </summary>
    ''' <param name="lastWriteTimeUtc">Last write time of the script file.</param>
    ''' <returns>The actual data script compiled path.</returns>
    Private Shared Function EncodeOutputPath(ByVal lastWriteTimeUtc As DateTime) As String
        ' The fff part adds milliseconds. Zero-padding keeps names sortable as strings in
        ' ClearCompiledScripts.
        Return String.Format("{0}{1}{2:yyyy-MM-dd-HH-mm-ss-fff}.dll", OutputName, DaoManager.Separator, lastWriteTimeUtc)
    End Function

End Class
