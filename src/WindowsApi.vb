' Every Windows DLL function that FileIO, Hid and DeviceManagement call. Builds for other systems
' compile stubs/WindowsApi.vb in this file's place.

Partial Public Class FileIO

    ''' <summary>
    ''' The W entry point is bound, so lpFileName passes as UTF-16, and the returned SafeFileHandle
    ''' closes the handle when it is disposed or finalized.
    ''' </summary>
    Public Declare Unicode Function CreateFile Lib "kernel32.dll" Alias "CreateFileW" (ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle

End Class

Partial Public Class Hid

    ''' <summary>
    ''' The GUID returned here is the HID interface class, which SetupDiGetClassDevs and
    ''' SetupDiEnumDeviceInterfaces take.
    ''' </summary>
    Public Declare Sub HidD_GetHidGuid Lib "hid.dll" (ByRef HidGuid As Guid)

    ''' <summary>
    ''' hid.dll's HidD_ functions return a one-byte BOOLEAN, so U1 marshals only that byte rather
    ''' than a four-byte Win32 BOOL.
    ''' </summary>
    Public Declare Function HidD_GetAttributes Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As <MarshalAs(UnmanagedType.U1)> Boolean

    ''' <summary>
    ''' The caller owns the preparsed data and must pass it to HidD_FreePreparsedData, as
    ''' GetDeviceCapabilities does.
    ''' </summary>
    Public Declare Function HidD_GetPreparsedData Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean

    Public Declare Function HidD_FreePreparsedData Lib "hid.dll" (ByVal PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean

    ''' <summary>
    ''' Returns a status code that is compared with HIDP_STATUS_SUCCESS, not a Boolean.
    ''' </summary>
    Public Declare Function HidP_GetCaps Lib "hid.dll" (ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32

    Public Declare Function HidD_FlushQueue Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle) As <MarshalAs(UnmanagedType.U1)> Boolean

    Public Declare Function HidD_GetNumInputBuffers Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle, ByRef NumberBuffers As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean

    Public Declare Function HidD_SetNumInputBuffers Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle, ByVal NumberBuffers As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean

End Class

Partial Public Class DeviceManagement

    ''' <summary>
    ''' The returned set must be released with SetupDiDestroyDeviceInfoList.
    ''' </summary>
    Public Declare Unicode Function SetupDiGetClassDevs Lib "setupapi.dll" Alias "SetupDiGetClassDevsW" (ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr

    ''' <summary>
    ''' Returns False once MemberIndex passes the last interface, which ends FindDeviceFromGuid's
    ''' loop.
    ''' </summary>
    Public Declare Function SetupDiEnumDeviceInterfaces Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean

    ''' <summary>
    ''' A null buffer with size 0 fails but still sets RequiredSize, which lets FindDeviceFromGuid
    ''' call this twice.
    ''' </summary>
    Public Declare Unicode Function SetupDiGetDeviceInterfaceDetail Lib "setupapi.dll" Alias "SetupDiGetDeviceInterfaceDetailW" (ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean

    Public Declare Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr) As Boolean

    ''' <summary>
    ''' Returns IntPtr.Zero on failure, which RegisterForDeviceNotifications reports as False.
    ''' </summary>
    Public Declare Unicode Function RegisterDeviceNotification Lib "user32.dll" Alias "RegisterDeviceNotificationW" (ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Int32) As IntPtr

End Class
