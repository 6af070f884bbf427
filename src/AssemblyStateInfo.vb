' Records an assembly's identity and file details: full and simple name, assembly and file
' version, file name, size and write time. These come from an Assembly, a file path, or a provider
' that supplies the bytes. The path and provider constructors first reuse an assembly already in
' the domain with the same simple name, and otherwise load it reflection-only; InitClass then
' fills the fields either from the file on disk or from the provider. WriteTo and the BinaryReader
' constructor share one fixed field order, and Assembly, Provider and AssemblyLoadData are not
' part of it.
Imports System.IO
Imports System.Reflection
Imports System.Diagnostics

Friend Class AssemblyStateInfo
  Public Assembly As Assembly
  Public FullAssemblyName As String
  Public SimpleName As String
  Public FileName As String
  Public FileSize As Integer
  Public AssemblyVersion, FileVersion As Version
  Public LastWriteTime As DateTime
  Public IsTemporary As Boolean
  Public Provider As IAssemblyStateInfoProvider
  ''' <summary>
  ''' Raw image read from the provider; set only when the provider constructor had to load the
  ''' assembly itself.
  ''' </summary>
  Public AssemblyLoadData As Byte()

  Public Sub New(ByVal filePath As String)
    Dim nameWithoutExtension As String = Path.GetFileNameWithoutExtension(filePath)
    ' An assembly already in the domain, loaded normally or reflection-only, is reused when its
    ' simple name matches and it has a file location. Its details then come from that assembly,
    ' not from filePath.
    Dim loadedAssembly As Assembly = FindLoadedAssembly(nameWithoutExtension)

    If loadedAssembly IsNot Nothing AndAlso Not String.IsNullOrEmpty(loadedAssembly.Location) Then
      InitClass(loadedAssembly, Nothing)
      Return
    End If

    InitClass(System.Reflection.Assembly.ReflectionOnlyLoadFrom(filePath), Nothing)
  End Sub

  Public Sub New(ByVal assembly As Assembly)
    InitClass(assembly, Nothing)
  End Sub
  Public Sub New(ByVal assembly As Assembly, ByVal provider As IAssemblyStateInfoProvider)
    InitClass(assembly, provider)
  End Sub

  ''' <summary>
  ''' Unlike the path constructor, this one reuses a loaded match even when it has no file location;
  ''' InitClass then takes the file details from the provider.
  ''' </summary>
  Public Sub New(ByVal provider As IAssemblyStateInfoProvider)
    Dim nameWithoutExtension As String = Path.GetFileNameWithoutExtension(provider.FileName)
    Dim loadedAssembly As Assembly = FindLoadedAssembly(nameWithoutExtension)

    If loadedAssembly IsNot Nothing Then
      InitClass(loadedAssembly, provider)
      Return
    End If

    Dim ms As New MemoryStream()
    Dim s As Stream
    Dim buffer As Byte() = New Byte(4095) {}

    s = provider.GetAssemblyStream()

    ' Copies the provider's stream in 4096-byte chunks until Read returns 0.
    Dim read As Integer = s.Read(buffer, 0, buffer.Length)

    While read > 0
      ms.Write(buffer, 0, read)
      read = s.Read(buffer, 0, buffer.Length)
    End While

    AssemblyLoadData = ms.ToArray()

    ' An assembly loaded from bytes has an empty Location, so InitClass takes name, size and time
    ' from the provider.
    InitClass(System.Reflection.Assembly.ReflectionOnlyLoad(AssemblyLoadData), provider)
  End Sub

  Private Sub InitClass(ByVal sourceAssembly As Assembly, ByVal stateProvider As IAssemblyStateInfoProvider)
    Me.Assembly = sourceAssembly
    FullAssemblyName = sourceAssembly.FullName
    Dim asmName As AssemblyName = sourceAssembly.GetName()
    SimpleName = asmName.Name
    AssemblyVersion = asmName.Version

    ' No file on disk: the provider must be non-Nothing here, and the file version just repeats
    ' the assembly version.
    If String.IsNullOrEmpty(sourceAssembly.Location) Then
      FileVersion = AssemblyVersion
      FileName = stateProvider.FileName
      FileSize = stateProvider.FileSize
      LastWriteTime = stateProvider.LastWriteTime
      Me.Provider = stateProvider
    Else
      Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(sourceAssembly.Location)
      FileVersion = New Version(versionInfo.FileMajorPart, versionInfo.FileMinorPart, versionInfo.FileBuildPart, versionInfo.FilePrivatePart)

      Dim fileInfo As New FileInfo(sourceAssembly.Location)
      FileName = fileInfo.Name
      FileSize = CInt(fileInfo.Length)
      LastWriteTime = fileInfo.LastWriteTimeUtc
    End If
  End Sub

  Public Sub New(ByVal stream As Stream)
    Me.New(New BinaryReader(stream))
  End Sub

  ''' <summary>
  ''' Fields must be read in exactly the order WriteTo writes them; Assembly and Provider remain
  ''' Nothing.
  ''' </summary>
  Public Sub New(ByVal reader As BinaryReader)
    FullAssemblyName = reader.ReadString()
    SimpleName = reader.ReadString()
    FileName = reader.ReadString()
    FileSize = reader.ReadInt32()
    AssemblyVersion = ReadVersion(reader)
    FileVersion = ReadVersion(reader)
    LastWriteTime = DateTime.FromBinary(reader.ReadInt64())
    IsTemporary = reader.ReadBoolean()
  End Sub

  ''' <summary>
  ''' Normally loaded assemblies are searched before reflection-only ones, so a matching normal load
  ''' wins. Names compare ordinally without case, so path C:\bin\MyLib.dll matches simple name
  ''' mylib.
  ''' </summary>
  Private Shared Function FindLoadedAssembly(ByVal nameWithoutExtension As String) As Assembly
    For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
      If StringComparer.OrdinalIgnoreCase.Equals(nameWithoutExtension, asm.GetName().Name) Then
        Return asm
      End If
    Next
    For Each asm As Assembly In AppDomain.CurrentDomain.ReflectionOnlyGetAssemblies()
      If StringComparer.OrdinalIgnoreCase.Equals(nameWithoutExtension, asm.GetName().Name) Then
        Return asm
      End If
    Next

    Return Nothing
  End Function

  Public Sub WriteTo(ByVal stream As Stream)
    WriteTo(New BinaryWriter(stream))
  End Sub

  Public Sub WriteTo(ByVal writer As BinaryWriter)
    writer.Write(FullAssemblyName)
    writer.Write(SimpleName)
    writer.Write(FileName)
    writer.Write(FileSize)
    WriteVersion(writer, AssemblyVersion)
    WriteVersion(writer, FileVersion)
    writer.Write(LastWriteTime.ToBinary())
    writer.Write(IsTemporary)
  End Sub

  ''' <summary>
  ''' Four Int32 values, Major through Revision, in the order ReadVersion reads them back.
  ''' </summary>
  Private Sub WriteVersion(ByVal writer As BinaryWriter, ByVal version As Version)
    With version
      writer.Write(.Major)
      writer.Write(.Minor)
      writer.Write(.Build)
      writer.Write(.Revision)
    End With
  End Sub

  Private Function ReadVersion(ByVal reader As BinaryReader) As Version
    With reader
      Return New Version(.ReadInt32(), .ReadInt32(), .ReadInt32(), .ReadInt32())
    End With
  End Function

  Public Function ToByteArray() As Byte()
    Dim s As New MemoryStream()
    WriteTo(s)
    Return s.ToArray()
  End Function

  Public Shared Function FromByteArray(ByVal data As Byte()) As AssemblyStateInfo
    ' Empty or Nothing input yields Nothing instead of an exception.
    If data Is Nothing OrElse data.Length = 0 Then Return Nothing
    Dim s As New MemoryStream(data)
    s.Position = 0
    Return New AssemblyStateInfo(s)
  End Function

  ''' <summary>
  ''' Supplies file details and bytes for an assembly that has no file path; the provider
  ''' constructor reads GetAssemblyStream to its end.
  ''' </summary>
  Public Interface IAssemblyStateInfoProvider
    ReadOnly Property FileName() As String
    ReadOnly Property FileSize() As Integer
    ReadOnly Property LastWriteTime() As DateTime
    ReadOnly Property IsTemporary() As Boolean
    Function GetAssemblyStream() As Stream
  End Interface
End Class
