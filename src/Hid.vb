''' <summary>
''' The HID class driver's view of an opened device: its attributes, the capabilities of its
''' reports and its input buffers. The hid.dll functions are declared in WindowsApi.vb.
''' </summary>
Partial Public Class Hid

#Region " ========== Structures ========== "

    Public Const HIDP_STATUS_SUCCESS As Int32 = &H110000

    ''' <summary>
    ''' HIDD_ATTRIBUTES. Size must hold the structure's byte count before HidD_GetAttributes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Int32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    ''' <summary>
    ''' HIDP_CAPS. The report lengths count the report ID byte.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public Usage As UInt16
        Public UsagePage As UInt16
        Public InputReportByteLength As UInt16
        Public OutputReportByteLength As UInt16
        Public FeatureReportByteLength As UInt16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)>
        Public Reserved() As UInt16
        Public NumberLinkCollectionNodes As UInt16
        Public NumberInputButtonCaps As UInt16
        Public NumberInputValueCaps As UInt16
        Public NumberInputDataIndices As UInt16
        Public NumberOutputButtonCaps As UInt16
        Public NumberOutputValueCaps As UInt16
        Public NumberOutputDataIndices As UInt16
        Public NumberFeatureButtonCaps As UInt16
        Public NumberFeatureValueCaps As UInt16
        Public NumberFeatureDataIndices As UInt16
    End Structure

#End Region

    ''' <summary>
    ''' Filled by the caller through HidD_GetAttributes.
    ''' </summary>
    Public DeviceAttributes As HIDD_ATTRIBUTES

    ''' <summary>
    ''' Filled by the caller from GetDeviceCapabilities.
    ''' </summary>
    Public Capabilities As HIDP_CAPS

    ''' <summary>
    ''' Reads the device's preparsed data and turns it into its capabilities. On failure every
    ''' field is 0, so the device has no input or output reports.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim preparsedData As IntPtr
        Dim myCapabilities As New HIDP_CAPS

        If HidD_GetPreparsedData(hidHandle, preparsedData) Then
            If HidP_GetCaps(preparsedData, myCapabilities) <> HIDP_STATUS_SUCCESS Then
                myCapabilities = New HIDP_CAPS
            End If
            HidD_FreePreparsedData(preparsedData)
        End If

        Return myCapabilities
    End Function

    ''' <summary>
    ''' Names the top-level collection as usage page and usage in hex, for example "FF00/1".
    ''' </summary>
    Public Function GetHidUsage(ByVal myCapabilities As HIDP_CAPS) As String
        Return Hex(myCapabilities.UsagePage) & "/" & Hex(myCapabilities.Usage)
    End Function

    ''' <summary>
    ''' Discards the input reports waiting in the driver's buffers.
    ''' </summary>
    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        Return HidD_FlushQueue(hidHandle)
    End Function

    Public Function GetNumberOfInputBuffers(ByVal hidHandle As SafeFileHandle, ByRef numberOfInputBuffers As Int32) As Boolean
        Return HidD_GetNumInputBuffers(hidHandle, numberOfInputBuffers)
    End Function

    ''' <summary>
    ''' The driver refuses a count below 2 or above 512, and the call returns False.
    ''' </summary>
    Public Function SetNumberOfInputBuffers(ByVal hidHandle As SafeFileHandle, ByVal numberOfInputBuffers As Int32) As Boolean
        Return HidD_SetNumInputBuffers(hidHandle, numberOfInputBuffers)
    End Function

    ''' <summary>
    ''' Shows the exception's message and the module it came from.
    ''' </summary>
    Public Shared Sub DisplayException(ByVal moduleName As String, ByVal e As Exception)
        MessageBox.Show("Exception: " & e.Message & vbCrLf & "Module: " & moduleName, "Unexpected Event", MessageBoxButtons.OK)
    End Sub

End Class
