Imports System.IO
Imports Xunit

Public Class ConfigurationTests

  <Fact>
  Public Sub SectionValuesComeFromTheConfigFile()
    ' Configuration.Instance reads the test run's own config file, so these expected values must
    ' match its ArmandoConfiguration section.
    Dim section As Configuration = Configuration.Instance
    Assert.Equal("Compiled", section.CompiledScriptsPath)
    Assert.Equal("Scripts", section.ScriptsPath)
    Assert.False(section.EnableScriptsDebug)
    Assert.Equal("vb", section.ScriptsFileExtension)
  End Sub

  <Fact>
  Public Sub ScriptsFileExtensionRefusesAnythingButCsOrVb()
    ' BadExtension.config is opened as a separate mapped file, so the main config and
    ' Configuration.Instance are untouched.
    Dim map As New System.Configuration.ExeConfigurationFileMap With {.ExeConfigFilename = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BadExtension.config")}
    Dim file As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(map, System.Configuration.ConfigurationUserLevel.None)
    Dim section As Configuration = DirectCast(file.GetSection("ArmandoConfiguration"), Configuration)
    ' GetSection has already succeeded, so the bad extension is refused only when the property is
    ' read.
    Assert.Throws(Of System.Configuration.ConfigurationException)(Function() section.ScriptsFileExtension)
  End Sub

End Class
