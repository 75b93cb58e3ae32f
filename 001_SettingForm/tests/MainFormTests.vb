''' <summary>
''' Checks that the window shows the value it was constructed with, as visible label text, once
''' shown.
''' </summary>
Public Class MainFormTests
    <Fact>
    Public Sub WindowShowsTheValueItWasOpenedWith()
        Using form As New Global.SettingForm.MainForm(3)
            form.Show()
            Assert.Equal("3", form.ValueLabel.Text)
            Assert.True(form.ValueLabel.Visible)
        End Using
    End Sub
End Class
