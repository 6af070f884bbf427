' Starts the desktop client. Main may swap the configuration file for one named by a first
' argument that begins with a dot. Execute then shows a splash on its own thread, hooks assembly
' resolution, builds the startup form from a configured type name and runs it as the main window.
' ExecutableInfo is handed to that form and owns the splash, which LoginReady or Dispose closes.
' The configuration file must be set before Execute, because AssemblyResolutionTools.BasePath
' caches its directory on first use.
Imports System.IO
Imports System.Threading
Imports System.Reflection
Imports System.Windows.Forms

#Region " Class ClientApplicationMainSettings "
Class ClientApplicationMainSettings
    Public Shared ReadOnly StartupTypeName As String = Nothing
    ''' <summary>
    ''' When True, Execute creates the splash and catches startup exceptions to report them; when
    ''' False, exceptions propagate after the Finally block runs.
    ''' </summary>
    Public Shared ReadOnly AllowUIInteraction As Boolean = True

    Private Sub New()
    End Sub
End Class
#End Region

#Region " Class ClientApplication "
''' <summary>
''' Shows the splash, then creates the configured startup form with (args, info) and runs it as the
''' main window. Its assemblies are found through AssemblyResolutionTools.
''' </summary>
Public Class ClientApplication

    Public Const Configuration_StartupType As String = "Application.StartupType"

    Public Shared Sub Execute(ByVal args() As String, ByVal info As ExecutableInfo)
        If info Is Nothing Then
            info = New ExecutableInfo()
            If ClientApplicationMainSettings.AllowUIInteraction Then info.InitializeUI()
        End If
        ' Hooked before the startup type is loaded so that its assemblies can be found in BasePath
        ' or the configured folders.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly

        Try
            Dim typeName As String = ClientApplicationMainSettings.StartupTypeName
            If typeName Is Nothing Then typeName = ConfigurationManager.AppSettings(Configuration_StartupType)

            info.SetProgress("Loading " + typeName, 1, 2)
            Dim startupType As Type = AssemblyResolutionTools.GetTypeFromName(typeName)
            info.SetProgress("Starting " + startupType.Name, 2, 2)
            ' The startup type needs a constructor taking (String(), ExecutableInfo) and must be a
            ' Form; Application.Run blocks until that form closes.
            System.Windows.Forms.Application.Run(DirectCast(Activator.CreateInstance(startupType, args, info), Form))
        Catch ex As Exception When ClientApplicationMainSettings.AllowUIInteraction
            info.ReportException(ex)
        Finally
            info.Dispose()
        End Try
    End Sub

    Friend Shared Function ResolveAssembly(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
        Dim filePath As String = AssemblyResolutionTools.FindAssemblyFilePath(AssemblyResolutionTools.GetAssemblyName(e.Name))
        ' Returning Nothing tells the runtime this handler could not supply the assembly, so the
        ' load fails as usual.
        If filePath Is Nothing Then Return Nothing
        Return System.Reflection.Assembly.LoadFrom(filePath)
    End Function

    Private Sub New()
    End Sub
End Class
#End Region

#Region " Class ExecutableInfo "
Partial Public Class ExecutableInfo
    Inherits MarshalByRefObject

    Private Delegate Sub CloseHandler()
    Private Delegate Sub ReportExceptionHandler(ByVal ex As System.Exception)
    Private Delegate Sub SetProgressHandler(ByVal message As String, ByVal current As Integer, ByVal max As Integer)

    Private Shared _splash As SplashForm

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Blocks the caller until the splash thread signals the event handed to SplashForm, then
    ''' releases the event.
    ''' </summary>
    Public Sub InitializeUI()
        Dim initialized As New ManualResetEvent(False)
        Dim uiThread As New Thread(AddressOf InitUIThreadProc)
        uiThread.Start(initialized)
        initialized.WaitOne()
        initialized.Close()
    End Sub

    Private Sub InitUIThreadProc(state As Object)
        _splash = New SplashForm(Me, DirectCast(state, ManualResetEvent))
        state = Nothing
        System.Windows.Forms.Application.Run(_splash)

    End Sub

    Public ReadOnly Property ApplicationIconStream() As Stream
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("VALDEZO.MIM.Application.logo.ico")
        End Get
    End Property
    Public ReadOnly Property ApplicationName() As String
        Get
            Return "MDofficeManager"
        End Get
    End Property
    Public ReadOnly Property LogoImageStream() As Stream
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("VALDEZO.MIM.Application.logo2.PNG")
        End Get
    End Property
    Public ReadOnly Property CompanyName() As String
        Get
            Return "Example Software Corp."
        End Get
    End Property
    Public ReadOnly Property CropLogoImage() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Sub LoginReady()
        CloseSplash()
    End Sub

    ''' <summary>
    ''' Returning Nothing gives this remoting object an infinite lease, so proxies to it do not
    ''' expire.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub Dispose()
        CloseSplash()
    End Sub
End Class
#End Region

Class Main

    <STAThread()> Public Shared Sub Main(ByVal args() As String)
        Dim configFile As String = AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE").ToString()
        ' Example: config C:\App\app.exe.config and args(0) .\alt.config give C:\App\.\alt.config.
        ' It is stored before anything reads BasePath.
        If Not (args Is Nothing) AndAlso Not (args.Length = 0) AndAlso args(0).StartsWith(".") Then
            configFile = Path.Combine(Path.GetDirectoryName(configFile), args(0))
        End If
        AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", configFile)
        VALDEZO.MIM.Application.ClientApplication.Execute(args, Nothing)
    End Sub
End Class
