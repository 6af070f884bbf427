' Stand-in for the application's own module, which is not in this repository: the window that
' the launcher starts as its main window.
Imports System.Windows.Forms
Imports VALDEZO.MIM.Application

Public Class ModuleForm
    Inherits Form

    Private ReadOnly _info As ExecutableInfo

    Public Sub New(ByVal args() As String, ByVal info As ExecutableInfo)
        _info = info
        Text = info.ApplicationName + " " + String.Join(" ", args)
        Dim companyName As New Label()
        companyName.Text = info.CompanyName
        companyName.Dock = DockStyle.Fill
        Controls.Add(companyName)
        info.SetProgress("Module ready", 1, 1)
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        _info.LoginReady()
    End Sub
End Class
