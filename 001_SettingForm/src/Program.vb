''' <summary>
''' Starts the Windows Forms app and passes an integer from the first command-line argument to
''' MainForm, or 1 when no argument is given.
''' </summary>
Module Program

    <STAThread>
    Public Sub Main(args As String())
        Dim value As Integer = 1
        Dim cmds = Environment.GetCommandLineArgs

        ' Element 0 is the program's own path, so the first user argument is at index 1.
        If cmds.Count > 1 Then
            ' If the argument is not an integer, TryParse sets value to 0 instead of keeping the
            ' default of 1.
            Integer.TryParse(cmds(1), value)
        End If

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New MainForm(value))
    End Sub

End Module
