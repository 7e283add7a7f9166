' Updates a display unit over USB HID from one firmware file. The file's hex text records are
' flashed as program code, and its binary section after the Images Break marker is written to SFM
' memory as image data. Every operation goes through sendCommand. It frames a command with a CRC
' and SOH/DLE/EOT bytes into outputBuffer, calls UsbCommunication.ExchangeInputAndOutputReports,
' and unpacks the reply from inputBuffer into dataFromEcu for the caller to check. A firmware
' update must find the display, erase its boot sector if it runs normally, find it again in boot
' mode, erase flash, send the records and then start the code.
Imports System.IO

Public Class Form1
    Const VERSION_MAJOR As Integer = 1
    Const VERSION_MINOR As Integer = 0
    Const VERSION_BUILD As Integer = 0

    Public SuperUserFlag As Boolean = False

    Const BUTTON_FIND_DEVICE As Integer = 0
    Const BUTTON_GET_DISPLAY_VERSION As Integer = 1
    Const BUTTON_ERASE_DISPLAY_BOOT As Integer = 2
    Const BUTTON_ERASE_DISPLAY_FLASH As Integer = 3
    Const BUTTON_PROGRAM_DISPLAY As Integer = 4
    Const BUTTON_RUN_DISPLAY As Integer = 5
    Const BUTTON_GET_E4_VERSION As Integer = 6
    Const BUTTON_ERASE_E4_BOOT As Integer = 7
    Const BUTTON_ERASE_E4_FLASH As Integer = 8
    Const BUTTON_FLASH_E4_STATUS As Integer = 9
    Const BUTTON_PROGRAM_E4 As Integer = 10
    Const BUTTON_FLASH_E4_SETUP As Integer = 11
    Const BUTTON_REBOOT_DISPLAY As Integer = 12
    Const BUTTON_SFM_ERASE As Integer = 13
    Const BUTTON_SFM_STATUS As Integer = 14
    Const BUTTON_SFM_PROGRAM As Integer = 15
    Const BUTTON_PARSE_CONFIG As Integer = 16
    Const BUTTON_ERASE_CAL As Integer = 17

    ''' <summary>
    ''' Mode byte the display returns at dataFromEcu(1) of a version reply. loadFirmware needs
    ''' DISPLAY_MODE_OK before erasing the boot sector and DISPLAY_MODE_BOOT before erasing flash,
    ''' while loadImages accepts either one.
    ''' </summary>
    Const DISPLAY_MODE_OK As Integer = &H44
    Const DISPLAY_MODE_BOOT As Integer = &H42

    Const BOOT_COMMAND_DISPLAY_ERASE_BOOT As Integer = &H10

    Public Const BOOT_COMMAND_VERSION As Integer = &H1

    Const BOOT_COMMAND_DISPLAY_ERASE_FLASH As Integer = &H2
    Public Const BOOT_COMMAND_DISPLAY_PROGRAM_FLASH As Integer = &H3
    Public Const BOOT_COMMAND_DISPLAY_READ_CRC As Integer = &H4


    Const BOOT_COMMAND_DISPLAY_RUN_CODE As Integer = &H5
    Public Const BOOT_COMMAND_DISPLAY_REBOOT As Integer = &HB
    Public Const BOOT_COMMAND_SFM_READ_STATUS As Integer = &HC
    Public Const BOOT_COMMAND_SFM_BULK_ERASE As Integer = &HD
    Public Const BOOT_COMMAND_SFM_WRITE_DATA As Integer = &HE

    ''' <summary>
    ''' Framing bytes. Each frame opens with SOH and closes with EOT, and any payload or CRC byte
    ''' equal to one of these three is sent with a DLE in front of it.
    ''' </summary>
    Public Const BOOT_SOH As Integer = 01
    Public Const BOOT_EOT As Integer = 04
    Public Const BOOT_DLE As Integer = 16

    ''' <summary>
    ''' ProgressTimer ticks every 100 ms while an erase or transfer runs, adding one dot to
    ''' statusBox per tick.
    ''' </summary>
    Private WithEvents ProgressTimer As Timer
    ''' <summary>
    ''' TimeoutTimer has a 9000 ms interval and nothing in this class enables it; its Tick handler
    ''' reports a timeout and closes the USB link.
    ''' </summary>
    Friend WithEvents TimeoutTimer As Timer
    Private WithEvents DelayTimer As Timer
    Private DelayTimerCounter As Integer
    ''' <summary>
    ''' Shared and public. New creates it with an 8000 ms interval and leaves it stopped, so Elapsed
    ''' only fires after other code starts it.
    ''' </summary>
    Public Shared tmrReadTimeout As System.Timers.Timer

    Dim displayMode As Byte
    Dim sfmStatus As Byte
    Dim diagnosticFlag As Boolean

    ''' <summary>
    ''' Decoded reply of the last sendCommand. sendCommand zeroes all 301 entries first, then stores
    ''' the bytes after SOH with escapes removed, so index 0 holds the byte callers compare with the
    ''' command code they sent.
    ''' </summary>
    Public dataFromEcu(300) As Byte
    Public dataFromEcuLength As Byte
    Public displayVersionMajor As Byte
    Public displayVersionMinor As Byte
    Public displayVersionBuild As Byte
    Public displayVersionString As String
    Public displayBadBmpFlag As Byte

    Public msgBoxTitle As String

    ''' <summary>
    ''' Payload for BOOT_COMMAND_DISPLAY_PROGRAM_FLASH. sendFile copies one converted record here,
    ''' and sendCommand places it after the command byte.
    ''' </summary>
    Public dataToEcu(300) As Byte
    Public dataToEcuLength As Byte
    ''' <summary>
    ''' Bytes parsed from one text record by convertIntelData; intelDataLength counts them.
    ''' </summary>
    Public intelData(300) As Byte
    Public intelDataLength As Byte
    ''' <summary>
    ''' Set by stopTask. The record loop in sendFile and the chunk loop in sendImageFile leave after
    ''' the current send when they see it, then clear it and skip their failure line.
    ''' </summary>
    Public stopTaskFlag As Boolean
    Public myRecord As Integer
    Public ignoreErrorFlag As Boolean
    ''' <summary>
    ''' SFM write address. sendImageFile starts it at 0 and advances it by each chunk's length, and
    ''' sendCommand packs its bits 0 to 23 into the write header.
    ''' </summary>
    Public sfmAddress As UInt32
    Public sfmLength As UInt16
    Public sfmData() As Byte
    ''' <summary>
    ''' sendCommand fills outputBuffer and outputBufferLength before calling
    ''' UsbCommunication.ExchangeInputAndOutputReports, and scans inputBuffer for the reply frame
    ''' after the call returns.
    ''' </summary>
    Public inputBuffer(300) As Byte
    Public inputBufferLength As Byte
    Public outputBuffer(300) As Byte
    Public outputBufferLength As Byte
    Public ecuFoundFlag As Boolean
    Public ecuInBootModeFlag As Boolean
    Public ecuOnline As Boolean

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent and before the SuperUserFlag test at the end of New, so
        ' the -s switch decides whether the two single-step buttons stay visible.
        CheckForCommandLineArgs()
        ProgressTimer = New Timer()
        ProgressTimer.Interval = 100
        DelayTimer = New Timer()
        TimeoutTimer = New Timer()
        TimeoutTimer.Interval = 9000
        tmrReadTimeout = New System.Timers.Timer(8000)
        AddHandler tmrReadTimeout.Elapsed, AddressOf UsbCommunication.OnReadTimeout
        ' Setting SynchronizingObject to the form makes the System.Timers Elapsed handler run on
        ' the UI thread instead of a thread-pool thread.
        tmrReadTimeout.SynchronizingObject = Me
        tmrReadTimeout.Stop()
        firmwarePathBox.Text = "Please select firmware file"
        ' With the constants 1, 0 and 0 this gives 1.00.00, because padZeros widens minor and
        ' build to two digits.
        Dim vString As String = CStr(VERSION_MAJOR) + "." + padZeros(VERSION_MINOR, 2) + "." + padZeros(VERSION_BUILD, 2)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MaximumSize = New System.Drawing.Size(505, 550)
        Me.MinimumSize = New System.Drawing.Size(505, 550)
        Me.Text = "CI Dash Update v" + vString
        ' Hands this form to UsbCommunication before any button can start a transfer.
        UsbCommunication.FrmMy = Me
        If SuperUserFlag = False Then
            imagesOnlyButton.Visible = False
            displayFirmwareOnly.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Sets SuperUserFlag when any command-line argument, lowered, is exactly -s; otherwise the
    ''' flag stays False. The flag adds the .nofw filter to the file dialog and keeps the
    ''' images-only and firmware-only buttons visible.
    ''' </summary>
    Private Sub CheckForCommandLineArgs()
        Dim args As String() = Environment.GetCommandLineArgs()
        SuperUserFlag = False
        For j As Integer = 0 To UBound(args)
            Dim myArg As String = args(j).ToLower
            If myArg = "-s" Then SuperUserFlag = True
        Next
    End Sub

    Private Sub firmwareFilePathButton_Click(sender As Object, e As EventArgs) Handles firmwareFilePathButton.Click
        Dim OpenFileDialog1 As New OpenFileDialog()
        OpenFileDialog1.InitialDirectory = Environment.CurrentDirectory
        If SuperUserFlag = True Then
            OpenFileDialog1.Filter = "Firmware Files (*.dashfw)|*.dashfw|(*.nofw)|*.nofw"
        Else
            OpenFileDialog1.Filter = "Firmware Files (*.dashfw)|*.dashfw"
        End If
        OpenFileDialog1.FilterIndex = 1
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            firmwarePathBox.Text = OpenFileDialog1.FileName
        End If

    End Sub

    ''' <summary>
    ''' Waits about delayTimeInTenthsOfSeconds times 100 ms without blocking the UI. DelayTimer
    ''' raises the counter once per 100 ms tick, and the loop pumps messages until the counter
    ''' reaches the target, so Delay(30) waits about three seconds. Because DoEvents runs, clicks
    ''' and timer ticks are handled during the wait.
    ''' </summary>
    Sub Delay(ByVal delayTimeInTenthsOfSeconds As Integer, Optional noTextFlag As Boolean = False)
        Debug.Print("------- >> Delay Start")
        DelayTimer.Interval = 100

        DelayTimerCounter = 0
        DelayTimer.Enabled = True

        If noTextFlag = False Then

        End If

        While DelayTimerCounter < delayTimeInTenthsOfSeconds
            Application.DoEvents()
        End While

        If noTextFlag = False Then
        End If
        DelayTimer.Enabled = False
        Debug.Print("------- >> Delay End")
    End Sub

    ''' <summary>
    ''' Writes the image data first and then the program code, each pass with its own HID lookup.
    ''' The firmware pass runs even when the image pass failed, and each pass reports its own
    ''' outcome.
    ''' </summary>
    Private Sub updateDisplayButton_Click(sender As Object, e As EventArgs) Handles updateDisplayButton.Click
        Dim myFlag As Boolean = False
        myFlag = UsbCommunication.FindTheHid
        If myFlag = True Then
            addReport("Display Found")
            If (My.Computer.FileSystem.FileExists(firmwarePathBox.Text) = True) Then
                myFlag = loadImages()
                If myFlag = True Then
                    addReport("")
                    addReport("Image Data Update Complete!")
                End If
            Else
                addReport("File error!")
                addReport("Please ensure that correct firmware file has been selected.")
            End If
        Else
            addReport("Display not found!")
            addReport("Has the display been put into update mode?")
        End If

        myFlag = UsbCommunication.FindTheHid()
        If myFlag = True Then
            addReport("Display Found")
            If (My.Computer.FileSystem.FileExists(firmwarePathBox.Text) = True) Then
                myFlag = loadFirmware()
                If myFlag = True Then
                    addReport("")
                    addReport("Firmware Update Complete!")
                End If
            Else
                addReport("File error!")
                addReport("Please ensure that correct firmware file has been selected.")
            End If
        Else
            addReport("Display not found!")
            addReport("Has the display been put into update mode?")
        End If


    End Sub

    Private Sub updateECUButton_Click(sender As Object, e As EventArgs)
        ecuOnline = False
    End Sub

    ''' <summary>
    ''' Single-step form of the first half of updateDisplayButton_Click, shown only with
    ''' SuperUserFlag.
    ''' </summary>
    Private Sub imagesOnlyButton_Click(sender As Object, e As EventArgs) Handles imagesOnlyButton.Click
        Dim myFlag As Boolean = False
        myFlag = UsbCommunication.FindTheHid
        If myFlag = True Then
            addReport("Display Found")
            If (My.Computer.FileSystem.FileExists(firmwarePathBox.Text) = True) Then
                myFlag = loadImages()
                If myFlag = True Then
                    addReport("")
                    addReport("Image Data Update Complete!")
                End If
            Else
                addReport("File error!")
                addReport("Please ensure that correct firmware file has been selected.")
            End If
        Else
            addReport("Display not found!")
            addReport("Has the display been put into update mode?")
        End If
    End Sub

    ''' <summary>
    ''' Single-step form of the second half of updateDisplayButton_Click, shown only with
    ''' SuperUserFlag.
    ''' </summary>
    Private Sub displayFirmwareOnly_Click(sender As Object, e As EventArgs) Handles displayFirmwareOnly.Click
        Dim myFlag As Boolean = False
        myFlag = UsbCommunication.FindTheHid()
        If myFlag = True Then
            addReport("Display Found")
            If (My.Computer.FileSystem.FileExists(firmwarePathBox.Text) = True) Then
                myFlag = loadFirmware()
                If myFlag = True Then
                    addReport("")
                    addReport("Firmware Update Complete!")
                End If
            Else
                addReport("File error!")
                addReport("Please ensure that correct firmware file has been selected.")
            End If
        Else
            addReport("Display not found!")
            addReport("Has the display been put into update mode?")
        End If
    End Sub

    ''' <summary>
    ''' Appends x to statusBox, adding CRLF unless newLineFlag is False. ProgressTimer uses the
    ''' False form so its dots stay on one line.
    ''' </summary>
    Friend Sub addReport(ByVal x As String, Optional newLineFlag As Boolean = True)
        If newLineFlag = True Then
            statusBox.AppendText(x + vbCrLf)
        Else
            statusBox.AppendText(x)
        End If
    End Sub

    ''' <summary>
    ''' Erases SFM, waits for it to report ready, then writes the binary section of the firmware
    ''' file. Each step runs only if the one before it succeeded, and any failure ends with the
    ''' Image File Error line and False.
    ''' </summary>
    Private Function loadImages() As Boolean
        Dim myResult As Boolean = False

        myResult = findTheDisplay()
        ' The erase goes ahead in either known mode, so images can be written whether the display
        ' runs its code or sits in the bootloader.
        If (myResult = True) And ((displayMode = DISPLAY_MODE_OK) Or (displayMode = DISPLAY_MODE_BOOT)) Then
            addReport("Erasing old image data")
            myResult = sfmBulkErase()
        End If

        If myResult = True Then
            myResult = getSfmStatus()
        End If

        If myResult = True Then
            Dim goodFlag As Boolean = False

            ' Polls the status every two seconds until the status byte reads 0. A failed status
            ' read leaves the loop and fails the load, while a status that never reaches 0 keeps
            ' polling.
            While goodFlag = False

                Dim statusReadGoodFlag As Boolean = False

                statusReadGoodFlag = getSfmStatus()

                If statusReadGoodFlag = True Then
                    If sfmStatus = 0 Then
                        goodFlag = True
                    Else
                        Delay(20, True)
                    End If
                Else
                    goodFlag = True
                    myResult = False
                End If
            End While
        End If

        If myResult = True Then
            addReport("")
            myResult = sendImageFile(firmwarePathBox.Text)
        End If

        If myResult = True Then
        Else
            addReport("Image File Error!")
            myResult = False
        End If
        Return myResult
    End Function

    ''' <summary>
    ''' Moves the display from its running code into its bootloader, then reprograms it. A display
    ''' already in boot mode skips the boot-sector erase and goes straight to the second version
    ''' check.
    ''' </summary>
    Private Function loadFirmware() As Boolean
        Dim myResult As Boolean = False
        myResult = findTheDisplay()
        If (myResult = True) And (displayMode = DISPLAY_MODE_OK) Then
            addReport("Erase Boot Sector")
            myResult = eraseDisplayBootSector()
            ' The erase command reads no reply. After a three-second wait the HID is looked up
            ' again, and that lookup's result replaces the erase's result.
            Delay(30)
            myResult = UsbCommunication.FindTheHid()
        End If
        If myResult = True Then
            myResult = findTheDisplay()
        End If

        ' Flash is erased only when the second version check reports boot mode.
        If (myResult = True) And (displayMode = DISPLAY_MODE_BOOT) Then
            myResult = eraseDisplayFlash()
        End If

        If myResult = True Then
            myResult = sendFile(firmwarePathBox.Text)
        End If

        If myResult = True Then
            myResult = runProgram()
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' The run command is sent without reading a reply, so the result reflects only the exchange
    ''' call.
    ''' </summary>
    Private Function runProgram() As Boolean
        Dim myResult As Boolean
        myResult = sendCommand(BOOT_COMMAND_DISPLAY_RUN_CODE)
        If myResult = True Then
            addReport("Done")
        Else
            addReport("Fail!")
        End If
        Return myResult
    End Function

    ''' <summary>
    ''' sendCommand sends this command without reading a reply, so True reports only the exchange
    ''' call.
    ''' </summary>
    Private Function eraseDisplayBootSector() As Boolean
        Dim myResult As Boolean
        myResult = sendCommand(BOOT_COMMAND_DISPLAY_ERASE_BOOT)
        If myResult = True Then
            addReport("Display: Erase Boot Sector")
        Else
            addReport("Display: Fail!")
        End If
        Return myResult
    End Function

    ''' <summary>
    ''' Shows the wait cursor and progress dots for the whole exchange. It succeeds only when the
    ''' reply echoes the erase command code.
    ''' </summary>
    Private Function eraseDisplayFlash() As Boolean
        Dim myResult As Boolean
        Debug.Print("eraseDisplayFlash start")
        Me.Cursor = Cursors.WaitCursor
        ProgressTimer.Enabled = True
        addReport("Erase Flash")
        myResult = sendCommand(BOOT_COMMAND_DISPLAY_ERASE_FLASH)
        Debug.Print("Send 1")
        If myResult = True Then
            If dataFromEcu(0) = BOOT_COMMAND_DISPLAY_ERASE_FLASH Then

                addReport(" ")
            Else
                myResult = False
                addReport("")
                addReport("Erase Flash Fail!")
            End If
        End If
        ProgressTimer.Enabled = False
        Me.Cursor = Cursors.Default
        Debug.Print("eraseDisplayFlash done")


        Return myResult
    End Function

    ''' <summary>
    ''' Sends the version command and unpacks the reply: byte 1 is the mode, bytes 2 to 4 the
    ''' version and byte 5 displayBadBmpFlag. A reply without the echoed command code zeroes these
    ''' fields and returns False. An unknown mode is reported but still returns True.
    ''' </summary>
    Private Function findTheDisplay() As Boolean
        Dim response As Boolean
        Debug.Print("getVersion")
        response = sendCommand(BOOT_COMMAND_VERSION)
        If response = True Then
            If dataFromEcu(0) = BOOT_COMMAND_VERSION Then
                displayMode = dataFromEcu(1)
                displayVersionMajor = dataFromEcu(2)
                displayVersionMinor = dataFromEcu(3)
                displayVersionBuild = dataFromEcu(4)
                ' For example, major 2, minor 5 and build 13 give 2.05.13.
                displayVersionString = CStr(displayVersionMajor) + "." + padZeros(displayVersionMinor, 2) + "." + padZeros(displayVersionBuild, 2)
                displayBadBmpFlag = dataFromEcu(5)
            Else
                displayVersionMajor = 0
                displayVersionMinor = 0
                displayVersionBuild = 0
                displayMode = 0
                displayBadBmpFlag = 0
                response = False
            End If
        End If

        If response = True Then
            If displayMode = DISPLAY_MODE_OK Then
                If diagnosticFlag = True Then
                    addReport("Display Version: " + displayVersionString)
                    If displayBadBmpFlag = 0 Then
                        addReport("Skin Data Valid " + CStr(displayBadBmpFlag))
                    Else
                        addReport("Skin Data Bad " + CStr(displayBadBmpFlag))
                    End If
                End If
            ElseIf displayMode = DISPLAY_MODE_BOOT Then
                addReport("Bootload Mode")
            Else
                addReport("Unknown Mode " + CStr(displayMode))
            End If
        Else
            addReport("Error")
        End If

        Return response


    End Function

    ''' <summary>
    ''' Reads the firmware file as text. Lines up to and including the Display Break marker are
    ''' skipped, and each following line is one record sent as a program-flash command. The Images
    ''' Break line ends the records with success, while a failed send returns False with a failure
    ''' line showing myRecord.
    ''' </summary>
    Private Function sendFile(ByVal filePath As String) As Boolean
        Dim response As Boolean
        Dim myResult As Boolean


        If filePath = "" Then
            MsgBox("Please select a file!", MsgBoxStyle.Critical, msgBoxTitle)
            myResult = False
            Return myResult
        End If

        addReport("")
        addReport("Sending Display File: " + filePath)


        Using file As New System.IO.StreamReader(filePath)
            Dim fileRecord As String


            Me.Cursor = Cursors.WaitCursor

            response = False
            While response = False
                fileRecord = file.ReadLine

                ' At the end of the file ReadLine gives Nothing, which fails the records loop below.
                If fileRecord = "-- Display Break --" Or fileRecord Is Nothing Then
                    response = True
                End If
            End While

            ProgressTimer.Enabled = True

            myResult = True
            response = False
            While response = False
                fileRecord = file.ReadLine
                If fileRecord Is Nothing Then
                    myResult = False
                ElseIf fileRecord <> "-- Images Break --" Then
                    convertIntelData(fileRecord)
                    For i As Integer = 0 To intelDataLength - 1
                        dataToEcu(i) = intelData(i)
                    Next
                    dataToEcuLength = intelDataLength
                    myResult = sendCommand(BOOT_COMMAND_DISPLAY_PROGRAM_FLASH)
                Else
                    response = True
                    myResult = True
                End If

                ' A stop request ends the loop after the record in flight, and stopTaskFlag is
                ' cleared below so the next run starts clean.
                If myResult = False Or stopTaskFlag = True Then
                    response = True
                End If
            End While

            ProgressTimer.Enabled = False

            Me.Cursor = Cursors.Default
            If myResult = True Then
                addReport("")
            Else
                If stopTaskFlag = False Then
                    addReport("")
                    addReport(" Fail (Line " & myRecord & ")")
                Else
                    stopTaskFlag = False
                End If
            End If

        End Using
        Return myResult
    End Function

    ''' <summary>
    ''' Turns one text record into bytes. The first character is skipped and each following pair of
    ''' characters is read as one hex byte into intelData. For :0A1B the loop reads 0A and 1B, so
    ''' intelDataLength is 2. The record needs an odd total length, because an even length leaves a
    ''' lone last character and Substring throws.
    ''' </summary>
    Private Sub convertIntelData(ByVal x As String)
        Dim strLength As Integer
        Dim byteLength As Byte
        strLength = x.Length - 1
        byteLength = 0
        For i = 1 To strLength Step 2
            intelData(byteLength) = Convert.ToByte(x.Substring(i, 2), 16)
            byteLength = byteLength + 1
        Next
        intelDataLength = byteLength
    End Sub

    Private Function sendSFMData() As Boolean
        Dim cancelled As Boolean = False
        Dim response As Boolean = True
        Dim myResult As Boolean = False
        Dim u As Integer
        Dim index As UInt16
        Dim crc As UInt16
        Dim buf(1000) As Byte

        Dim txLength As Byte

        Dim x As Integer

        sfmLength = sfmData.Length
        txLength = sfmLength + 6
        buf(0) = BOOT_COMMAND_SFM_WRITE_DATA
        buf(1) = byte2UL(sfmAddress) ' (b1 >> 16) & 0xff
        buf(2) = byte1UL(sfmAddress) ' (b1 >> 8) & 0xff;
        buf(3) = byte0UL(sfmAddress)
        buf(4) = 0 'hidcfg.eeLen >> 8
        buf(5) = sfmLength '  hidcfg.eeLen & 0xf
        For u = 0 To sfmLength - 1
            buf(u + 6) = sfmData(u)
        Next
        ' Append the CRC.
        If txLength > 0 Then
            If cancelled = False Then
                crc = calcrc(buf, txLength)
                buf(txLength) = LowByteUI(crc)
                buf(txLength + 1) = HighByteUI(crc)
                txLength = txLength + 2
                index = 0
                outputBuffer(index) = BOOT_SOH
                index = index + 1
                For x = 0 To txLength - 1
                    If buf(x) = BOOT_SOH Or buf(x) = BOOT_DLE Or buf(x) = BOOT_EOT Then
                        outputBuffer(index) = BOOT_DLE
                        index = index + 1
                    End If
                    outputBuffer(index) = buf(x)
                    index = index + 1
                Next
                outputBuffer(index) = BOOT_EOT
                index = index + 1
                outputBufferLength = index
            Else
                Debug.Print("else")
                outputBufferLength = txLength

                For y = 0 To txLength
                    outputBuffer(y) = buf(y)
                Next
            End If
            If response = True Then
                myResult = UsbCommunication.ExchangeInputAndOutputReports(False)


                Dim inputPointer As Integer = 0
                Dim responseGoodFlag As Boolean
                responseGoodFlag = False
                If myResult = True Then
                    While (responseGoodFlag = False)

                        If inputBuffer(inputPointer) = BOOT_SOH Then


                            index = 0
                            inputPointer = inputPointer + 1
                            While (responseGoodFlag = False)
                                If inputBuffer(inputPointer) = BOOT_DLE Then
                                    inputPointer = inputPointer + 1
                                ElseIf inputBuffer(inputPointer) = BOOT_EOT Then
                                    responseGoodFlag = True
                                End If
                                dataFromEcu(index) = inputBuffer(inputPointer)
                                inputPointer = inputPointer + 1
                                index = index + 1
                            End While

                        Else
                            inputPointer = inputPointer + 1
                        End If
                        If inputPointer > UBound(inputBuffer) Then
                            responseGoodFlag = True
                        End If
                    End While
                    dataFromEcuLength = index
                Else

                    responseGoodFlag = True

                End If
            Else
                myResult = UsbCommunication.ExchangeInputAndOutputReports(True)
            End If
        End If


        Return myResult
    End Function

    ''' <summary>
    ''' Builds one command frame and sends it; for commands that expect a reply, it decodes the
    ''' reply into dataFromEcu. The payload is the command byte and its data, then the CRC low and
    ''' high bytes, all escaped and wrapped in SOH and EOT in outputBuffer. A code outside the
    ''' listed cases shows a message and returns False without sending.
    ''' </summary>
    Private Function sendCommand(ByVal command As Object) As Boolean
        Dim u As Integer
        Dim index As UInt16
        Dim crc As UInt16
        Dim buf(1000) As Byte
        Dim response As Boolean = True
        Dim x As Integer
        Dim cancelled As Boolean = False
        Dim myResult As Boolean = False
        Dim txLength As Byte
        Dim y As Integer

        ' Zeroing first means a reply that never arrives leaves dataFromEcu(0) at 0, which fails
        ' each caller's echo check.
        For x = 0 To UBound(dataFromEcu)
            dataFromEcu(x) = 0
        Next x



        Select Case command
            Case BOOT_COMMAND_VERSION
                txLength = 1
                buf(0) = BOOT_COMMAND_VERSION


            Case BOOT_COMMAND_DISPLAY_ERASE_FLASH
                Debug.Print("SC: display erase flash")
                txLength = 1
                buf(0) = BOOT_COMMAND_DISPLAY_ERASE_FLASH

            Case BOOT_COMMAND_DISPLAY_PROGRAM_FLASH
                ' txLength is a Byte, so a record longer than 254 bytes overflows here.
                txLength = dataToEcuLength + 1
                buf(0) = BOOT_COMMAND_DISPLAY_PROGRAM_FLASH
                For x = 0 To dataToEcuLength - 1
                    buf(x + 1) = dataToEcu(x)
                Next
                ' myRecord counts program-flash sends and is the number the failure lines report;
                ' nothing in this class resets it.
                myRecord = myRecord + 1
            Case BOOT_COMMAND_DISPLAY_READ_CRC
                MsgBox("Not Done", MsgBoxStyle.Critical, msgBoxTitle)
            Case BOOT_COMMAND_DISPLAY_RUN_CODE
                txLength = 1
                buf(0) = BOOT_COMMAND_DISPLAY_RUN_CODE
                ' Commands that set response to False go through
                ' ExchangeInputAndOutputReports(True) with no reply parsed, so dataFromEcu stays
                ' zeroed.
                response = False
            Case BOOT_COMMAND_DISPLAY_ERASE_BOOT
                Debug.Print("SC: display Erase Boot Flash")
                txLength = 1
                buf(0) = BOOT_COMMAND_DISPLAY_ERASE_FLASH
                response = False

            Case BOOT_COMMAND_DISPLAY_REBOOT
                txLength = 1
                buf(0) = BOOT_COMMAND_DISPLAY_REBOOT
                response = False
                ignoreErrorFlag = True
            Case BOOT_COMMAND_SFM_READ_STATUS
                txLength = 1
                buf(0) = BOOT_COMMAND_SFM_READ_STATUS
                Debug.Print("sendCommand: send SFM Status")
            Case BOOT_COMMAND_SFM_BULK_ERASE
                txLength = 1
                buf(0) = BOOT_COMMAND_SFM_BULK_ERASE
                Debug.Print("send SFM Bulk Erase")

            ' Write layout: command, address bits 16 to 23, 8 to 15 and 0 to 7, a zero byte, the
            ' data length, then the data. A full 32-byte chunk at address 0x40 gives the header 0E
            ' 00 00 40 00 20 and a txLength of 38. sfmLength is reset here from the array length,
            ' replacing the caller's value.
            Case BOOT_COMMAND_SFM_WRITE_DATA
                sfmLength = sfmData.Length
                txLength = sfmLength + 6
                buf(0) = BOOT_COMMAND_SFM_WRITE_DATA
                buf(1) = byte2UL(sfmAddress) ' (b1 >> 16) & 0xff
                buf(2) = byte1UL(sfmAddress) ' (b1 >> 8) & 0xff;
                buf(3) = byte0UL(sfmAddress)
                buf(4) = 0 'hidcfg.eeLen >> 8
                buf(5) = sfmLength '  hidcfg.eeLen & 0xf
                For u = 0 To sfmLength - 1
                    buf(u + 6) = sfmData(u)
                Next
            Case Else
                txLength = 0
                MsgBox("sendCommand: Unknown Command " & command)
                Return False
        End Select
        ' Append the CRC.
        If txLength > 0 Then
            If cancelled = False Then
                ' The CRC covers every payload byte before escaping, and buf has room for the two
                ' CRC bytes after txLength.
                crc = calcrc(buf, txLength)
                buf(txLength) = LowByteUI(crc)
                buf(txLength + 1) = HighByteUI(crc)
                txLength = txLength + 2
                index = 0
                outputBuffer(index) = BOOT_SOH
                index = index + 1

                ' Example for the version command: payload 01 with CRC 0x1021 gives 01 21 10. Both
                ' 01 and 10 get a DLE, so the frame is 01 10 01 21 10 10 04 and outputBufferLength
                ' is 7.
                For x = 0 To txLength - 1
                    If buf(x) = BOOT_SOH Or buf(x) = BOOT_DLE Or buf(x) = BOOT_EOT Then
                        outputBuffer(index) = BOOT_DLE
                        index = index + 1
                    End If
                    outputBuffer(index) = buf(x)
                    index = index + 1
                Next
                outputBuffer(index) = BOOT_EOT
                index = index + 1
                outputBufferLength = index
            Else
                Debug.Print("else")
                outputBufferLength = txLength

                For y = 0 To txLength
                    outputBuffer(y) = buf(y)
                Next
            End If
            If response = True Then
                myResult = UsbCommunication.ExchangeInputAndOutputReports(False)

                ' The reply scan skips bytes until the first SOH and decodes from there. If no SOH
                ' turns up, the scan stops at the end of inputBuffer with nothing stored.
                Dim inputPointer As Integer = 0
                Dim responseGoodFlag As Boolean
                responseGoodFlag = False

                If myResult = True Then
                    While (responseGoodFlag = False)
                        If inputBuffer(inputPointer) = BOOT_SOH Then
                            index = 0
                            inputPointer = inputPointer + 1
                            While (responseGoodFlag = False)
                                ' A DLE is dropped and the byte after it is stored as data.
                                ' Copying ends at the first EOT that no DLE escapes. That byte
                                ' is stored too, so dataFromEcuLength counts it.
                                If inputBuffer(inputPointer) = BOOT_DLE Then
                                    inputPointer = inputPointer + 1
                                ElseIf inputBuffer(inputPointer) = BOOT_EOT Then
                                    responseGoodFlag = True
                                End If
                                dataFromEcu(index) = inputBuffer(inputPointer)
                                inputPointer = inputPointer + 1
                                index = index + 1
                            End While
                        Else
                            inputPointer = inputPointer + 1
                        End If
                        If inputPointer > UBound(inputBuffer) Then
                            responseGoodFlag = True
                        End If
                    End While
                    dataFromEcuLength = index
                Else
                    responseGoodFlag = True
                End If
            Else
                myResult = UsbCommunication.ExchangeInputAndOutputReports(True)
            End If
        End If
        Return myResult
    End Function

    ''' <summary>
    ''' Bitwise CRC-16 with polynomial 0x1021, start value 0, most significant bit first; these are
    ''' the CRC-16/XMODEM parameters. Each byte is XORed into the high half and shifted out over
    ''' eight steps. The working value is not cut to 16 bits inside the loop, but bits above 15
    ''' never flow back down, so the final mask gives the same result. A single byte 0x01 ends as
    ''' 0x1021.
    ''' </summary>
    Public Function calcrc(data() As Byte, count As Integer) As Integer
        Dim temp As Integer
        Dim crc As Integer = &H0
        Dim i As Integer
        For i = 0 To count - 1
            temp = data(i)
            crc = crc Xor (temp << 8)
            For j = 0 To 7
                If (crc And &H8000) <> 0 Then
                    crc = ((crc << 1) Xor &H1021)
                Else
                    crc = crc << 1
                End If
            Next j
        Next i
        Return (crc And &HFFFF)
    End Function

    ''' <summary>
    ''' Splits the 16-bit CRC for the frame, low byte first: 0x1021 gives 0x21, and HighByteUI gives
    ''' 0x10.
    ''' </summary>
    Public Function LowByteUI(ByVal data As UInt16) As Byte
        Return data And &HFF
    End Function

    Public Function HighByteUI(ByVal data As UInt16) As Byte
        Return data \ 256
    End Function

    ''' <summary>
    ''' byte0UL, byte1UL and byte2UL pick bytes 0, 1 and 2 by division and masking, so 0x012345
    ''' gives 0x45, 0x23 and 0x01.
    ''' </summary>
    Public Function byte0UL(ByVal data As Integer) As Byte
        Return data And &HFF
    End Function

    Public Function byte1UL(ByVal data As Integer) As Byte
        Return (data \ 256) And &HFF
    End Function

    Public Function byte2UL(ByVal data As Integer) As Byte
        Return (data \ 65536) And &HFF
    End Function

    ''' <summary>
    ''' Advances the counter that Delay watches.
    ''' </summary>
    Private Sub DelayTimer_Tick(sender As Object, e As EventArgs) Handles DelayTimer.Tick
        DelayTimerCounter = DelayTimerCounter + 1
    End Sub

    Private Sub ProgressTimer_Tick(sender As Object, e As EventArgs) Handles ProgressTimer.Tick
        addReport(".", False)
    End Sub

    ''' <summary>
    ''' Succeeds only when the reply echoes the bulk-erase command code. loadImages then polls
    ''' getSfmStatus until the erase reports done.
    ''' </summary>
    Private Function sfmBulkErase() As Boolean
        Dim response As Boolean = False
        response = sendCommand(BOOT_COMMAND_SFM_BULK_ERASE)

        If response = True Then
            If dataFromEcu(0) = BOOT_COMMAND_SFM_BULK_ERASE Then
                response = True
            Else
                response = False
            End If
        End If
        Return response
    End Function

    ''' <summary>
    ''' Stores reply byte 1 in sfmStatus, and loadImages treats 0 as ready. A reply without the
    ''' echoed status command sets sfmStatus to 0xFF and returns False, and every failure adds an
    ''' error line.
    ''' </summary>
    Private Function getSfmStatus() As Boolean
        Dim response As Boolean = False
        response = sendCommand(BOOT_COMMAND_SFM_READ_STATUS)
        If response = True Then
            If dataFromEcu(0) = BOOT_COMMAND_SFM_READ_STATUS Then
                sfmStatus = dataFromEcu(1)        ' Program Status
            Else
                sfmStatus = &HFF       ' Error
                response = False
            End If
        End If
        If response = False Then
            addReport("sfmStatus: Error")
        End If
        Return response

    End Function

    ''' <summary>
    ''' Finds the image section in the firmware file and streams it to SFM in 32-byte chunks. The
    ''' whole file is read into arr to locate the section start, and a second stream then seeks
    ''' there and feeds the write commands.
    ''' </summary>
    Private Function sendImageFile(ByVal fileName) As Boolean
        Dim startPointer As Integer
        Dim myBool As Boolean
        Dim myResult As Boolean
        Dim arr As Byte()

        arr = IO.File.ReadAllBytes(fileName)
        If fileName = "" Then
            MsgBox("Please select a file!", MsgBoxStyle.Critical, msgBoxTitle)
            myResult = False
            Return myResult
        End If
        addReport("Sending Image File: " & fileName, True)
        Dim finfo As FileInfo = New FileInfo(fileName)
        Debug.Print("FileLen " & finfo.Length)
        Using br As BinaryReader = New BinaryReader(finfo.OpenRead())

            While myBool = False
                Dim myPattern As Byte() = New Byte() {&H2D, &H2D, &H20, &H49, &H6D, &H61, &H67, &H65, &H73, &H20, &H42, &H72, &H65, &H61, &H6B, &H20, &H2D, &H2D, &HA}

                ' "-- Images Break --" and LF
                Dim myChunk As Byte() = New Byte(myPattern.Length - 1) {}
                myBool = False

                Dim i As Integer
                ' The scan does not stop at a match, so startPointer lands after the last
                ' occurrence of the pattern. A file without the pattern fails the image load.
                For i = 0 To arr.Length - myPattern.Length
                    Array.Copy(arr, i, myChunk, 0, myPattern.Length)

                    If myPattern.SequenceEqual(myChunk) Then
                        startPointer = i + myPattern.Length
                        myBool = True
                        Debug.Print("---------->> Sequence Found! <<---------")
                    End If
                Next
                If myBool = False Then Return False
            End While
        End Using
        Using br As BinaryReader = New BinaryReader(finfo.OpenRead())
            br.BaseStream.Position = startPointer
            Debug.Print("Start Position2: " & br.BaseStream.Position)
            Me.Cursor = Cursors.WaitCursor
            myBool = False
            ProgressTimer.Enabled = True
            myResult = True
            sfmAddress = 0


            While myBool = False
                Application.DoEvents()
                ' ReadBytes returns fewer than 32 bytes only at the end of the stream, which marks
                ' the last write. A 70-byte section becomes writes of 32, 32 and 6 bytes at
                ' addresses 0, 32 and 64. A section that is an exact multiple of 32 ends with a
                ' write carrying no data bytes.
                sfmData = br.ReadBytes(32)
                If myBool = False Then
                    If sfmData.Length < 32 Then
                        myBool = True
                    End If
                    sfmLength = 32
                    myResult = sendCommand(BOOT_COMMAND_SFM_WRITE_DATA)
                    ' sendCommand has reset sfmLength to the chunk's real length, so the address
                    ' advances by what was written, not by the 32 set above.
                    sfmAddress = sfmAddress + sfmLength
                End If
                If myResult = False Or stopTaskFlag = True Then
                    myBool = True
                End If
            End While
            ProgressTimer.Enabled = False
            Me.Cursor = Cursors.Default
            If myResult = True Then
                addReport("Done")
            Else
                If stopTaskFlag = False Then
                    addReport("")
                    addReport(" Fail (Line " & myRecord & ")")
                Else
                    stopTaskFlag = False
                End If
            End If
        End Using

        Return myResult
    End Function

    ''' <summary>
    ''' Sends the reboot command without reading a reply and sets ignoreErrorFlag along the way; the
    ''' result is only that of the exchange call.
    ''' </summary>
    Private Function rebootDisplay() As Boolean
        Dim myResult As Boolean
        Debug.Print("reBoot")
        myResult = sendCommand(BOOT_COMMAND_DISPLAY_REBOOT)
        Return myResult
    End Function


    ''' <summary>
    ''' Formats num as a whole number and prepends zeros up to length characters, leaving longer
    ''' values as they are. padZeros(5, 2) is 05 and padZeros(123, 2) is 123.
    ''' </summary>
    Public Function padZeros(num As Byte, length As Integer) As String
        Dim s As String
        Dim i As Integer
        s = Format(num, "F0")
        For i = Len(s) + 1 To length
            s = "0" & s
        Next
        Return s
    End Function

    ''' <summary>
    ''' Reports the timeout, closes the USB link and stops both timers, so it fires once each time
    ''' it is enabled.
    ''' </summary>
    Public Sub TimeoutTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimeoutTimer.Tick
        addReport("", True)
        addReport("Error: TimeOut (1)", True)
        UsbCommunication.CloseCommunications()
        TimeoutTimer.Enabled = False
        ProgressTimer.Enabled = False
    End Sub


    ''' <summary>
    ''' Stops both timers, reports the error and sets stopTaskFlag, which the loops in sendFile and
    ''' sendImageFile check after each send.
    ''' </summary>
    Public Sub stopTask()
        Debug.Print("StopTask")

        TimeoutTimer.Enabled = False
        ProgressTimer.Enabled = False
        addReport("")
        addReport("An Error has occured!")
        stopTaskFlag = True
    End Sub

    ''' <summary>
    ''' Checks a byte array against a fixed signature. The array needs at least 101 bytes, and each
    ''' byte at offsets 8 to 20 must equal the value paired with that offset in myValue. Any one
    ''' mismatch gives False, though the loop still checks all 13 pairs.
    ''' </summary>
    Public Function checkBinaryFile(x() As Byte) As Boolean
        Dim myKey() As Byte
        Dim myResult As Boolean = False
        Dim myValue() As Byte

        ReDim myKey(12)
        ReDim myValue(12)
        myKey(0) = 8 : myValue(0) = 79
        myKey(1) = 9 : myValue(1) = 117
        myKey(2) = 10 : myValue(2) = 116
        myKey(3) = 11 : myValue(3) = 108
        myKey(4) = 12 : myValue(4) = 101
        myKey(5) = 13 : myValue(5) = 116
        myKey(6) = 14 : myValue(6) = 32
        myKey(7) = 15 : myValue(7) = 80
        myKey(8) = 16 : myValue(8) = 114
        myKey(9) = 17 : myValue(9) = 111
        myKey(10) = 18 : myValue(10) = 77
        myKey(11) = 19 : myValue(11) = 97
        myKey(12) = 20 : myValue(12) = 120

        If UBound(x) < 100 Then
            myResult = False
            Return myResult
        End If
        myResult = True
        Dim i As Integer
        For i = 0 To UBound(myKey)
            If myValue(i) <> (x(myKey(i))) Then
                myResult = False
            End If

        Next
        Return myResult
    End Function

End Class
