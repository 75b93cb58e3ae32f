Public Class MainForm

    ''' <summary>
    ''' Opens the setting window for the value given on the command line.
    ''' </summary>
    Public Sub New(ByVal value As Integer)
        ' This call is required by the designer.
        InitializeComponent()
        ValueLabel.Text = value.ToString()
    End Sub

End Class
