''' <summary>
''' Enables visual styles, then runs the message loop until the splash window closes.
''' </summary>
Friend Module Program
    <STAThread>
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New LoadingForm())
    End Sub
End Module
