' Stand-in for src/WindowsApi.vb where Windows' kernel32, hid.dll, setupapi.dll and user32 are not
' to be had: the build compiles it in that file's place on every OS but Windows. The same members
' do the work over the displays that stubs/Display attaches: each one running names its
' pseudo-terminal, IDs, usage and report lengths in a file of the temp folder's dash-displays
' folder, and that file's path is the device's path.

Partial Public Class FileIO

    ''' <summary>
    ''' Opens the pseudo-terminal of the attached device at lpFileName for reading and writing, as a
    ''' handle that Mono's FileStream accepts. A path that names no attached device gives an invalid
    ''' handle.
    ''' </summary>
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle
        Dim device As Dictionary(Of String, String) = AttachedDevices.Describe(lpFileName)
        If device Is Nothing Then
            Return New SafeFileHandle(New IntPtr(-1), True)
        End If
        Dim deviceStream As IO.FileStream = IO.File.Open(device("pty"), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        ' The descriptor now belongs to the caller's handle alone: the opening stream holds on to
        ' its own handle, which would keep the descriptor open, and its finalizer would close it.
        GC.SuppressFinalize(deviceStream)
        Dim hidHandle As New SafeFileHandle(deviceStream.SafeFileHandle.DangerousGetHandle(), True)
        AttachedDevices.Opened(hidHandle.DangerousGetHandle()) = device
        Return hidHandle
    End Function

End Class

Partial Public Class Hid

    Declare Function tcflush Lib "libc" (ByVal fd As Int32, ByVal queueSelector As Int32) As Int32
    Const TCIFLUSH As Int32 = 0

    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
        HidGuid = AttachedDevices.HidGuid
    End Sub

    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
        Dim device As Dictionary(Of String, String) = AttachedDevices.OpenedDevice(HidDeviceObject)
        If device Is Nothing Then Return False
        Attributes.VendorID = CUShort(device("vendor"))
        Attributes.ProductID = CUShort(device("product"))
        Return True
    End Function

    ''' <summary>
    ''' The preparsed data here is the usage page, usage, input and output report lengths, as four
    ''' 32-bit values in unmanaged memory that HidD_FreePreparsedData frees.
    ''' </summary>
    Public Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As Boolean
        Dim device As Dictionary(Of String, String) = AttachedDevices.OpenedDevice(HidDeviceObject)
        If device Is Nothing Then Return False
        Dim values As Int32() = {CInt(device("usagePage")), CInt(device("usage")), CInt(device("input")), CInt(device("output"))}
        PreparsedData = Marshal.AllocHGlobal(16)
        Marshal.Copy(values, 0, PreparsedData, 4)
        Return True
    End Function

    Public Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As Boolean
        Marshal.FreeHGlobal(PreparsedData)
        Return True
    End Function

    Public Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32
        Dim values(3) As Int32
        Marshal.Copy(PreparsedData, values, 0, 4)
        Capabilities.UsagePage = CUShort(values(0))
        Capabilities.Usage = CUShort(values(1))
        Capabilities.InputReportByteLength = CUShort(values(2))
        Capabilities.OutputReportByteLength = CUShort(values(3))
        Return HIDP_STATUS_SUCCESS
    End Function

    ''' <summary>
    ''' Discards the input waiting on the device's pseudo-terminal; under Mono the handle is its
    ''' file descriptor.
    ''' </summary>
    Public Shared Function HidD_FlushQueue(ByVal HidDeviceObject As SafeFileHandle) As Boolean
        Return tcflush(HidDeviceObject.DangerousGetHandle().ToInt32(), TCIFLUSH) = 0
    End Function

    Public Shared Function HidD_GetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByRef NumberBuffers As Int32) As Boolean
        If Not AttachedDevices.InputBuffers.TryGetValue(HidDeviceObject.DangerousGetHandle(), NumberBuffers) Then
            NumberBuffers = AttachedDevices.DEFAULT_INPUT_BUFFERS
        End If
        Return True
    End Function

    Public Shared Function HidD_SetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByVal NumberBuffers As Int32) As Boolean
        If NumberBuffers < 2 OrElse NumberBuffers > 512 Then Return False
        AttachedDevices.InputBuffers(HidDeviceObject.DangerousGetHandle()) = NumberBuffers
        Return True
    End Function

End Class

Partial Public Class DeviceManagement

    ''' <summary>
    ''' A device information set of the devices attached now; only the HID class has any.
    ''' </summary>
    Public Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
        Dim deviceInfoSet As IntPtr = AttachedDevices.NewHandle()
        AttachedDevices.DeviceInfoSets(deviceInfoSet) = If(ClassGuid = AttachedDevices.HidGuid, AttachedDevices.ListPaths(), New List(Of String))
        Return deviceInfoSet
    End Function

    Public Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
        If MemberIndex >= AttachedDevices.DeviceInfoSets(DeviceInfoSet).Count Then Return False
        DeviceInterfaceData.InterfaceClassGuid = InterfaceClassGuid
        DeviceInterfaceData.Reserved = New IntPtr(MemberIndex)
        Return True
    End Function

    ''' <summary>
    ''' Writes the path as UTF-16 behind the 4-byte cbSize; RequiredSize is always set, and a
    ''' missing or short buffer gets nothing else.
    ''' </summary>
    Public Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
        Dim devicePath As Char() = (AttachedDevices.DeviceInfoSets(DeviceInfoSet)(DeviceInterfaceData.Reserved.ToInt32()) & vbNullChar).ToCharArray()
        RequiredSize = 4 + devicePath.Length * 2
        If DeviceInterfaceDetailData = IntPtr.Zero OrElse DeviceInterfaceDetailDataSize < RequiredSize Then Return False
        Marshal.Copy(devicePath, 0, IntPtr.Add(DeviceInterfaceDetailData, 4), devicePath.Length)
        Return True
    End Function

    Public Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
        Return AttachedDevices.DeviceInfoSets.Remove(DeviceInfoSet)
    End Function

    ''' <summary>
    ''' Registers the window and returns the registration's handle. Nothing here sends the window
    ''' device-change messages.
    ''' </summary>
    Public Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Int32) As IntPtr
        Return AttachedDevices.NewHandle()
    End Function

End Class

''' <summary>
''' The devices that stubs/Display attaches, and the driver state that the handles above carry.
''' </summary>
Friend Module AttachedDevices

    Friend ReadOnly HidGuid As New Guid("4d1e55b2-f16f-11cf-88cb-001111000030")
    Friend Const DEFAULT_INPUT_BUFFERS As Int32 = 32

    Friend ReadOnly Opened As New Dictionary(Of IntPtr, Dictionary(Of String, String))
    Friend ReadOnly InputBuffers As New Dictionary(Of IntPtr, Int32)
    Friend ReadOnly DeviceInfoSets As New Dictionary(Of IntPtr, List(Of String))
    Private lastHandle As Int64

    Private ReadOnly Property Folder As String
        Get
            Return IO.Path.Combine(IO.Path.GetTempPath(), "dash-displays")
        End Get
    End Property

    Friend Function NewHandle() As IntPtr
        lastHandle += 1
        Return New IntPtr(lastHandle)
    End Function

    ''' <summary>
    ''' The paths of the devices attached now.
    ''' </summary>
    Friend Function ListPaths() As List(Of String)
        If Not IO.Directory.Exists(Folder) Then Return New List(Of String)
        Return IO.Directory.GetFiles(Folder, "*.device").Where(Function(p) Describe(p) IsNot Nothing).ToList()
    End Function

    ''' <summary>
    ''' The keys and values of the device file at devicePath, or Nothing when no device is attached
    ''' there: no such file, or the display that wrote it has ended.
    ''' </summary>
    Friend Function Describe(ByVal devicePath As String) As Dictionary(Of String, String)
        If devicePath Is Nothing OrElse Not IO.File.Exists(devicePath) Then Return Nothing
        Dim device As Dictionary(Of String, String) = IO.File.ReadAllLines(devicePath).Select(Function(line) line.Split({"="c}, 2)).Where(Function(pair) pair.Length = 2).ToDictionary(Function(pair) pair(0), Function(pair) pair(1))
        If Not device.ContainsKey("pid") OrElse Not IO.Directory.Exists("/proc/" & device("pid")) Then Return Nothing
        Return device
    End Function

    Friend Function OpenedDevice(ByVal handle As SafeFileHandle) As Dictionary(Of String, String)
        Dim device As Dictionary(Of String, String) = Nothing
        Opened.TryGetValue(handle.DangerousGetHandle(), device)
        Return device
    End Function

End Module
