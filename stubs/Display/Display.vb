' Stand-in for the dashboard display (USB HID, vendor ID 1240, product ID 60), which is not here.
' Starting it plugs the display in and ending it unplugs it: it attaches through a pseudo-terminal
' and makes itself known to stubs/WindowsApi.vb by a file in the temp folder's dash-displays
' folder while it runs. It answers Form1's framed commands, prints a line for each, and keeps the
' programmed records (records.hex) and the image memory (images.bin) in its folder.
'
' Usage: mono Display.exe [-b] [folder]    -b starts it in bootloader mode.

''' <summary>
''' The display: one output report in (report ID, then a frame), at most one input report out.
''' </summary>
Module Display

#Region " ========== Constants ========== "

    Const VENDOR_ID As Integer = 1240
    Const PRODUCT_ID As Integer = 60
    Const USAGE_PAGE As Integer = &HFF00
    Const USAGE As Integer = 1

    ' Report lengths with the report ID byte. The output report is the longer one, so that Mono's
    ' FileStream, whose buffer is one input report long, sends each output report at once.
    Const INPUT_REPORT_LENGTH As Integer = 64
    Const OUTPUT_REPORT_LENGTH As Integer = 65

    Const SOH As Byte = &H1
    Const EOT As Byte = &H4
    Const DLE As Byte = &H10

    Const DISPLAY_MODE_OK As Byte = &H44
    Const DISPLAY_MODE_BOOT As Byte = &H42

    Const COMMAND_VERSION As Byte = &H1
    Const COMMAND_ERASE As Byte = &H2
    Const COMMAND_PROGRAM_FLASH As Byte = &H3
    Const COMMAND_RUN As Byte = &H5
    Const COMMAND_SFM_STATUS As Byte = &HC
    Const COMMAND_SFM_BULK_ERASE As Byte = &HD
    Const COMMAND_SFM_WRITE As Byte = &HE

    ' How long a bulk erase of the image memory keeps the display busy.
    Const BULK_ERASE_MILLISECONDS As Integer = 1000

    Const O_RDWR As Integer = &H2
    Const O_NOCTTY As Integer = &H100
    Const TCSANOW As Integer = 0

#End Region

#Region " ========== Pseudo-terminal ========== "

    Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Declare Function tcgetattr Lib "libc" (ByVal fd As Integer, ByVal termios As Byte()) As Integer
    Declare Sub cfmakeraw Lib "libc" (ByVal termios As Byte())
    Declare Function tcsetattr Lib "libc" (ByVal fd As Integer, ByVal optionalActions As Integer, ByVal termios As Byte()) As Integer
    Declare Function ReadMaster Lib "libc" Alias "read" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    Declare Function WriteMaster Lib "libc" Alias "write" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr

#End Region

    Private master As Integer
    Private mode As Byte = DISPLAY_MODE_OK
    Private records As StreamWriter
    Private images As FileStream
    Private recordsPath As String
    Private busyUntil As DateTime

    Sub Main(ByVal args As String())
        Dim folder As String = Environment.CurrentDirectory
        For Each arg As String In args
            If arg = "-b" Then
                mode = DISPLAY_MODE_BOOT
            Else
                folder = arg
            End If
        Next
        Directory.CreateDirectory(folder)
        recordsPath = Path.Combine(folder, "records.hex")
        records = New StreamWriter(recordsPath, True) With {.AutoFlush = True}
        images = New FileStream(Path.Combine(folder, "images.bin"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)

        ' A raw pseudo-terminal carries the reports unchanged. The slave is held open here too, so
        ' the program's closing and reopening it does not hang the line up.
        master = posix_openpt(O_RDWR Or O_NOCTTY)
        Dim termios(255) As Byte
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 OrElse tcgetattr(master, termios) <> 0 Then
            Console.WriteLine("No pseudo-terminal could be opened.")
            Environment.Exit(1)
        End If
        cfmakeraw(termios)
        tcsetattr(master, TCSANOW, termios)
        Dim ptyPath As String = Marshal.PtrToStringAnsi(ptsname(master))
        Dim slave As FileStream = File.Open(ptyPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

        Dim devicesFolder As String = Path.Combine(Path.GetTempPath(), "dash-displays")
        Directory.CreateDirectory(devicesFolder)
        Dim deviceFile As String = Path.Combine(devicesFolder, Process.GetCurrentProcess().Id & ".device")
        File.WriteAllLines(deviceFile, {
            "pty=" & ptyPath, "pid=" & Process.GetCurrentProcess().Id,
            "vendor=" & VENDOR_ID, "product=" & PRODUCT_ID, "usagePage=" & USAGE_PAGE, "usage=" & USAGE,
            "input=" & INPUT_REPORT_LENGTH, "output=" & OUTPUT_REPORT_LENGTH})
        AddHandler Console.CancelKeyPress, Sub() File.Delete(deviceFile)

        Dim server As New Thread(AddressOf ServeReports) With {.IsBackground = True}
        server.Start()
        Console.WriteLine("Display attached on " & ptyPath & " in " & ModeName() & " mode, keeping " & folder & "; Enter unplugs it.")

        Console.ReadLine()
        File.Delete(deviceFile)
        Console.WriteLine("Display unplugged.")
    End Sub

    Private Function ModeName() As String
        Return If(mode = DISPLAY_MODE_OK, "running", "bootloader")
    End Function

    ''' <summary>
    ''' Collects the bytes of each output report and answers it.
    ''' </summary>
    Private Sub ServeReports()
        Dim report(OUTPUT_REPORT_LENGTH - 1) As Byte
        Dim chunk(OUTPUT_REPORT_LENGTH - 1) As Byte
        Dim filled As Integer = 0
        Do
            Dim count As Integer = ReadMaster(master, chunk, New IntPtr(OUTPUT_REPORT_LENGTH - filled)).ToInt32()
            If count <= 0 Then
                Thread.Sleep(50)
                Continue Do
            End If
            Array.Copy(chunk, 0, report, filled, count)
            filled += count
            If filled = OUTPUT_REPORT_LENGTH Then
                filled = 0
                Dim body As Byte() = Unframe(report)
                If body IsNot Nothing Then
                    Dim reply As Byte() = Execute(body(0), body.Skip(1).Take(body.Length - 3).ToArray())
                    If reply IsNot Nothing Then
                        Dim inputReport As Byte() = Frame(reply)
                        WriteMaster(master, inputReport, New IntPtr(inputReport.Length))
                    End If
                End If
            End If
        Loop
    End Sub

#Region " ========== Framing ========== "

    ''' <summary>
    ''' The body between SOH and EOT after report byte 0, DLE escapes removed, or Nothing when
    ''' there is no whole frame or its CRC does not match.
    ''' </summary>
    Private Function Unframe(ByVal report As Byte()) As Byte()
        Dim start As Integer = Array.IndexOf(report, SOH, 1)
        If start < 0 Then Return Nothing
        Dim body As New List(Of Byte)
        Dim i As Integer = start + 1
        Do While i < report.Length
            If report(i) = DLE AndAlso i + 1 < report.Length Then
                i += 1
            ElseIf report(i) = EOT Then
                Exit Do
            End If
            body.Add(report(i))
            i += 1
        Loop
        If i = report.Length OrElse body.Count < 3 Then
            Console.WriteLine("Report without a whole frame: ignored")
            Return Nothing
        End If
        Dim crc As Integer = body(body.Count - 2) Or (CInt(body(body.Count - 1)) << 8)
        If Crc16(body, body.Count - 2) <> crc Then
            Console.WriteLine("Command 0x" & body(0).ToString("X2") & " with a wrong CRC: no answer")
            Return Nothing
        End If
        Return body.ToArray()
    End Function

    ''' <summary>
    ''' An input report: report ID 0, SOH, the reply and its CRC low byte first, each SOH, EOT and
    ''' DLE behind a DLE, then EOT.
    ''' </summary>
    Private Function Frame(ByVal reply As Byte()) As Byte()
        Dim crc As Integer = Crc16(reply, reply.Length)
        Dim body As Byte() = reply.Concat({CByte(crc And &HFF), CByte(crc >> 8)}).ToArray()
        Dim inputReport As New List(Of Byte) From {0, SOH}
        For Each b As Byte In body
            If b = SOH OrElse b = EOT OrElse b = DLE Then inputReport.Add(DLE)
            inputReport.Add(b)
        Next
        inputReport.Add(EOT)
        Do While inputReport.Count < INPUT_REPORT_LENGTH
            inputReport.Add(0)
        Loop
        Return inputReport.ToArray()
    End Function

    ''' <summary>
    ''' CRC-16, polynomial 0x1021, initial value 0, most significant bit first.
    ''' </summary>
    Private Function Crc16(ByVal data As IList(Of Byte), ByVal count As Integer) As Integer
        Dim crc As Integer = 0
        For i As Integer = 0 To count - 1
            crc = crc Xor (CInt(data(i)) << 8)
            For bit As Integer = 0 To 7
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Return crc
    End Function

#End Region

#Region " ========== Commands ========== "

    ''' <summary>
    ''' Carries out one command and returns the reply, which begins with the command's echo, or
    ''' Nothing when the command gets no reply.
    ''' </summary>
    Private Function Execute(ByVal command As Byte, ByVal payload As Byte()) As Byte()
        Select Case command
            Case COMMAND_VERSION
                Console.WriteLine("0x01 version: " & ModeName() & " mode")
                Return {COMMAND_VERSION, mode, 1, 0, 0, 0}
            Case COMMAND_ERASE
                If mode = DISPLAY_MODE_OK Then
                    mode = DISPLAY_MODE_BOOT
                    Console.WriteLine("0x02 erase boot sector: restarted in bootloader mode")
                    Return Nothing
                End If
                records.Close()
                records = New StreamWriter(recordsPath, False) With {.AutoFlush = True}
                Console.WriteLine("0x02 erase program flash")
                Return {COMMAND_ERASE}
            Case COMMAND_PROGRAM_FLASH
                records.WriteLine(":" & BitConverter.ToString(payload).Replace("-", ""))
                Console.WriteLine("0x03 program record of " & payload.Length & " bytes")
                Return {COMMAND_PROGRAM_FLASH}
            Case COMMAND_RUN
                mode = DISPLAY_MODE_OK
                Console.WriteLine("0x05 run: restarted in running mode")
                Return Nothing
            Case COMMAND_SFM_STATUS
                Dim status As Byte = If(DateTime.Now < busyUntil, CByte(1), CByte(0))
                Console.WriteLine("0x0C image memory status: " & status)
                Return {COMMAND_SFM_STATUS, status}
            Case COMMAND_SFM_BULK_ERASE
                images.SetLength(0)
                busyUntil = DateTime.Now.AddMilliseconds(BULK_ERASE_MILLISECONDS)
                Console.WriteLine("0x0D bulk erase of the image memory")
                Return {COMMAND_SFM_BULK_ERASE}
            Case COMMAND_SFM_WRITE
                Dim address As Integer = (CInt(payload(0)) << 16) Or (CInt(payload(1)) << 8) Or payload(2)
                Dim length As Integer = payload(4)
                images.Position = address
                images.Write(payload, 5, length)
                images.Flush()
                Console.WriteLine("0x0E write " & length & " bytes at " & address)
                Return {COMMAND_SFM_WRITE}
            Case Else
                Console.WriteLine("0x" & command.ToString("X2") & " unknown: no answer")
                Return Nothing
        End Select
    End Function

#End Region

End Module
