''' <summary>
''' The program's own host: it creates the main window and runs the message loop until the window
''' closes.
''' </summary>
Friend NotInheritable Class AppHost
    Private Shared ReadOnly instance As New AppHost()

    ''' <summary>
    ''' The arguments handed to Run, for the parts that read them.
    ''' </summary>
    Friend Arguments As String() = {}

    Private Sub New()
    End Sub

    Friend Shared Function GetInstance() As AppHost
        Return instance
    End Function

    ''' <summary>
    ''' The command-line arguments without the program's own path.
    ''' </summary>
    Friend Shared Function GetArguments() As String()
        Return Environment.GetCommandLineArgs().Skip(1).ToArray()
    End Function

    ''' <summary>
    ''' text is the hidden text that Startup.Main hands over; it is passed through unread.
    ''' </summary>
    Friend Sub Run(ByVal arguments As String(), ByVal text As String, ByVal splash As Form)
        Me.Arguments = arguments
        Startup.Window = New MainForm()
        Application.Run(Startup.Window)
    End Sub
End Class
