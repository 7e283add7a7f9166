''' <summary>
''' Opens device paths as file handles. Holds the access, sharing and creation values that
''' CreateFile takes; CreateFile itself is declared in WindowsApi.vb.
''' </summary>
Partial Public Class FileIO

#Region " ========== CreateFile values ========== "

    Public Const GENERIC_READ As Int32 = &H80000000
    Public Const GENERIC_WRITE As Int32 = &H40000000
    Public Const FILE_SHARE_READ As Int32 = &H1
    Public Const FILE_SHARE_WRITE As Int32 = &H2
    Public Const OPEN_EXISTING As Int32 = 3

#End Region

End Class
