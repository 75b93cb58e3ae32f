''' <summary>
''' Shows a dialog titled with the application name, with its two buttons centred as a pair when it
''' is built. The open button's left edge is half the client width minus half the width of both
''' buttons plus the margin. For example, width 300 with two 75-wide buttons gives 150 − 77.5 =
''' 72.5, which CInt rounds to 72. The end button sits one margin to its right. Open starts the
''' update URL and then closes the dialog.
''' </summary>
Public Class LaunchDialog

    Const ButtonWidthMargin As Integer = 5


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        LaunchDialog_Load()
    End Sub

    Private Sub LaunchDialog_Load()
        Me.Icon = My.Resources.SC
        Me.Text = AppSettings.ApplicationName

        'Resize didn't work properly
        Dim Formwidth As Integer = Me.ClientSize.Width
        Dim btOpenwidth As Integer = btOpen.Width
        Dim btEndwidth As Integer = btEnd.Width

        Dim newport1x As Integer

        newport1x = CInt((Formwidth / 2) - ((btOpenwidth + ButtonWidthMargin + btEndwidth) / 2))

        btOpen.Location = New Point(newport1x, btOpen.Location.Y)
        btEnd.Location = New Point(btOpen.Right + ButtonWidthMargin, btOpen.Location.Y)
    End Sub


    Private Sub btOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOpen.Click
        System.Diagnostics.Process.Start(LicenseTexts.UpdateUrl())
        Me.Close()
    End Sub

    Private Sub btEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btEnd.Click
        Me.Close()
    End Sub
End Class
