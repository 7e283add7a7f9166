Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Diagnostics
Imports System.Timers


''' <summary>
''' Finds the dash by vendor and product ID, opens it, and trades one output report for one input
''' report.
''' </summary>
Module UsbCommunication

    ''' <summary>
    ''' Set True just before each read and cleared by GetInputReportData when the read completes;
    ''' the wait loops poll it.
    ''' </summary>
    Public waitForDataFlag As Boolean

    Const MODULE_NAME As String = "USB"


#Region "Requires Form1 to have a timer ..."
    Sub usbSetup()
    End Sub

    ''' <summary>
    ''' Closing here also clears myDeviceDetected, so the next ReadAndWriteToDevice searches for the
    ''' device again.
    ''' </summary>
    Sub OnReadTimeout(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Form1.addReport("", True)
        Form1.addReport("Error: TimeOut (2)", True)
        CloseCommunications()
    End Sub
#End Region


    Private MyHid As Hid = New Hid()
    Private MyDeviceManagement As DeviceManagement = New DeviceManagement()

#Region " ========== USB Support ========== "

    ''' <summary>
    ''' Filled by RegisterForDeviceNotifications in FindTheHid.
    ''' </summary>
    Private deviceNotificationHandle As System.IntPtr

    ' Access to files, devices, and I/O devices.

    Private fileStreamDeviceData As FileStream

    Private hidUsage As String
    Private hidHandle As SafeFileHandle

    ' For communication with the device.

    Private myDevicePathName As String
    Private myDeviceDetected As Boolean

    ' = True if a device is attached 

    Friend FrmMy As Form1


#Region " ========== Functions for communicating with the hid ========== "

#Region " ---------- Finding and Opening the hid ---------- "


    ''' <summary>
    ''' Returns True only for a device matching myVendorID and myProductID. On full success
    ''' hidHandle is reopened for reading and writing, and it is wrapped in fileStreamDeviceData
    ''' when the device has input reports.
    ''' </summary>
    Function FindTheHid() As Boolean

        ' ***
        ' API function: HidD_GetHidGuid

        ' Purpose: Retrieves the interface class GUID for the HID class. 
        ' Accepts: A System.Guid structure to hold the returned GUID.
        ' Remarks: GUID_DEVINTERFACE_HID (declared in hidclass.h) can 
        ' also be used to find a device's path.
        ' ***

        Dim foundIt As Boolean
        Dim success As Boolean

        ' The search loop stops at this array's length, so at most 128 paths are examined.
        Dim devicePathName(127) As String
        Dim hidGuid As System.Guid

        Dim myProductID As Int32
        Dim myVendorID As Int32

        Dim inputReportBuffer As Byte() = Nothing
        Dim outputReportBuffer As Byte() = Nothing


        ' ***
        ' NOTE: If you intend to use the HID in a threaded application, 
        ' don't access the form or its controls directly from the callback thread,
        ' because they won't be on the thread that created them.
        ' ***


        ' Initialize variables and presets for the search

        myDeviceDetected = False
        ' Both IDs must match HidD_GetAttributes exactly; any other HID is closed and skipped.
        myVendorID = 1240
        myProductID = 60

        ' Retrieves a HidGuid that you can use in other functions.

        Hid.HidD_GetHidGuid(hidGuid)

        ' Fills an array with the device path names of any detected HIDs.
        ' foundIt returns True if at least one HID is present.

        foundIt = MyDeviceManagement.FindDeviceFromGuid(hidGuid, devicePathName)

        ' foundIt found any devices with the correct GUID
        If foundIt Then
            ' Starts at 0, the first path returned.
            Dim index As Integer

            ' Find out if one of the detected devices is this device.
            Do

                ' ***
                ' API function: CreateFile

                ' Purpose: retrieves a handle to a device.

                ' Accepts:
                ' A device path name returned by SetupDiGetDeviceInterfaceDetail
                ' The type of access requested (read/write).
                ' FILE_SHARE attributes to allow other processes to access the device.
                ' A Security structure or IntPtr.Zero. 
                ' A creation disposition value. Use OPEN_EXISTING for devices.
                ' Flags and attributes for files. We won't be using them.
                ' Handle to a template file. We won't be using it.

                ' Returns: a handle without read or write access.
                ' This enables obtaining information about all HIDs, even system
                ' keyboards and mice. 
                ' Separate handles are used for reading and writing.
                ' ***

                hidHandle = FileIO.CreateFile(devicePathName(index), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE,
                                   IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                ' If the handle is valid, then it may be for the selected device.

                If Not hidHandle.IsInvalid Then

                    ' HidD_GetAttributes expects Size to hold the structure's byte count before
                    ' the call.
                    MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                    ' ***
                    ' API function: HidD_GetAttributes

                    ' Purpose: Retrieves a HIDD_ATTRIBUTES structure containing the 
                    ' Vendor ID, Product ID, and Product Version Number for a device.

                    ' Accepts: a handle returned by CreateFile and
                    ' a  pointer to a HIDD_ATTRIBUTES structure.

                    ' Returns: True on success, False on failure.
                    ' ***

                    success = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

                    If success Then

                        ' Is it the desired device?
                        If (MyHid.DeviceAttributes.VendorID = myVendorID) And (MyHid.DeviceAttributes.ProductID = myProductID) Then

                            ' Yes, this is the device
                            myDeviceDetected = True

                            ' Save the DevicePathName for OnDeviceChange().
                            myDevicePathName = devicePathName(index)

                        Else

                            ' This is not the device.

                            myDeviceDetected = False
                            ' Closing each non-matching handle leaves only the matched device's
                            ' handle open.
                            hidHandle.Close()
                        End If


                        ' There was a problem in retrieving the information.

                    Else

                        myDeviceDetected = False
                        hidHandle.Close()
                    End If

                End If

                ' Keep looking until we find the device or there are no devices left to examine.

                index += 1

            Loop Until ((myDeviceDetected = True) Or (index = devicePathName.Length))

        End If

        If myDeviceDetected Then

            ' FrmMy must be set before this call, because its window handle receives device-change
            ' notifications. If registration fails, the query-only handle is closed and False is
            ' returned.
            success = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, FrmMy.Handle, hidGuid, deviceNotificationHandle)

            ' Learn the capabilities of the device.

            ' ***
            ' API function: HidP_GetCaps

            ' Purpose: find out a device's capabilities. 
            ' For standard devices such as joysticks, you can find out the specific
            ' capabilities of the device. 
            ' For a vendor-defined HID, the software is usually written specifically
            ' for the device and the software vendor knows about the device's capabilities.

            ' Accepts: a pointer to a Hid_Capabilities structure.
            ' Returns: True on success, False on failure.

            ' ***

            MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

            If success Then

                ' Get the Input and Output report buffer Sizes
                hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)
                GetInputReportBufferSize()

                ' The handle from the search has no read or write access, so it is replaced with a
                ' read/write handle.
                hidHandle.Close()

                ' Get a handle for reading and writing reports.
                hidHandle = FileIO.CreateFile(myDevicePathName, FileIO.GENERIC_WRITE Or FileIO.GENERIC_READ, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                If hidHandle.IsInvalid Then

                Else

                    ' Get input and output buffer lengths.

                    ' Store the handle in the file stream so that the Dispose() method
                    ' will close the file handle.

                    If MyHid.Capabilities.InputReportByteLength > 0 Then
                        Array.Resize(inputReportBuffer, MyHid.Capabilities.InputReportByteLength)
                        ' The stream takes the handle, so closing the stream closes the device
                        ' handle. Its buffer size equals one input report.
                        fileStreamDeviceData = New System.IO.FileStream(hidHandle, FileAccess.ReadWrite, inputReportBuffer.Length, False)

                    End If

                    If MyHid.Capabilities.OutputReportByteLength > 0 Then

                        Array.Resize(outputReportBuffer, MyHid.Capabilities.OutputReportByteLength)

                    End If

                    ' Flush any waiting reports in the input buffer. (optional)

                    MyHid.FlushQueue(hidHandle)

                End If

            Else

                myDeviceDetected = False
                hidHandle.Close()

            End If

        Else

            ' The device wasn't detected.


        End If

        Return myDeviceDetected

    End Function


#End Region ' Finding and Opening the hid

#Region " ---------- Code Executing Form ---------- "

    Private Sub GetInputReportBufferSize()

        Dim numberOfInputBuffers As Int32

        MyHid.GetNumberOfInputBuffers(hidHandle, numberOfInputBuffers)

    End Sub


    ''' <summary>
    ''' Asks the driver for 256 input report buffers, then reads the count back. A failure is shown
    ''' and then rethrown to the caller.
    ''' </summary>
    Private Sub SetInputReportBufferSize()

        Try
            Dim numberOfInputBuffers As Int32 = 256

            MyHid.SetNumberOfInputBuffers(hidHandle, numberOfInputBuffers)

            GetInputReportBufferSize()

        Catch ex As Exception
            MsgBox(ex.Message)
            Throw
        End Try


    End Sub


    ''' <summary>
    ''' Searches only when no device is currently detected.
    ''' </summary>
    Private Sub ReadAndWriteToDevice()
        If myDeviceDetected = False Then

            myDeviceDetected = FindTheHid()

        End If

        If myDeviceDetected Then

            ' Send an Output report and get an Input Report

            ExchangeInputAndOutputReports(False)

        End If

    End Sub

    ''' <summary>
    ''' Copies packetArray(0) to packetArray(arraySize) into report bytes 1 to arraySize + 1, after
    ''' report ID 0. For arraySize = 5, six bytes land in indexes 1 to 6 and zeros fill from index
    ''' 7. packetArray needs arraySize + 1 elements and the report at least arraySize + 2 bytes.
    ''' Requires a successful FindTheHid, because hidHandle and fileStreamDeviceData are used
    ''' without Nothing checks.
    ''' </summary>
    Public Function NewExchangeInputAndOutputReports(ByVal packetArray As Byte(), ByVal arraySize As Byte, Optional ByVal doNotWaitForResponse As Boolean = False) As Boolean
        Dim inputReportBuffer As Byte() = Nothing
        Dim outputReportBuffer As Byte() = Nothing
        Dim bytesReadFlag As Boolean = False


        If hidHandle.IsInvalid = False Then


            ' See if the device has an Output report.
            ' The Output report is optional in the HID standard.

            If (MyHid.Capabilities.OutputReportByteLength > 0) Then

                Array.Resize(outputReportBuffer, MyHid.Capabilities.OutputReportByteLength)

                ' The first byte of the output buffer is the report ID.
                outputReportBuffer(0) = 0

                ' arraySize is the last index to copy, not a count.
                For i = 0 To arraySize
                    outputReportBuffer(i + 1) = packetArray(i)
                Next

                ' Zero the remaining output buffer bytes
                For i = arraySize + 2 To UBound(outputReportBuffer)
                    outputReportBuffer(i) = 0
                Next

                If fileStreamDeviceData.CanWrite Then
                    fileStreamDeviceData.Write(outputReportBuffer, 0, outputReportBuffer.Length)
                    ' Here the flag marks a completed write. It is reset before the read, so with
                    ' a read it reports the read instead.
                    bytesReadFlag = True

                Else

                    Debug.Print("NewExchangeInputAndOutputReports: Fail 1")
                    CloseCommunications()

                End If


                If bytesReadFlag = False Then

                    CloseCommunications()
                    Debug.Print("NewExchangeInputAndOutputReports: Fail 2")

                End If


            Else

            End If

            If doNotWaitForResponse = False Then

                ' Read from the device so that one report is sent for every report received.

                ' Request an Input report.

                ' **********************************************************************************

                ' Don't attempt to send an Input report if the HID has no Input report.
                ' The HID might support only Feature reports.
                bytesReadFlag = False
                If (MyHid.Capabilities.InputReportByteLength > 0) Then

                    ' Set the size of the Input report buffer.
                    Array.Resize(inputReportBuffer, MyHid.Capabilities.InputReportByteLength)

                    ' Read a report from the device.
                    ' GetInputReportData stops this timer when the read completes.
                    Form1.tmrReadTimeout.Start()
                    If fileStreamDeviceData.CanRead Then
                        Debug.Print("New: sending data")
                        waitForDataFlag = True
                        ' The same buffer is passed as state, so the callback's EndRead fills this
                        ' array.
                        fileStreamDeviceData.BeginRead(inputReportBuffer, 0, inputReportBuffer.Length, New AsyncCallback(AddressOf GetInputReportData), inputReportBuffer)
                        Form1.TimeoutTimer.Enabled = True
                        ' DoEvents keeps form messages and timers running. The loop ends when the
                        ' callback clears waitForDataFlag or when TimeoutTimer is disabled. If
                        ' waitForDataFlag is still True afterwards, no reply arrived.
                        While (waitForDataFlag And Form1.TimeoutTimer.Enabled)
                            Application.DoEvents()

                        End While
                        Form1.TimeoutTimer.Enabled = False

                        ' Copies the whole report including the report ID at index 0, so
                        ' Form1.inputBuffer must hold at least InputReportByteLength bytes.
                        For i = 0 To inputReportBuffer.Length - 1
                            Form1.inputBuffer(i) = inputReportBuffer(i)
                        Next
                        ' Stores the last index, not the count: a 65-byte report gives 64. A
                        ' report longer than 256 bytes makes its conversion to Byte throw an
                        ' OverflowException.
                        Form1.inputBufferLength = inputReportBuffer.Length - 1
                        bytesReadFlag = (waitForDataFlag = False)
                    Else

                        Debug.Print("NewExchangeInputAndOutputReports: Fail 3")
                        CloseCommunications()

                    End If

                End If


            Else

            End If

        End If

        NewExchangeInputAndOutputReports = bytesReadFlag

    End Function

    ''' <summary>
    ''' Same exchange as NewExchangeInputAndOutputReports, but sends Form1.outputBuffer, using
    ''' Form1.outputBufferLength as its last index.
    ''' </summary>
    Function ExchangeInputAndOutputReports(Optional ByVal doNotWaitForResponse As Boolean = False) As Boolean

        Dim inputReportBuffer As Byte() = Nothing
        Dim outputReportBuffer As Byte() = Nothing
        Dim bytesReadFlag As Boolean = False

        If hidHandle.IsInvalid = False Then


            ' See if the device has an Output report.
            ' The Output report is optional in the HID standard.

            If (MyHid.Capabilities.OutputReportByteLength > 0) Then

                Array.Resize(outputReportBuffer, MyHid.Capabilities.OutputReportByteLength)

                ' The first byte of the output buffer is the report ID.
                outputReportBuffer(0) = 0

                ' For outputBufferLength = 7, eight bytes go to report indexes 1 to 8.
                For i = 0 To Form1.outputBufferLength
                    outputReportBuffer(i + 1) = Form1.outputBuffer(i)
                Next

                ' Zero the remaining output buffer bytes
                For i = Form1.outputBufferLength + 2 To UBound(outputReportBuffer)
                    outputReportBuffer(i) = 0
                Next

                ' Send a report to the device.

                If fileStreamDeviceData.CanWrite Then
                    fileStreamDeviceData.Write(outputReportBuffer, 0, outputReportBuffer.Length)
                    bytesReadFlag = True
                Else

                    CloseCommunications()
                End If


                If bytesReadFlag = False Then

                    CloseCommunications()

                End If


            Else

            End If

            If doNotWaitForResponse = False Then

                ' Read from the device so that one report is sent for every report received.

                ' Request an Input report.

                ' **********************************************************************************

                ' Don't attempt to send an Input report if the HID has no Input report.
                ' The HID might support only Feature reports.
                bytesReadFlag = False
                If (MyHid.Capabilities.InputReportByteLength > 0) Then

                    ' Set the size of the Input report buffer.
                    Array.Resize(inputReportBuffer, MyHid.Capabilities.InputReportByteLength)

                    ' Read a report from the device.
                    Form1.tmrReadTimeout.Start()
                    If fileStreamDeviceData.CanRead Then
                        waitForDataFlag = True
                        fileStreamDeviceData.BeginRead(inputReportBuffer, 0, inputReportBuffer.Length, New AsyncCallback(AddressOf GetInputReportData), inputReportBuffer)

                        Form1.TimeoutTimer.Enabled = True
                        While (waitForDataFlag And Form1.TimeoutTimer.Enabled)
                            Application.DoEvents()

                        End While
                        Form1.TimeoutTimer.Enabled = False

                        For i = 0 To inputReportBuffer.Length - 1
                            Form1.inputBuffer(i) = inputReportBuffer(i)
                        Next
                        Form1.inputBufferLength = inputReportBuffer.Length - 1
                        bytesReadFlag = (waitForDataFlag = False)
                    Else

                        CloseCommunications()

                    End If

                End If


            Else

            End If

        End If

        ExchangeInputAndOutputReports = bytesReadFlag

    End Function
    ''' <summary>
    ''' Closing the stream also closes the handle it wraps. Clearing myDeviceDetected makes
    ''' ReadAndWriteToDevice call FindTheHid again.
    ''' </summary>
    Sub CloseCommunications()
        ' ***
        ' API function: CloseHandle

        ' Purpose: Close an open handle.

        ' Accepts: A valid open handle.

        ' Returns: True on success, False on failure.
        ' ***

        ' Close open handles to the device.

        If Not (fileStreamDeviceData Is Nothing) Then
            fileStreamDeviceData.Close()
        End If
        If Not (hidHandle Is Nothing) Then
            If Not (hidHandle.IsInvalid) Then
                hidHandle.Close()
            End If
        End If
        myDeviceDetected = False
    End Sub
#End Region ' Code Executing Form

#End Region ' Functions for communicating with the hid

#Region " ---------- Code Writing to the hid ---------- "


#Region " --- ReadAndWriteToDevice --- "

    ''' <summary>
    ''' Runs as the BeginRead callback, possibly on a thread other than the UI thread. If EndRead
    ''' throws, for example after the device is removed, waitForDataFlag stays True and only the
    ''' timeout ends the wait.
    ''' </summary>
    Public Sub GetInputReportData(ByVal ar As IAsyncResult)
        'Thread for receiving data
        Dim i As Integer
        ' This is called when data is received 
        Dim inputReportBuffer As Byte() = Nothing

        Try

            ' inputReportBuffer is passed into BeginRead and accessible via the IAsyncResult object
            inputReportBuffer = DirectCast(ar.AsyncState, Byte())

            ' ***
            ' API function: EndRead

            ' Purpose: Ends an asynchronous read from a file stream.

            ' Accepts: A FileStream object.

            ' Returns: True on success, false on failure.
            ' ***

            fileStreamDeviceData.EndRead(ar)

            ' Stopped before the flag is cleared, so the wait loop never ends with this timer
            ' still running.
            Form1.tmrReadTimeout.Stop()

            If ar.IsCompleted Then
                ' Clearing this releases the wait loop in the exchange functions.
                waitForDataFlag = False

                ' "InputReportBuffer(0)" holds the input report ID (which is usually zero).
                For i = 1 To UBound(inputReportBuffer)

                Next
            Else

                ' No data was received. A timeout may have occured.
            End If

        Catch ex As Exception

            ' An exception is thrown when the device is removed while reading.

            Hid.DisplayException(MODULE_NAME, ex)

        End Try

    End Sub


#End Region ' ReadAndWriteToDevice

#End Region ' Code Writing to the hid

#End Region ' USB Support


End Module

#Region "Typedef"
    ''' <summary>
    ''' Numbering starts at 1, so 0 is not a named status.
    ''' </summary>
    Public Enum comStatus
        ok = 1
        timeout = 2
        wrongSync = 3
        offline = 4
    End Enum
#End Region ' Typedef
