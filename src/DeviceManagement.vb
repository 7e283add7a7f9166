''' <summary>
''' Finds the devices of an interface class and registers a window for their arrival and removal
''' notifications. The setupapi.dll and user32 functions are declared in WindowsApi.vb.
''' </summary>
Partial Public Class DeviceManagement

#Region " ========== Constants and Structures ========== "

    Public Const DIGCF_PRESENT As Int32 = &H2
    Public Const DIGCF_DEVICEINTERFACE As Int32 = &H10
    Public Const DBT_DEVTYP_DEVICEINTERFACE As Int32 = 5
    Public Const DEVICE_NOTIFY_WINDOW_HANDLE As Int32 = 0

    <StructLayout(LayoutKind.Sequential)>
    Public Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Int32
        Public InterfaceClassGuid As Guid
        Public Flags As Int32
        Public Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' DEV_BROADCAST_DEVICEINTERFACE with an empty name.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32
        Public dbcc_classguid As Guid
        Public dbcc_name As Int16
    End Structure

#End Region

    ''' <summary>
    ''' Fills devicePathName from index 0 with the paths of the present devices of the interface
    ''' class myGuid, at most as many as the array holds. Returns True when at least one is found.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByVal devicePathName() As String) As Boolean
        Dim memberIndex As Int32 = 0
        Dim bufferSize As Int32
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        Dim myDeviceInterfaceData As New SP_DEVICE_INTERFACE_DATA
        myDeviceInterfaceData.cbSize = Marshal.SizeOf(myDeviceInterfaceData)

        Do While memberIndex < devicePathName.Length
            If Not SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, myDeviceInterfaceData) Then
                Exit Do
            End If

            ' The first call only asks for the size of the detail data.
            SetupDiGetDeviceInterfaceDetail(deviceInfoSet, myDeviceInterfaceData, IntPtr.Zero, 0, bufferSize, IntPtr.Zero)
            Dim detailDataBuffer As IntPtr = Marshal.AllocHGlobal(bufferSize)

            ' cbSize is the size of the fixed part of SP_DEVICE_INTERFACE_DETAIL_DATA_W.
            Marshal.WriteInt32(detailDataBuffer, If(IntPtr.Size = 4, 6, 8))
            If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, myDeviceInterfaceData, detailDataBuffer, bufferSize, bufferSize, IntPtr.Zero) Then
                ' The path follows the 4-byte cbSize.
                devicePathName(memberIndex) = Marshal.PtrToStringUni(IntPtr.Add(detailDataBuffer, 4))
            End If
            Marshal.FreeHGlobal(detailDataBuffer)
            memberIndex += 1
        Loop

        SetupDiDestroyDeviceInfoList(deviceInfoSet)
        Return memberIndex > 0
    End Function

    ''' <summary>
    ''' Asks for WM_DEVICECHANGE messages to formHandle when a device of classGuid arrives or is
    ''' removed. Returns True when a notification handle comes back.
    ''' </summary>
    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        Dim devBroadcastDeviceInterface As New DEV_BROADCAST_DEVICEINTERFACE
        Dim size As Int32 = Marshal.SizeOf(devBroadcastDeviceInterface)

        devBroadcastDeviceInterface.dbcc_size = size
        devBroadcastDeviceInterface.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        devBroadcastDeviceInterface.dbcc_classguid = classGuid

        Dim devBroadcastDeviceInterfaceBuffer As IntPtr = Marshal.AllocHGlobal(size)
        Marshal.StructureToPtr(devBroadcastDeviceInterface, devBroadcastDeviceInterfaceBuffer, False)
        deviceNotificationHandle = RegisterDeviceNotification(formHandle, devBroadcastDeviceInterfaceBuffer, DEVICE_NOTIFY_WINDOW_HANDLE)
        Marshal.FreeHGlobal(devBroadcastDeviceInterfaceBuffer)

        Return deviceNotificationHandle <> IntPtr.Zero
    End Function

End Class
