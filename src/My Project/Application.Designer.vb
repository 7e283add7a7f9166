Namespace My

    ''' <summary>
    ''' Starts Form1's default instance as the main form, so the window shown is the one that
    ''' UsbCommunication reaches through Form1.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TelsaRio.Form1
        End Sub

    End Class

End Namespace
