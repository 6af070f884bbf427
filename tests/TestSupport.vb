Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports Xunit

' The tests share the splash and the domain's assembly paths.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The module form that the tests' App.config names: it records what it was given, calls
''' LoginReady once shown, and closes itself. Given the argument "fail", it throws instead.
''' </summary>
Public Class SelfClosingForm
    Inherits Form

    Friend Shared LastArgs As String()
    Friend Shared LastInfo As ExecutableInfo
    Friend Shared SplashOpenWhenShown, SplashOpenAfterLoginReady As Boolean

    Public Sub New(ByVal args() As String, ByVal info As ExecutableInfo)
        LastArgs = args
        LastInfo = info
        If args.Contains("fail") Then Throw New InvalidOperationException("The module failed.")
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        SplashOpenWhenShown = TestSupport.OpenSplash() IsNot Nothing
        LastInfo.LoginReady()
        SplashOpenAfterLoginReady = TestSupport.OpenSplash() IsNot Nothing
        Close()
    End Sub
End Class

Friend Module TestSupport

    Friend Function OpenSplash() As SplashForm
        Return System.Windows.Forms.Application.OpenForms.OfType(Of SplashForm)().FirstOrDefault()
    End Function

    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Runs callback in a new domain whose config file holds the given appSettings entries, with
    ''' data in its domain data "data", and returns what it leaves in "result".
    ''' </summary>
    Friend Function RunInDomain(ByVal appSettings As String, ByVal callback As CrossAppDomainDelegate, ByVal data As Object) As Object
        Dim setup As AppDomainSetup = AppDomain.CurrentDomain.SetupInformation
        setup.ConfigurationFile = Path.Combine(NewFolder(), "test.config")
        File.WriteAllText(setup.ConfigurationFile, "<configuration><appSettings>" + appSettings + "</appSettings></configuration>")
        Dim domain As AppDomain = AppDomain.CreateDomain("test", Nothing, setup)
        domain.SetData("data", data)
        domain.DoCallBack(callback)
        Dim result As Object = domain.GetData("result")
        AppDomain.Unload(domain)
        Return result
    End Function

    ''' <summary>
    ''' Writes folder/name.dll, an assembly of version 1.2.3.4 larger than 8 KB. It is built in
    ''' another domain, so this one holds no assembly of that name.
    ''' </summary>
    Friend Function EmitAssembly(ByVal folder As String, ByVal name As String) As String
        RunInDomain("", AddressOf Emit, New String() {folder, name})
        Return Path.Combine(folder, name + ".dll")
    End Function

    Friend Sub Emit()
        Dim data As String() = DirectCast(AppDomain.CurrentDomain.GetData("data"), String())
        Dim name As New AssemblyName(data(1))
        name.Version = New Version(1, 2, 3, 4)
        Dim builder As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, data(0))
        Dim moduleBuilder As ModuleBuilder = builder.DefineDynamicModule(name.Name, name.Name + ".dll")
        moduleBuilder.DefineInitializedData("Padding", New Byte(8191) {}, FieldAttributes.Public)
        moduleBuilder.CreateGlobalFunctions()
        builder.Save(name.Name + ".dll")
    End Sub

    ''' <summary>
    ''' Runs action, closing each message box that opens meanwhile, and returns the owners of
    ''' those boxes (Nothing for a box without one).
    ''' </summary>
    Friend Function CloseMessageBoxes(ByVal action As Action) As List(Of Form)
        Dim boxes As New List(Of Form)()
        Dim owners As New List(Of Form)()
        Dim timer As New System.Threading.Timer(
            Sub(state)
                SyncLock boxes
                    Try
                        For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToArray()
                            If f.Modal AndAlso Not boxes.Contains(f) Then
                                f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                                boxes.Add(f)
                                owners.Add(f.Owner)
                            End If
                        Next
                    Catch ex As InvalidOperationException
                        ' The open forms changed meanwhile, or a box has no handle yet: the next tick tries again.
                    End Try
                End SyncLock
            End Sub, Nothing, 200, 200)
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return owners
    End Function
End Module
