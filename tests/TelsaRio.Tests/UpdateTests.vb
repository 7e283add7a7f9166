<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The three update jobs, clicked on Form1's default instance, and the file and reply faults they
''' rest on, with the display stand-in attached and keeping its memories in this test's folder.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' The lines stored between the two break lines of the test file. The tests compare
    ''' records.hex, read back line by line, with this array, so the display must keep every record
    ''' in this order.
    ''' </summary>
    Private Shared ReadOnly Records As String() = {":10000000000102030405060708090A0B0C0D0E0F78", ":0400100001041020B7", ":00000001FF"}

    ''' <summary>
    ''' Holds SOH, EOT and DLE, which are sent behind a DLE, and ends in a chunk of 11 bytes.
    ''' </summary>
    Private Shared ReadOnly Images As Byte() = Enumerable.Range(0, 75).Select(Function(i) CByte(i Mod 17)).ToArray()

    ''' <summary>
    ''' xUnit builds one instance per test, so each test gets its own folder, named from a new GUID.
    ''' The firmware file and the display's memory files therefore start fresh for every test.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "dash-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly firmwareFile As String = Path.Combine(folder, "test.dashfw")
    ''' <summary>
    ''' Attach sets this and Unplug clears it. Dispose checks it for Nothing to see whether a
    ''' display process is still running.
    ''' </summary>
    Private display As Process

    ''' <summary>
    ''' Builds the firmware file as a title line, the display break, the records joined by CRLF, and
    ''' the images break ended by a bare LF, followed by the raw image bytes. Tests that need
    ''' another layout overwrite this file.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
        Using stream As New FileStream(firmwareFile, FileMode.Create)
            Dim header As String = "Dash firmware for the tests" & vbCrLf & "-- Display Break --" & vbCrLf & String.Join(vbCrLf, Records) & vbCrLf & "-- Images Break --" & vbLf
            ' ASCII gives one byte per character, so header.Length is also the byte count to
            ' write.
            stream.Write(Text.Encoding.ASCII.GetBytes(header), 0, header.Length)
            stream.Write(Images, 0, Images.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Unplug runs before the folder is deleted, so the display process has exited by the time its
    ''' files are removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If display IsNot Nothing Then Unplug()
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Starts the display stand-in and waits until it is attached.
    ''' </summary>
    Private Sub Attach(Optional ByVal options As String = "")
        ' Display.exe must sit next to the test assembly. It runs under mono with the options and
        ' then the quoted folder as its last argument.
        Dim displayExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Display.exe")
        display = Process.Start(New ProcessStartInfo("mono", """" & displayExe & """ " & options & " """ & folder & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        ' Blocks on the process's first output line. A process that prints anything else fails the
        ' test here, before any click.
        Assert.StartsWith("Display attached", display.StandardOutput.ReadLine())
    End Sub

    ''' <summary>
    ''' Ends the display stand-in and returns the lines it printed.
    ''' </summary>
    Private Function Unplug() As String
        ' Input is closed before the read. This relies on the process ending once its input
        ' closes; otherwise ReadToEnd would never return.
        display.StandardInput.Close()
        Dim log As String = display.StandardOutput.ReadToEnd()
        display.WaitForExit()
        display = Nothing
        Return log
    End Function

    ''' <summary>
    ''' Shows Form1's default instance, chooses the test's file as "..." would, clicks the button
    ''' (shown, as -s does) and returns the status box's text.
    ''' </summary>
    Private Function Click(ByVal button As Func(Of Global.TelsaRio.Form1, Button), Optional ByVal chooseFile As Boolean = True) As String
        ' Setting the default instance to Nothing in Finally disposes it. The next call therefore
        ' gets a new form with the initial path text and status.
        Dim form As Global.TelsaRio.Form1 = Global.TelsaRio.My.MyProject.Forms.Form1
        form.Show()
        Try
            ' With chooseFile False, the box keeps its initial "Please select firmware file",
            ' which the update job must report as a file error.
            If chooseFile Then
                form.firmwarePathBox.Text = firmwareFile
            End If
            ' PerformClick raises Click only on a visible, enabled button. Buttons hidden at
            ' start, such as imagesOnlyButton, are shown first.
            button(form).Visible = True
            button(form).PerformClick()
            ' The status is read here, before Finally disposes the form.
            Return form.statusBox.Text
        Finally
            Global.TelsaRio.My.MyProject.Forms.Form1 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives the path of a memory file the display keeps in the test folder, such as images.bin or
    ''' records.hex.
    ''' </summary>
    Private Function Memory(ByVal name As String) As String
        Return Path.Combine(folder, name)
    End Function

    <Fact>
    Public Sub UpdateDisplayFromRunningModeSendsImagesAndFirmwareAndRunsTheDisplayAgain()
        Attach()
        Dim status As String = Click(Function(form) form.updateDisplayButton)

        Assert.Contains("Image Data Update Complete!", status)
        Assert.Contains("Firmware Update Complete!", status)
        Assert.Equal(Images, File.ReadAllBytes(Memory("images.bin")))
        Assert.Equal(Records, File.ReadAllLines(Memory("records.hex")))
        Dim log As String = Unplug()
        ' The log must show the display went from running mode to bootloader mode and back.
        Assert.Contains("0x02 erase boot sector: restarted in bootloader mode", log)
        Assert.Contains("0x05 run: restarted in running mode", log)
    End Sub

    <Fact>
    Public Sub ImagesOnlySendsTheImagesAndNoRecord()
        Attach()
        Dim status As String = Click(Function(form) form.imagesOnlyButton)

        Assert.Contains("Image Data Update Complete!", status)
        Assert.DoesNotContain("Firmware Update Complete!", status)
        Assert.Equal(Images, File.ReadAllBytes(Memory("images.bin")))
        ' records.hex must exist and hold no line.
        Assert.Empty(File.ReadAllLines(Memory("records.hex")))
    End Sub

    <Fact>
    Public Sub FirmwareOnlyFromBootloaderModeProgramsWithoutErasingTheBootSector()
        ' With -b, the display starts in bootloader mode, so the job reports Bootload Mode and
        ' skips the boot sector erase.
        Attach("-b")
        Dim status As String = Click(Function(form) form.displayFirmwareOnly)

        Assert.Contains("Bootload Mode", status)
        Assert.Contains("Firmware Update Complete!", status)
        Assert.DoesNotContain("Erase Boot Sector", status)
        Assert.Equal(Records, File.ReadAllLines(Memory("records.hex")))
        Assert.Empty(File.ReadAllBytes(Memory("images.bin")))
        Assert.Contains("0x05 run: restarted in running mode", Unplug())
    End Sub

    <Fact>
    Public Sub ImagesOnlyFindsTheImagesBreakOnlyWhereTheFileHasIt()
        Attach()
        ' Without the images break the job fails. After the break is appended as the file's last
        ' bytes, it succeeds and sends no image byte.
        File.WriteAllText(firmwareFile, "-- Display Break --" & vbCrLf & String.Join(vbCrLf, Records) & vbCrLf)
        Dim status As String = Click(Function(form) form.imagesOnlyButton)
        Assert.Contains("Image File Error!", status)
        Assert.DoesNotContain("Image Data Update Complete!", status)

        ' The break as the file's last bytes: no image data follows it.
        File.AppendAllText(firmwareFile, "-- Images Break --" & vbLf)
        status = Click(Function(form) form.imagesOnlyButton)
        Assert.Contains("Image Data Update Complete!", status)
        Assert.Empty(File.ReadAllBytes(Memory("images.bin")))
    End Sub

    <Fact>
    Public Sub FirmwareOnlyFailsOnAFileWithoutABreakLineAndDoesNotRunTheDisplay()
        Attach("-b")
        File.WriteAllText(firmwareFile, String.Join(vbCrLf, Records) & vbCrLf & "-- Images Break --" & vbLf)
        Dim status As String = Click(Function(form) form.displayFirmwareOnly)
        Assert.Contains("Fail (Line 0)", status)
        Assert.Empty(File.ReadAllLines(Memory("records.hex")))

        File.WriteAllText(firmwareFile, "-- Display Break --" & vbCrLf & String.Join(vbCrLf, Records) & vbCrLf)
        status = Click(Function(form) form.displayFirmwareOnly)
        Assert.Contains("Fail (Line 3)", status)
        Assert.DoesNotContain("Firmware Update Complete!", status)
        Assert.Equal(Records, File.ReadAllLines(Memory("records.hex")))
        Assert.DoesNotContain("0x05 run", Unplug())
    End Sub

    ''' <summary>
    ''' The display is paused while a version command waits for its reply, through both exchange
    ''' functions: each waits out the program's timeout and fails. The display then goes on, and
    ''' its late reply ends the pending read before the next exchange.
    ''' </summary>
    <Fact>
    Public Sub ExchangesFailWhenTheDisplayDoesNotAnswer()
        Dim versionFrame As Byte() = {1, 16, 1, 33, 16, 16, 4}
        Attach()
        Dim form As Global.TelsaRio.Form1 = Global.TelsaRio.My.MyProject.Forms.Form1
        form.Show()
        Try
            ' The frame goes into the form's output buffer as well, because the second exchange
            ' function takes no arguments.
            versionFrame.CopyTo(form.outputBuffer, 0)
            form.outputBufferLength = versionFrame.Length
            For Each exchange As Func(Of Boolean) In {
                    Function() Global.TelsaRio.UsbCommunication.NewExchangeInputAndOutputReports(versionFrame, versionFrame.Length - 1),
                    Function() Global.TelsaRio.UsbCommunication.ExchangeInputAndOutputReports()}
                Assert.True(Global.TelsaRio.UsbCommunication.FindTheHid())
                ' SIGSTOP pauses the display process until the exchange has waited out its
                ' timeout, and SIGCONT then resumes it.
                Process.Start("kill", "-STOP " & display.Id).WaitForExit()
                Dim answered As Boolean = exchange()
                Process.Start("kill", "-CONT " & display.Id).WaitForExit()
                ' Messages are pumped until the late reply ends the pending read. Otherwise the
                ' next exchange would meet the old reply.
                While Global.TelsaRio.UsbCommunication.waitForDataFlag
                    Application.DoEvents()
                End While
                Assert.False(answered)
            Next
        Finally
            Global.TelsaRio.My.MyProject.Forms.Form1 = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub UpdateReportsAMissingDisplayAndAMissingFile()
        ' No display is attached yet, so the job stops at the search.
        Dim status As String = Click(Function(form) form.updateDisplayButton)
        Assert.Contains("Display not found!", status)
        Assert.DoesNotContain("Display Found", status)

        Attach()
        ' With a display attached, the file check fails, and the status must show the display was
        ' found.
        status = Click(Function(form) form.updateDisplayButton, chooseFile:=False)
        Assert.Contains("File error!", status)
        Assert.DoesNotContain("Display not found!", status)
    End Sub

End Class
