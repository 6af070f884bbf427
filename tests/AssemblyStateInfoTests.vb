Imports System.IO
Imports Xunit

Public Class AssemblyStateInfoTests

    ''' <summary>
    ''' Supplies fixed file details that differ from the real file, so the provider test can tell
    ''' where each value came from. Each GetAssemblyStream call wraps Data in a new MemoryStream.
    ''' </summary>
    Private Class StreamProvider
        Implements AssemblyStateInfo.IAssemblyStateInfoProvider

        Public Data As Byte()
        Public ReadOnly Property FileName As String = "SnapshotStream.dll" Implements AssemblyStateInfo.IAssemblyStateInfoProvider.FileName
        ''' <summary>
        ''' The emitted file is larger than 8 KB, so a FileSize of 42 can only have come from the
        ''' provider.
        ''' </summary>
        Public ReadOnly Property FileSize As Integer = 42 Implements AssemblyStateInfo.IAssemblyStateInfoProvider.FileSize
        Public ReadOnly Property LastWriteTime As Date = New DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc) Implements AssemblyStateInfo.IAssemblyStateInfoProvider.LastWriteTime
        Public ReadOnly Property IsTemporary As Boolean = True Implements AssemblyStateInfo.IAssemblyStateInfoProvider.IsTemporary
        Public Function GetAssemblyStream() As Stream Implements AssemblyStateInfo.IAssemblyStateInfoProvider.GetAssemblyStream
            Return New MemoryStream(Data)
        End Function
    End Class

    <Fact>
    Public Sub FromFilePath_LoadsReflectionOnlyOrReusesTheLoadedAssemblyOfThatName()
        ' EmitAssembly builds the file in another domain, so no assembly named SnapshotFile is
        ' loaded here.
        Dim file As New FileInfo(EmitAssembly(NewFolder(), "SnapshotFile"))
        Dim info As New AssemblyStateInfo(file.FullName)

        ' With no loaded assembly of that name, the file is loaded for reflection only.
        Assert.True(info.Assembly.ReflectionOnly)
        Assert.Equal("SnapshotFile, Version=1.2.3.4, Culture=neutral, PublicKeyToken=null", info.FullAssemblyName)
        Assert.Equal("SnapshotFile", info.SimpleName)
        Assert.Equal(New Version(1, 2, 3, 4), info.AssemblyVersion)
        Assert.Equal("SnapshotFile.dll", info.FileName)
        Assert.Equal(file.Length, info.FileSize)
        Assert.Equal(file.LastWriteTimeUtc, info.LastWriteTime)

        Dim launcher As Reflection.Assembly = GetType(AssemblyStateInfo).Assembly
        ' No file exists at this path, but its name matches the loaded launcher, and that assembly
        ' is reused.
        Dim loaded As New AssemblyStateInfo(Path.Combine(file.DirectoryName, "VALDEZOMIMApplication.dll"))
        Assert.Same(launcher, loaded.Assembly)
        ' File name and size then come from the launcher's own location, an .exe, not from the
        ' path passed in.
        Assert.Equal("VALDEZOMIMApplication.exe", loaded.FileName)
        Assert.Equal(New FileInfo(launcher.Location).Length, loaded.FileSize)

        ' An assembly of that name loaded from bytes has no location: the file itself is read.
        Reflection.Assembly.Load(IO.File.ReadAllBytes(EmitAssembly(file.DirectoryName, "SnapshotBytes")))
        Assert.Equal("SnapshotBytes.dll", New AssemblyStateInfo(Path.Combine(file.DirectoryName, "SnapshotBytes.dll")).FileName)
    End Sub

    <Fact>
    Public Sub FromProvider_LoadsTheStreamAndTakesTheFileDetailsFromTheProvider()
        Dim provider As New StreamProvider()
        provider.Data = File.ReadAllBytes(EmitAssembly(NewFolder(), "SnapshotStream"))
        Dim info As New AssemblyStateInfo(provider)

        ' The bytes read from the provider's stream are kept as the load data.
        Assert.Equal(provider.Data, info.AssemblyLoadData)
        Assert.Equal("SnapshotStream", info.SimpleName)
        ' Emit sets only the assembly version, and FileVersion is expected to equal it.
        Assert.Equal(New Version(1, 2, 3, 4), info.FileVersion)
        Assert.Equal("SnapshotStream.dll", info.FileName)
        ' The provider's 42 is used instead of the stream's real length.
        Assert.Equal(42, info.FileSize)
        Assert.Equal(provider.LastWriteTime, info.LastWriteTime)
        Assert.Same(provider, info.Provider)
    End Sub

    <Fact>
    Public Sub ByteArray_RoundTripsEveryFieldOfTheLayout()
        ' Built from the launcher's loaded assembly, then given a flag, a time and a file version
        ' to look for in the copy.
        Dim info As New AssemblyStateInfo(GetType(AssemblyStateInfo).Assembly)
        info.IsTemporary = True
        ' A Local time shows that the kind survives the byte layout, as asserted below.
        info.LastWriteTime = New DateTime(2026, 12, 16, 5, 6, 7, DateTimeKind.Local)
        info.FileVersion = New Version(5, 6, 7, 8)

        Dim copy As AssemblyStateInfo = AssemblyStateInfo.FromByteArray(info.ToByteArray())
        Assert.Equal(info.FullAssemblyName, copy.FullAssemblyName)
        Assert.Equal(info.SimpleName, copy.SimpleName)
        Assert.Equal(info.FileName, copy.FileName)
        Assert.Equal(info.FileSize, copy.FileSize)
        Assert.Equal(info.AssemblyVersion, copy.AssemblyVersion)
        Assert.Equal(info.FileVersion, copy.FileVersion)
        Assert.Equal(info.LastWriteTime, copy.LastWriteTime)
        Assert.Equal(DateTimeKind.Local, copy.LastWriteTime.Kind)
        Assert.True(copy.IsTemporary)

        ' Nothing and an empty array both give Nothing instead of throwing.
        Assert.Null(AssemblyStateInfo.FromByteArray(Nothing))
        Assert.Null(AssemblyStateInfo.FromByteArray(New Byte() {}))
    End Sub
End Class
