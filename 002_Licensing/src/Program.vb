''' <summary>
''' Starts the launcher by handing the whole run to LauncherModule.Run, on a single-threaded
''' apartment thread as Windows Forms dialogs need.
''' </summary>
Module Program

    <STAThread()>
    Public Sub Main()
        LauncherModule.Run()
    End Sub

End Module
