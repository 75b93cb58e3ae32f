''' <summary>
''' Settings of this run: the application name comes from the command line and titles the dialogs.
''' </summary>
Friend Module AppSettings
    Friend ApplicationName As String = ""
End Module
