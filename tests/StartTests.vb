Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub Main_RunsTheConfiguredFormWithTheArgumentsAndCloses()
        ' Main runs the form named in the tests' App.config, SelfClosingForm, which records its
        ' input and closes itself.
        Main.Main(New String() {"one", "two"})

        Assert.Equal(New String() {"one", "two"}, SelfClosingForm.LastArgs)
        Assert.NotNull(SelfClosingForm.LastInfo)
        ' The splash stays up while the module shows and is gone right after LoginReady.
        Assert.True(SelfClosingForm.SplashOpenWhenShown)
        Assert.False(SelfClosingForm.SplashOpenAfterLoginReady)
        Assert.Empty(System.Windows.Forms.Application.OpenForms)
    End Sub

    <Fact>
    Public Sub Execute_ShowsAnErrorOverTheSplashAndEnds()
        ' The argument "fail" makes SelfClosingForm's constructor throw, and the error box must be
        ' owned by the splash.
        Dim owners As List(Of System.Windows.Forms.Form) = CloseMessageBoxes(Sub() ClientApplication.Execute(New String() {"fail"}, Nothing))
        Assert.IsType(Of SplashForm)(Assert.Single(owners))
        ' After the error, the splash is closed as well.
        Assert.Null(OpenSplash())
    End Sub

    <Fact>
    Public Sub ExecutableInfo_ShowsProgressAndErrorsOnTheSplashUntilItCloses()
        Dim info As New ExecutableInfo()
        info.InitializeUI()
        Dim splash As SplashForm = OpenSplash()
        Assert.Equal(info.ApplicationName, splash.Text)

        info.SetProgress("Step", 2, 4)
        ' The message label is added before both name labels, so it is the first Label in
        ' Controls.
        Assert.Equal("Step", splash.Controls.OfType(Of System.Windows.Forms.Label)().First().Text)
        Dim bar As System.Windows.Forms.ProgressBar = splash.Controls.OfType(Of System.Windows.Forms.ProgressBar)().Single()
        Assert.Equal(2, bar.Value)
        Assert.Equal(4, bar.Maximum)
        ' While the splash is open, the error box takes it as its owner.
        Assert.Same(splash, Assert.Single(CloseMessageBoxes(Sub() info.ReportException(New Exception("failed")))))

        ' Disposing the info closes the splash.
        info.Dispose()
        Assert.Null(OpenSplash())
        ' With the splash closed, progress is left alone and an error box has no owner.
        info.SetProgress("Later", 1, 1)
        info.LoginReady()
        Assert.Null(Assert.Single(CloseMessageBoxes(Sub() info.ReportException(New Exception("failed")))))
    End Sub

    <Fact>
    Public Sub AssemblyResolve_LoadsTheFileFoundInTheConfiguredFolders()
        Dim folder As String = NewFolder()
        Dim file As String = EmitAssembly(folder, "ResolveProbe")
        AssemblyResolutionTools.SetAssemblyPaths(New String() {folder})
        Try
            ' The display name carries version and culture, yet the file found in the configured
            ' folder is loaded, so its location is the emitted path.
            Dim resolved As Reflection.Assembly = ClientApplication.ResolveAssembly(Nothing, New ResolveEventArgs("ResolveProbe, Version=1.2.3.4, Culture=neutral, PublicKeyToken=null"))
            Assert.Equal(file, resolved.Location)
            ' An unknown name resolves to Nothing instead of throwing.
            Assert.Null(ClientApplication.ResolveAssembly(Nothing, New ResolveEventArgs("NoSuchAssembly")))
        Finally
            AssemblyResolutionTools.SetAssemblyPaths(Nothing)
        End Try
    End Sub
End Class
