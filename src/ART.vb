' Every member here forwards straight to the matching shared member of AssemblyResolutionTools and
' returns its result unchanged, so the cached base path and folder list are kept there. Only part
' of that class is exposed through this one: collecting every match and storing a folder list are
' not.
#Region " Class ART "
Friend Class ART

  Public Shared Function GetAssemblyPaths() As String()
    Return AssemblyResolutionTools.GetAssemblyPaths()
  End Function
  Public Shared Function GetAssemblyName(ByVal fullAssemblyName As String) As String
    Return AssemblyResolutionTools.GetAssemblyName(fullAssemblyName)
  End Function
  Public Shared Function GetPath(ByVal value As String) As String
    Return AssemblyResolutionTools.GetPath(value)
  End Function

  Public Shared ReadOnly Property BasePath() As String
    Get
      Return AssemblyResolutionTools.BasePath
    End Get
  End Property
  Public Shared Function FindAssemblyFilePath(ByVal assemblyFile As String) As String
    Return AssemblyResolutionTools.FindAssemblyFilePath(assemblyFile)
  End Function
  Public Shared Function FindAssemblyFilePath(ByVal assemblyFile As String, ByVal appendExtension As Boolean) As String
    Return AssemblyResolutionTools.FindAssemblyFilePath(assemblyFile, appendExtension)
  End Function
  Public Shared Function GetTypeFromName(ByVal typeName As String) As Type
    Return AssemblyResolutionTools.GetTypeFromName(typeName)
  End Function
  Public Shared Function GetAssemblyNameFromTypeName(ByVal fullTypeName As String) As String
    Return AssemblyResolutionTools.GetAssemblyNameFromTypeName(fullTypeName)
  End Function
  Friend Shared Function IsDebug() As Boolean
    Return AssemblyResolutionTools.IsDebug()
  End Function

  ''' <summary>
  ''' Private so the class is used only through its shared members.
  ''' </summary>
  Private Sub New()
  End Sub
End Class
#End Region
