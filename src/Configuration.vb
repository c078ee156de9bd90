' Reads a named configuration section once, when the class is first used, and exposes it as one
' shared instance. Its typed properties give two script paths, a debug flag and a script file
' extension. Inside an HTTP request, both path properties are mapped to physical server folders
' ending in a backslash.
Imports System.Configuration
Imports System.IO
Imports System.Web

Imports DalvaNo.GRAMPA.Diagnostics

<Serializable>
Public NotInheritable Class Configuration
  Inherits ConfigurationSection

#Region "Configuration keys"

  Private Const SectionName As String = "ArmandoConfiguration"
  Private Const CompiledScriptsPathKey As String = "CompiledScriptsPath"
  Private Const EnableScriptsDebugKey As String = "EnableScriptsDebug"
  Private Const ScriptsFileExtensionKey As String = "ScriptsFileExtension"
  Private Const ScriptsPathKey As String = "ScriptsPath"

#End Region

  ''' <summary>
  ''' The section is fetched once at type initialization. If the section is absent, GetSection
  ''' returns Nothing, so Instance is Nothing.
  ''' </summary>
  Private Shared ReadOnly CachedInstance As Configuration = DirectCast(ConfigurationManager.GetSection(SectionName), Configuration)

  Public Shared ReadOnly Property Instance() As Configuration
    Get
      Return CachedInstance
    End Get
  End Property

  <ConfigurationProperty(CompiledScriptsPathKey, IsRequired:=True)>
  Public ReadOnly Property CompiledScriptsPath() As String
    Get
      Return MapPath(CStr(Me(CompiledScriptsPathKey)))
    End Get
  End Property

  <ConfigurationProperty(EnableScriptsDebugKey, DefaultValue:=True)>
  Public ReadOnly Property EnableScriptsDebug() As Boolean
    Get
      Return CBool(Me(EnableScriptsDebugKey))
    End Get
  End Property

  <ConfigurationProperty(ScriptsFileExtensionKey, DefaultValue:="cs")>
  Public ReadOnly Property ScriptsFileExtension() As String
    Get
      ' Lower-casing lets a configured "VB" pass the check below as "vb".
      Dim localScriptsFileExtension As String = CStr(Me(ScriptsFileExtensionKey)).ToLower()
      Raise(Of ConfigurationException).IfNot(localScriptsFileExtension = "cs" OrElse localScriptsFileExtension = "vb")
      Return localScriptsFileExtension
    End Get
  End Property

  <ConfigurationProperty(ScriptsPathKey, IsRequired:=True)>
  Public ReadOnly Property ScriptsPath() As String
    Get
      Return MapPath(CStr(Me(ScriptsPathKey)))
    End Get
  End Property

  Private Shared Function MapPath(path As String) As String
    ' Outside a web request the configured path is returned exactly as written, with no trailing
    ' backslash added.
    If HttpContext.Current Is Nothing Then
      Return path
    End If
    Dim mappedPath As String = HttpContext.Current.Server.MapPath(path)
    ' A Path ending with "\" implies that we are referring to a folder.
    Return If(mappedPath.EndsWith("\"), mappedPath, mappedPath & "\")
  End Function
End Class
