Imports System.IO
Imports Xunit

''' <summary>
''' Each test that replaces the search folders puts the default list back by passing Nothing. The
''' folders belong to the whole domain, and the tests run one at a time.
''' </summary>
Public Class AssemblyResolutionToolsTests

    <Fact>
    Public Sub GetAssemblyPaths_TakesTheNumberedFolderKeysAndResolvesDotPathsAgainstBasePath()
        ' Clears any list an earlier test left, so the next assertion sees the default list.
        AssemblyResolutionTools.SetAssemblyPaths(Nothing)

        ' The first folder comes back joined to BasePath, while the second, "lib", comes back
        ' exactly as written.
        Assert.Equal(New String() {Path.Combine(AssemblyResolutionTools.BasePath, "modules"), "lib"}, AssemblyResolutionTools.GetAssemblyPaths())
        ' A Nothing path gives an empty string, not Nothing.
        Assert.Equal(String.Empty, AssemblyResolutionTools.GetPath(Nothing))
    End Sub

    <Fact>
    Public Sub FindAssemblyFilePath_SearchesBasePathThenTheFoldersInOrderDllBeforeExe()
        Dim first As String = NewFolder()
        Dim second As String = NewFolder()
        ' The folders are searched in the order given, and the Finally block restores the default
        ' list even when an assertion fails.
        AssemblyResolutionTools.SetAssemblyPaths(New String() {first, second})
        Try
            File.WriteAllText(Path.Combine(second, "Module.dll"), "")
            File.WriteAllText(Path.Combine(first, "Module.exe"), "")
            ' Only the second folder holds a .dll, yet the .exe in the first folder wins, so
            ' folder order outweighs extension.
            Assert.Equal(Path.Combine(first, "Module.exe"), AssemblyResolutionTools.FindAssemblyFilePath("Module"))
            File.WriteAllText(Path.Combine(first, "Module.dll"), "")
            ' Once both files sit in one folder, the .dll is preferred over the .exe.
            Assert.Equal(Path.Combine(first, "Module.dll"), AssemblyResolutionTools.FindAssemblyFilePath("Module"))
            ' A name that already carries an extension matches only a file with that extension.
            Assert.Equal(Path.Combine(first, "Module.exe"), AssemblyResolutionTools.FindAssemblyFilePath("Module.exe"))
            Assert.Null(AssemblyResolutionTools.FindAssemblyFilePath("Missing"))

            ' The launcher itself lies in BasePath, beside the tests.
            File.WriteAllText(Path.Combine(first, "VALDEZOMIMApplication.dll"), "")
            ' The launcher's .exe in BasePath beats the .dll just written to the first folder, so
            ' BasePath is searched before any listed folder.
            Assert.Equal(Path.Combine(AssemblyResolutionTools.BasePath, "VALDEZOMIMApplication.exe"), AssemblyResolutionTools.FindAssemblyFilePath("VALDEZOMIMApplication"))

            Assert.Equal(New String() {Path.Combine(AssemblyResolutionTools.BasePath, "VALDEZOMIMApplication.exe"), Path.Combine(first, "VALDEZOMIMApplication.dll")}, AssemblyResolutionTools.FindAssemblyFilePaths("VALDEZOMIMApplication"))
            ' Every match is listed in the same search order, .dll before .exe within each folder:
            ' first\Module.dll, then first\Module.exe, then second\Module.dll.
            Assert.Equal(New String() {Path.Combine(first, "Module.dll"), Path.Combine(first, "Module.exe"), Path.Combine(second, "Module.dll")}, AssemblyResolutionTools.FindAssemblyFilePaths("Module"))
            ' With the extension given, the .exe in the first folder is left out.
            Assert.Equal(New String() {Path.Combine(first, "Module.dll"), Path.Combine(second, "Module.dll")}, AssemblyResolutionTools.FindAssemblyFilePaths("Module.dll"))
            ' No match gives an empty array rather than Nothing.
            Assert.Empty(AssemblyResolutionTools.FindAssemblyFilePaths("Missing"))
        Finally
            AssemblyResolutionTools.SetAssemblyPaths(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub Names_AreSplitAtTheFirstComma()
        ' The part before the first comma is trimmed, so the surrounding spaces disappear.
        Assert.Equal("Some.Assembly", AssemblyResolutionTools.GetAssemblyName(" Some.Assembly , Version=1.0.0.0 "))
        Assert.Equal("Some.Assembly", AssemblyResolutionTools.GetAssemblyName("Some.Assembly"))
        ' For a type name, the assembly is what follows the first comma, cut at the next comma and
        ' trimmed.
        Assert.Equal("Some.Assembly", AssemblyResolutionTools.GetAssemblyNameFromTypeName("Some.Type, Some.Assembly , Version=1.0.0.0"))
        ' A type name without a comma names no assembly and gives an empty string.
        Assert.Equal(String.Empty, AssemblyResolutionTools.GetAssemblyNameFromTypeName("Some.Type"))
        Assert.Equal("Some.Type", AssemblyResolutionTools.GetTypeName(" Some.Type , Some.Assembly"))
    End Sub

    <Fact>
    Public Sub GetTypeFromName_FindsSystemTypesIgnoringCaseAndRejectsUnknownSystemAssemblies()
        ' Both the type name and the assembly name match regardless of case.
        Assert.Equal(GetType(Specialized.NameValueCollection), AssemblyResolutionTools.GetTypeFromName("system.collections.specialized.namevaluecollection, SYSTEM"))
        Assert.Equal("System.Runtime.Caching.MemoryCache", AssemblyResolutionTools.GetTypeFromName("System.Runtime.Caching.MemoryCache, System.Runtime.Caching").FullName)
        Assert.Equal(GetType(SelfClosingForm), AssemblyResolutionTools.GetTypeFromName(GetType(SelfClosingForm).AssemblyQualifiedName))
        Assert.Equal(GetType(String), AssemblyResolutionTools.GetTypeFromName("System.String"))

        ' An assembly name starting with "system." that matches nothing throws, and the message
        ' repeats the name in the casing it was given.
        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Function() AssemblyResolutionTools.GetTypeFromName("System.Nothing, system.NoSuchAssembly"))
        Assert.Equal("Unknown assembly system.NoSuchAssembly", ex.Message)
    End Sub

    <Fact>
    Public Sub IsDebug_IsTrueOnlyForAParsableTrue()
        ' Each case runs in a fresh domain whose config file holds only that one appSettings
        ' entry; "yes" and a missing key both read as false.
        Assert.True(CBool(RunInDomain("<add key=""Application.Debug"" value=""True"" />", AddressOf ReadIsDebug, Nothing)))
        Assert.False(CBool(RunInDomain("<add key=""Application.Debug"" value=""yes"" />", AddressOf ReadIsDebug, Nothing)))
        Assert.False(CBool(RunInDomain("", AddressOf ReadIsDebug, Nothing)))
    End Sub

    ''' <summary>
    ''' Runs inside the child domain and hands its answer back as the domain data "result", which
    ''' RunInDomain reads before unloading the domain.
    ''' </summary>
    Public Shared Sub ReadIsDebug()
        AppDomain.CurrentDomain.SetData("result", AssemblyResolutionTools.IsDebug())
    End Sub
End Class
