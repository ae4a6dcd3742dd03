''' <summary>
''' Starts the program through AppHost as Startup.Main does, runs check once the window is idle,
''' then closes the window and hands on any failure.
''' </summary>
Friend Module WindowDriver
    Friend Sub Run(arguments As String(), check As Action(Of MainForm))
        Dim failure As Exception = Nothing
        Dim handler As EventHandler = Nothing
        handler = Sub(sender, e)
                      RemoveHandler Application.Idle, handler
                      Try
                          check(Startup.Window)
                      Catch ex As Exception
                          failure = ex
                      End Try
                      Startup.Window.Close()
                  End Sub
        AddHandler Application.Idle, handler
        AppHost.GetInstance().Run(arguments, String.Empty, Nothing)
        If failure IsNot Nothing Then Throw New Exception("Check failed", failure)
    End Sub
End Module
