Module Startup
    Friend Window As MainForm
    ''' <summary>
    ''' The main entry point for the application.
    ''' </summary>
    <STAThread()>
    Public Sub Main()
        ' Windows Forms needs the single-threaded apartment that STAThread gives Main.
        AppHost.GetInstance().Run(AppHost.GetArguments(), "2`<NM1GU]#", Nothing)
    End Sub

End Module
