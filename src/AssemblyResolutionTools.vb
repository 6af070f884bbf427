' Finds assemblies and types in two places: the base folder, which is the directory of the active
' configuration file or the domain's base directory, and extra folders listed in appSettings. The
' folder list is built once and kept as AppDomain data, and the base path is kept in a shared
' field, so both reflect the configuration seen on first use. File searches try the base folder
' before the listed folders, and .dll before .exe. Type lookup sends assembly names starting with
' "system" through the loaded assemblies and the runtime directory, and every other name through
' Type.GetType.
Imports System.IO
Imports System.Reflection
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Friend Class AssemblyResolutionTools

    ''' <summary>
    ''' Only keys with a further dot and suffix, such as Application.BinaryFolder.1, are read as
    ''' folders; the bare prefix alone is not.
    ''' </summary>
    Public Const Configuration_PrivateApplicationPath As String = "Application.BinaryFolder"
    ''' <summary>
    ''' Slot in the current AppDomain's data that caches the resolved folder array for every caller
    ''' in that domain.
    ''' </summary>
    Public Const AppDomainDataName_AssemblyPaths As String = "_asmpaths_"
    Private Const ApplicationDebug_ConfigKey As String = "Application.Debug"

    Private Shared _basePath As String

    Friend Shared Sub SetAssemblyPaths(ByVal paths As String())
        AppDomain.CurrentDomain.SetData(AppDomainDataName_AssemblyPaths, paths)
    End Sub

    Public Shared Function GetAssemblyPaths() As String()

        Dim paths As String() = TryCast(AppDomain.CurrentDomain.GetData(AppDomainDataName_AssemblyPaths), String())

        If paths Is Nothing Then
            Dim list As New List(Of String)()

            For Each key As String In ConfigurationManager.AppSettings.AllKeys
                If key.StartsWith(Configuration_PrivateApplicationPath + ".") Then
                    list.Add(GetPath(ConfigurationManager.AppSettings.Get(key)))
                End If
            Next key
            ' An empty result is still cached as an empty array, not Nothing, so configuration is
            ' scanned only once per domain. Example: key Application.BinaryFolder.1 with value
            ' .\plugins becomes the full path of plugins under BasePath.
            paths = list.ToArray()
            SetAssemblyPaths(paths)
        End If

        Return paths

    End Function

    Public Shared Function GetAssemblyName(ByVal fullAssemblyName As String) As String

        fullAssemblyName = fullAssemblyName.Trim()

        Dim i As Integer = fullAssemblyName.IndexOf(","c)

        If i = -1 Then
            Return fullAssemblyName
        End If

        Return fullAssemblyName.Substring(0, i).Trim()

    End Function
    Public Shared Function GetAssemblyNameFromTypeName(ByVal fullTypeName As String) As String

        fullTypeName = fullTypeName.Trim()

        Dim i As Integer = fullTypeName.IndexOf(","c)

        ' A type name without an assembly part names no assembly.
        If i = -1 Then
            Return String.Empty
        End If

        Return GetTypeName(fullTypeName.Substring(i + 1).Trim())

    End Function

    Public Shared Function GetTypeFromName(ByVal typeName As String) As Type

        Dim assemblyName As String = GetAssemblyNameFromTypeName(typeName)

        ' Compared lowercased, so any simple name beginning with "system" in any case takes this
        ' branch; an empty name does not.
        If assemblyName.ToLower.StartsWith("system") Then
            Dim a As Assembly = Nothing

            For Each loadedAsm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If String.Compare(GetTypeName(loadedAsm.FullName), assemblyName, True) = 0 Then
                    a = loadedAsm
                    Exit For
                End If
            Next

            If a Is Nothing Then

                ' Used when no loaded assembly matches: runtime-directory DLLs whose file name
                ' without extension equals the assembly name.
                For Each dll As String In Directory.GetFiles(RuntimeEnvironment.GetRuntimeDirectory(), "*.dll")
                    If StringComparer.OrdinalIgnoreCase.Equals(Path.GetFileNameWithoutExtension(dll), assemblyName) Then
                        a = System.Reflection.Assembly.LoadFrom(Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), dll))
                    End If
                Next

                If a Is Nothing Then
                    Throw New ApplicationException("Unknown assembly " + GetAssemblyNameFromTypeName(typeName))
                End If
            End If

            ' The type part before the first comma is looked up with throwOnError and ignoreCase
            ' both True, so a missing type throws instead of returning Nothing.
            Return a.GetType(GetTypeName(typeName), True, True)

        Else
            ' Also throws on a missing type and ignores case; assemblies the runtime cannot locate
            ' depend on an AssemblyResolve handler such as ClientApplication.ResolveAssembly.
            Return Type.GetType(typeName, True, True)
        End If

    End Function

    ' used internally
    Public Shared Function GetTypeName(ByVal typeName As String) As String

        typeName = typeName.Trim()

        Dim i As Integer = typeName.IndexOf(","c)

        If i = -1 Then
            Return typeName
        End If

        Return typeName.Substring(0, i).Trim()

    End Function

    ' returns a full local file path based on input or product path
    Public Shared Function GetPath(ByVal value As String) As String
        ' Only values starting with a dot are rebased: "..\lib" with BasePath C:\App becomes
        ' C:\lib through DirectoryInfo.FullName. Absolute or other values pass through unchanged.
        If value Is Nothing Then Return String.Empty
        If value.StartsWith(".") Then
            Dim dir As New DirectoryInfo(Path.Combine(BasePath, value))
            value = dir.FullName
        End If
        Return value
    End Function

    Public Shared ReadOnly Property BasePath() As String
        Get
            Dim appConfigPath As String = Nothing
            ' The first read fixes the value, so APP_CONFIG_FILE must already be set by then; Main
            ' sets it before Execute runs.
            If _basePath Is Nothing Then
                If AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE") IsNot Nothing Then appConfigPath = AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE").ToString()

                If appConfigPath Is Nothing OrElse appConfigPath.Length = 0 Then
                    _basePath = AppDomain.CurrentDomain.BaseDirectory
                Else
                    _basePath = Path.GetDirectoryName(appConfigPath)
                End If
            End If
            Return _basePath
        End Get
    End Property

    Public Shared Function FindAssemblyFilePath(ByVal assemblyFile As String) As String

        ' An extension is appended only when the name does not already end in .dll or .exe, in any
        ' case. "Foo" tries Foo.dll and then Foo.exe, while "Foo.DLL" is searched as given.
        Return FindAssemblyFilePath(assemblyFile, Not (assemblyFile.ToLower().EndsWith(".dll") OrElse assemblyFile.ToLower().EndsWith(".exe")))

    End Function

    ''' <summary>
    ''' Search order is BasePath, then each configured folder in key order, with .dll before .exe in
    ''' each; the first existing file wins, and Nothing means no match.
    ''' </summary>
    Public Shared Function FindAssemblyFilePath(ByVal assemblyFile As String, ByVal appendExtension As Boolean) As String

        If appendExtension Then

            If File.Exists(Path.Combine(BasePath, assemblyFile + ".dll")) Then
                Return Path.Combine(BasePath, assemblyFile + ".dll")
            End If

            If File.Exists(Path.Combine(BasePath, assemblyFile + ".exe")) Then
                Return Path.Combine(BasePath, assemblyFile + ".exe")
            End If

            For Each folder As String In GetAssemblyPaths()
                If File.Exists(Path.Combine(folder, assemblyFile + ".dll")) Then
                    Return Path.Combine(folder, assemblyFile + ".dll")
                End If

                If File.Exists(Path.Combine(folder, assemblyFile + ".exe")) Then
                    Return Path.Combine(folder, assemblyFile + ".exe")
                End If
            Next

        Else

            If File.Exists(Path.Combine(BasePath, assemblyFile)) Then
                Return Path.Combine(BasePath, assemblyFile)
            End If

            For Each folder As String In GetAssemblyPaths()
                If File.Exists(Path.Combine(folder, assemblyFile)) Then
                    Return Path.Combine(folder, assemblyFile)
                End If
            Next
        End If

        Return Nothing
    End Function

    Public Shared Function FindAssemblyFilePaths(ByVal assemblyFile As String) As String()

        Return FindAssemblyFilePaths(assemblyFile, Not (assemblyFile.ToLower().EndsWith(".dll") OrElse assemblyFile.ToLower().EndsWith(".exe")))

    End Function

    ''' <summary>
    ''' Walks the same order as FindAssemblyFilePath but collects every existing file instead of
    ''' stopping at the first. An empty array means none were found, and a folder listed twice or
    ''' equal to BasePath yields repeated entries.
    ''' </summary>
    Public Shared Function FindAssemblyFilePaths(ByVal assemblyFile As String, ByVal appendExtension As Boolean) As String()

        Dim list As New List(Of String)()

        If appendExtension Then

            If File.Exists(Path.Combine(BasePath, assemblyFile + ".dll")) Then
                list.Add(Path.Combine(BasePath, assemblyFile + ".dll"))
            End If

            If File.Exists(Path.Combine(BasePath, assemblyFile + ".exe")) Then
                list.Add(Path.Combine(BasePath, assemblyFile + ".exe"))
            End If

            For Each folder As String In GetAssemblyPaths()
                If File.Exists(Path.Combine(folder, assemblyFile + ".dll")) Then
                    list.Add(Path.Combine(folder, assemblyFile + ".dll"))
                End If

                If File.Exists(Path.Combine(folder, assemblyFile + ".exe")) Then
                    list.Add(Path.Combine(folder, assemblyFile + ".exe"))
                End If
            Next

        Else

            If File.Exists(Path.Combine(BasePath, assemblyFile)) Then
                list.Add(Path.Combine(BasePath, assemblyFile))
            End If

            For Each folder As String In GetAssemblyPaths()
                If File.Exists(Path.Combine(folder, assemblyFile)) Then
                    list.Add(Path.Combine(folder, assemblyFile))
                End If
            Next

        End If

        Return list.ToArray()

    End Function

    Friend Shared Function IsDebug() As Boolean
        Dim debug As Boolean = False
        ' A missing key, or a value TryParse rejects, leaves the result False; only "true" in any
        ' case turns it on.
        If ConfigurationManager.AppSettings(ApplicationDebug_ConfigKey) IsNot Nothing Then
            Boolean.TryParse(ConfigurationManager.AppSettings(ApplicationDebug_ConfigKey), debug)
        End If
        Return debug
    End Function

    Private Sub New()
    End Sub
End Class
