''' <summary>
''' The start job: the program's main form is Form1's default instance, as the user first sees it.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Reaches the protected OnCreateMainForm that the application framework calls at start.
    ''' </summary>
    Private Class Starter
        Inherits Global.TelsaRio.My.MyApplication

        Function CreateMainForm() As System.Windows.Forms.Form
            OnCreateMainForm()
            Return MainForm
        End Function
    End Class

    <Fact>
    Public Sub StartShowsTheDefaultFormWithoutTheOnlyButtons()
        Dim form = Global.TelsaRio.My.MyProject.Forms.Form1
        Assert.Same(form, New Starter().CreateMainForm())
        form.Show()
        Try
            Assert.Equal("CI Dash Update v1.00.00", form.Text)
            Assert.Equal("Please select firmware file", form.firmwarePathBox.Text)
            Assert.True(form.updateDisplayButton.Visible)
            Assert.False(form.imagesOnlyButton.Visible)
            Assert.False(form.displayFirmwareOnly.Visible)
        Finally
            Global.TelsaRio.My.MyProject.Forms.Form1 = Nothing
        End Try
    End Sub

End Class
