Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms

#Region " Class ExecutableInfo "
Partial Public Class ExecutableInfo

    ''' <summary>
    ''' Each call below runs on the splash's own thread. With no splash open they leave it alone,
    ''' but ReportException then shows its message box on the caller's thread.
    ''' </summary>
    Private Sub CloseSplash()
        If _splash Is Nothing Then Return
        _splash.Invoke(New CloseHandler(AddressOf _splash.Close))
        _splash = Nothing
    End Sub

    Public Sub SetProgress(ByVal message As String, ByVal current As Integer, ByVal max As Integer)
        If _splash Is Nothing Then Return
        _splash.Invoke(New SetProgressHandler(AddressOf _splash.SetProgress), message, current, max)
    End Sub

    Public Sub ReportException(ByVal ex As Exception)
        If _splash Is Nothing Then
            SplashForm.ShowException(Nothing, ApplicationName, ex)
        Else
            _splash.Invoke(New ReportExceptionHandler(AddressOf _splash.ReportException), ex)
        End If
    End Sub
End Class
#End Region

#Region " Class SplashForm "
''' <summary>
''' Borderless, centred window with the logo, the application and company names, and the progress
''' of the start.
''' </summary>
Friend Class SplashForm
    Inherits Form

    Private _initialized As ManualResetEvent
    Private ReadOnly _message As New Label()
    Private ReadOnly _progress As New ProgressBar()

    Public Sub New(ByVal info As ExecutableInfo, ByVal initialized As ManualResetEvent)
        _initialized = initialized
        Text = info.ApplicationName
        Icon = New Icon(info.ApplicationIconStream)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(400, 300)

        Dim logo As New PictureBox()
        logo.Dock = DockStyle.Fill
        logo.Image = Image.FromStream(info.LogoImageStream)
        ' CenterImage crops the image to the box, Zoom scales it to fit.
        logo.SizeMode = If(info.CropLogoImage, PictureBoxSizeMode.CenterImage, PictureBoxSizeMode.Zoom)

        Dim applicationName As New Label()
        applicationName.Text = info.ApplicationName
        applicationName.Font = New Font(Font.FontFamily, 14, FontStyle.Bold)
        applicationName.Dock = DockStyle.Top
        applicationName.Height = 30

        Dim companyName As New Label()
        companyName.Text = info.CompanyName
        companyName.Dock = DockStyle.Top

        _message.Dock = DockStyle.Bottom
        _progress.Dock = DockStyle.Bottom

        ' Docking runs from the last control added to the first.
        Controls.AddRange(New Control() {logo, _message, companyName, applicationName, _progress})
    End Sub

    ''' <summary>
    ''' The handle exists by now. InitializeUI closes the event as soon as it is set, so it is
    ''' dropped here.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        _initialized.Set()
        _initialized = Nothing
    End Sub

    Public Sub SetProgress(ByVal message As String, ByVal current As Integer, ByVal max As Integer)
        _message.Text = message
        _progress.Maximum = max
        _progress.Value = current
    End Sub

    Public Sub ReportException(ByVal ex As Exception)
        ShowException(Me, Text, ex)
    End Sub

    ''' <summary>
    ''' Shows the exception's message, or its full text when Application.Debug is true.
    ''' </summary>
    Friend Shared Sub ShowException(ByVal owner As IWin32Window, ByVal caption As String, ByVal ex As Exception)
        Dim text As String = ex.Message
        If AssemblyResolutionTools.IsDebug() Then text = ex.ToString()
        MessageBox.Show(owner, text, caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
#End Region
