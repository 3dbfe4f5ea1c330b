' Lists the kinds of network share.
Namespace NetworkShares

    Public Enum ShareType As Integer
        Disk = 0
        Printer = 1
        Device = 2
        IPC = 3
        ''' <summary>
        ''' Each admin value is its base kind with the high bit set.
        ''' </summary>
        DiskAdmin = &H80000000
        PrinterAdmin = &H80000001
        DeviceAdmin = &H80000002
        IPCAdmin = &H80000003
    End Enum

End Namespace
