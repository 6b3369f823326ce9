' Wraps kernel32 calls that report free disk space and decide whether a drive is a fixed,
' non-removable disk. GetFreeBytesForUser and TryGetFreeBytesForUser go through GetDiskSpaces,
' which calls GetDiskFreeSpaceEx with the error mode changed for the call and restored afterwards.
' IsFixedDrive first checks the drive type. It then opens the volume with CreateFile, asks
' DeviceIoControl for its storage device descriptor, and judges the RemovableMedia flag and the
' bus type. Failures are logged and returned as False, except in GetFreeBytesForUser, which
' throws.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.ConstrainedExecution
Imports System.Runtime.InteropServices
Imports TalvoMex.I264Player.Common.Diagnostics

Public Class Win32Utils

    ''' <summary>
    ''' Shared logger for the failure warnings and the IsFixedDrive debug trace.
    ''' </summary>
    Private Shared ReadOnly StaticLog As log4net.ILog = LoggingUtils.GetStaticLog(GetType(Win32Utils))

    ''' <summary>
    ''' Holds the P/Invoke declarations and the flag, structure and enum types they take; it has no
    ''' instances, and its file enums and native functions are Friend.
    ''' </summary>
    Public NotInheritable Class Native

        ''' <summary>
        ''' Access-right flags for CreateFile, combined with Or; QueryStorageDeviceDescriptor passes
        ''' 0, so the volume handle carries no read or write rights.
        ''' </summary>
        Friend Enum EFileAccess
            ' Standard Section 
            DELETE = &H10000 ' Standard 
            READ_CONTROL = &H20000 ' Standard 
            WRITE_DAC = &H40000 ' Standard 
            WRITE_OWNER = &H80000 ' Standard 
            SYNCHRONIZE = &H100000 ' Standard 

            STANDARD_RIGHTS_REQUIRED = &HF0000 ' Standard 
            STANDARD_RIGHTS_READ = &H20000 ' Standard 
            STANDARD_RIGHTS_WRITE = &H20000 ' Standard 
            STANDARD_RIGHTS_EXECUTE = &H20000 ' Standard 
            STANDARD_RIGHTS_ALL = &H1F0000 ' Standard 
            SPECIFIC_RIGHTS_ALL = &HFFFF ' Standard 
            ACCESS_SYSTEM_SECURITY = &H1000000 ' Standard 
            MAXIMUM_ALLOWED = &H2000000 ' Standard 
            GENERIC_READ = &H80000000 ' General 
            GENERIC_WRITE = &H40000000 ' General 
            GENERIC_EXECUTE = &H20000000 ' General 
            GENERIC_ALL = &H10000000 ' General 
        End Enum

        ''' <summary>
        ''' Share mode for CreateFile; the device query combines FILE_SHARE_READ and
        ''' FILE_SHARE_WRITE so other openers of the volume are not shut out.
        ''' </summary>
        Friend Enum EFileShare
            FILE_SHARE_NONE = &H0
            FILE_SHARE_READ = &H1
            FILE_SHARE_WRITE = &H2
            FILE_SHARE_DELETE = &H4
        End Enum

        ''' <summary>
        ''' Only OPEN_EXISTING is used here: the device path must already exist and nothing is
        ''' created.
        ''' </summary>
        Friend Enum ECreationDisposition
            CREATE_NEW = 1
            CREATE_ALWAYS = 2
            OPEN_EXISTING = 3
            OPEN_ALWAYS = 4
            TRUNCATE_EXISTING = 5
        End Enum

        ''' <summary>
        ''' Attribute flags for CreateFile; the device query passes 0 for them.
        ''' </summary>
        Friend Enum EFileAttributes
            FILE_ATTRIBUTE_READONLY = &H1
            FILE_ATTRIBUTE_HIDDEN = &H2
            FILE_ATTRIBUTE_SYSTEM = &H4
            FILE_ATTRIBUTE_DIRECTORY = &H10
            FILE_ATTRIBUTE_ARCHIVE = &H20
            FILE_ATTRIBUTE_DEVICE = &H40
            FILE_ATTRIBUTE_NORMAL = &H80
            FILE_ATTRIBUTE_TEMPORARY = &H100
            FILE_ATTRIBUTE_SPARSE_FILE = &H200
            FILE_ATTRIBUTE_REPARSE_POINT = &H400
            FILE_ATTRIBUTE_COMPRESSED = &H800
            FILE_ATTRIBUTE_OFFLINE = &H1000
            FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = &H2000
            FILE_ATTRIBUTE_ENCRYPTED = &H4000
            FILE_ATTRIBUTE_VIRTUAL = &H10000
        End Enum

        ''' <summary>
        ''' Returns the previous mode, which GetDiskSpaces keeps and restores; without SetLastError
        ''' it leaves the marshalled last-error code untouched.
        ''' </summary>
        <DllImport("kernel32.dll")> _
        Friend Shared Function SetErrorMode(newMode As Integer) As Integer
        End Function

        ''' <summary>
        ''' SetLastError lets callers read the failure code through Marshal.GetLastWin32Error; the
        ''' three Long outputs are byte counts.
        ''' </summary>
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Friend Shared Function GetDiskFreeSpaceEx(drive As String, <Out()> ByRef freeBytesForUser As Long, <Out()> ByRef totalBytes As Long, <Out()> ByRef freeBytes As Long) _
            As Boolean
        End Function

        ''' <summary>
        ''' Takes a root path ending in a backslash and returns a drive type number that the private
        ''' GetDriveType casts to IO.DriveType.
        ''' </summary>
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Friend Shared Function GetDriveType(drive As String) As Integer
        End Function

        ''' <summary>
        ''' Returns a SafeFileHandle, so a failed open shows as IsInvalid and the handle is closed
        ''' when the caller's Using block ends.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="CreateFile", SetLastError:=True, CharSet:=CharSet.Auto)> _
        Friend Shared Function CreateFile(lpFileName As String, dwDesiredAccess As EFileAccess, dwShareMode As EFileShare, _
                                          lpSecurityAttributes As IntPtr, dwCreationDisposition As ECreationDisposition, dwFlagsAndAttributes _
                                           As EFileAttributes, hTemplateFile As IntPtr) As Microsoft.Win32.SafeHandles.SafeFileHandle
        End Function

        ''' <summary>
        ''' See http://msdn.microsoft.com/en-us/library/windows/desktop/aa363216(v=vs.85).aspx.
        ''' </summary>
        Public Const IOCTL_STORAGE_QUERY_PROPERTY As Integer = &H2D1400

        ''' <summary>
        ''' See http://www.pinvoke.net/default.aspx/Structures/STORAGE_PROPERTY_QUERY.html.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=4)> _
        Public Structure STORAGE_PROPERTY_QUERY
            ''' <summary>
            ''' QueryStorageDeviceDescriptor fills these with the standard query of
            ''' StorageDeviceProperty.
            ''' </summary>
            Public PropertyId As STORAGE_PROPERTY_ID
            Public QueryType As STORAGE_QUERY_TYPE
            Public Dummy As Integer
        End Structure

        ''' <summary>
        ''' See http://www.pinvoke.net/default.aspx/Enums/STORAGE_PROPERTY_ID.html.
        ''' </summary>
        Public Enum STORAGE_PROPERTY_ID
            ''' <summary>
            ''' Members take values in declaration order from 0, so the order fixes the number sent
            ''' to the driver.
            ''' </summary>
            StorageDeviceProperty
            StorageAdapterProperty
            StorageDeviceIdProperty
            StorageDeviceUniqueIdProperty
            StorageDeviceWriteCacheProperty
            StorageMiniportProperty
            StorageAccessAlignmentProperty
            StorageDeviceSeekPenaltyProperty
            StorageDeviceTrimProperty
            StorageDeviceWriteAggregationProperty
        End Enum

        ''' <summary>
        ''' See http://www.pinvoke.net/default.aspx/Enums/STORAGE_QUERY_TYPE.html.
        ''' </summary>
        Public Enum STORAGE_QUERY_TYPE
            PropertyStandardQuery
            PropertyExistsQuery
            PropertyMaskQuery
            PropertyQueryMaxDefined
        End Enum

        ''' <summary>
        ''' See http://www.pinvoke.net/default.aspx/Structures/STORAGE_DEVICE_DESCRIPTOR.html.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=4)> _
        Public Structure STORAGE_DEVICE_DESCRIPTOR
            ''' <summary>
            ''' Version and Size are the first two four-byte fields, which puts Size at offset 4,
            ''' where the buffer length is written before the query.
            ''' </summary>
            Public Version As UInteger
            Public Size As UInteger
            Public DeviceType As Byte
            Public DeviceTypeModifier As Byte
            Public RemovableMedia As Byte
            Public CommandQueueing As Byte
            ''' <summary>
            ''' These are offsets into the returned raw buffer, not into this structure, so the data
            ''' they point to is reachable only through rawData.
            ''' </summary>
            Public VendorIdOffset As UInteger
            Public ProductIdOffset As UInteger
            Public ProductRevisionOffset As UInteger
            Public SerialNumberOffset As UInteger
            Public BusType As STORAGE_BUS_TYPE
            Public RawPropertiesLength As UInteger
        End Structure

        ''' <summary>
        ''' See http://www.pinvoke.net/default.aspx/Enums/STORAGE_BUS_TYPE.html.
        ''' </summary>
        Public Enum STORAGE_BUS_TYPE
            ''' <summary>
            ''' Members after BusTypeUnknown count up by one in declaration order, so the BusType
            ''' comparisons in IsFixedDrive depend on this order.
            ''' </summary>
            BusTypeUnknown = &H0
            BusTypeScsi
            BusTypeAtapi
            BusTypeAta
            BusType1394
            BusTypeSsa
            BusTypeFibre
            BusTypeUsb
            BusTypeRAID
            BusTypeiScsi
            BusTypeSas
            BusTypeSata
            BusTypeSd
            BusTypeMmc
            BusTypeMax
            BusTypeMaxReserved = &H7F
        End Enum

        ''' <summary>
        ''' The query structure is marshalled by AsAny from a boxed value, and the output goes to a
        ''' raw pointer, here a pinned managed array.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="DeviceIoControl", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True)> _
        Friend Shared Function DeviceIoControl(hDevice As SafeHandle, dwIoControlCode As Integer, <[In](), _
            MarshalAs(UnmanagedType.AsAny)> lpInBuffer As [Object], nInBufferSize As Integer, lpOutBuffer As IntPtr, _
            nOutBufferSize As Integer, <Out()> ByRef lpBytesReturned As Integer, lpOverlapped As IntPtr) As Boolean
        End Function

        <DllImport("kernel32.dll", EntryPoint:="RtlZeroMemory")> _
        Friend Shared Sub ZeroMemory(addr As IntPtr, size As Integer)
        End Sub

        ''' <summary>
        ''' Private constructor, since Native only holds shared declarations.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Gets drive space information of the drive.
    ''' If the function succeeds, it returns true.
    ''' If the function fails, call Marshal.GetLastWin32Error() to retrieve
    ''' last-error code.
    ''' </summary>
    ''' <param name="driveName">Name of drive. Example: C:\</param>
    ''' <param name="freeBytesForUser">Actual free space of the drive in bytes if quota is
    ''' enabled. See http://msdn.microsoft.com/en-us/library/windows/desktop/aa364937(v=vs.85).aspx
    ''' for more information.</param>
    ''' <param name="totalBytes">Total size of the drive in bytes if quota is
    ''' enabled. See http://msdn.microsoft.com/en-us/library/windows/desktop/aa364937(v=vs.85).aspx
    ''' for more information.</param>
    ''' <param name="freeBytes">Total disk space, in bytes.. If quota is
    ''' enabled it returns the same value as totalBytes. See
    ''' http://msdn.microsoft.com/en-us/library/windows/desktop/aa364937(v=vs.85).aspx
    ''' for more information.</param>
    Public Shared Function GetDiskSpaces(driveName As String, ByRef freeBytesForUser As Long, ByRef totalBytes As Long, _
                                         ByRef freeBytes As Long) As Boolean
        ' The error mode is process-wide, so the Finally block restores the returned previous mode
        ' on success, failure or exception.
        Dim lastErrorMode = Native.SetErrorMode(1)
        Try
            Dim result = Native.GetDiskFreeSpaceEx(driveName, freeBytesForUser, totalBytes, freeBytes)
            If Not result Then
                ' After the warning the code is still readable through Marshal.GetLastWin32Error,
                ' because only SetErrorMode, which does not set it, runs afterwards.
                StaticLog.WarnFormat("GetDiskFreeSpaceEx failed, code: {0}", Marshal.GetLastWin32Error())
                Return False
            End If
        Catch e As Exception
            ' Exceptions from the native call are logged and turned into False, so callers only
            ' see the result flag.
            StaticLog.Warn("Error in GetDiskFreeSpaceEx: ", e)
            Return False
        Finally
            Native.SetErrorMode(lastErrorMode)
        End Try
        ' Reached only when GetDiskFreeSpaceEx succeeded; the ByRef outputs then hold its byte
        ' counts.
        Return True
    End Function

    Private Shared Function GetDriveType(driveName As String) As DriveType
        ' Example: "C:" becomes "C:\", while "C:\" is kept as it is.
        If Not driveName.EndsWith("\") Then
            driveName += "\"
        End If
        ' The native number is cast straight onto System.IO.DriveType, relying on the two
        ' numberings agreeing.
        Return CType(Native.GetDriveType(driveName), DriveType)
    End Function

    ''' <summary>
    ''' Keeps only the free bytes for the calling user and discards the total and free counts.
    ''' </summary>
    Public Shared Function TryGetFreeBytesForUser(driveName As String, ByRef freeBytesForUser As Long) As Boolean
        Dim freeBytes, totalBytes As Long
        Return GetDiskSpaces(driveName, freeBytesForUser, totalBytes, freeBytes)
    End Function

    Public Shared Function GetFreeBytesForUser(driveName As String) As Long
        Dim freeBytesForUser As Long
        If Not TryGetFreeBytesForUser(driveName, freeBytesForUser) Then
            ' Win32Exception without arguments reads Marshal.GetLastWin32Error, which after a
            ' failed GetDiskFreeSpaceEx still holds that call's code.
            Throw New Win32Exception()
        End If
        Return freeBytesForUser
    End Function

    Public Shared Function QueryStorageDeviceDescriptor(driveName As String, ByRef descriptor As Native.STORAGE_DEVICE_DESCRIPTOR, _
                                                        ByRef rawData As Byte()) As Boolean
        ' Example: "C:\" is trimmed to "C:" and opened as "\\.\C:", the volume device, with read
        ' and write sharing and no access rights.
        Using fileHandle As Microsoft.Win32.SafeHandles.SafeFileHandle = Native.CreateFile("\\.\" + driveName.TrimEnd("\"c), _
                                                                                          0, Native.EFileShare.FILE_SHARE_READ Or Native.EFileShare.FILE_SHARE_WRITE, _
                                                                                           IntPtr.Zero, Native.ECreationDisposition.OPEN_EXISTING, 0, IntPtr.Zero)
            ' On this path neither descriptor nor rawData is assigned, so both keep what the
            ' caller passed.
            If fileHandle.IsInvalid Then
                StaticLog.WarnFormat("Unable to open {0}, error code: {1}", driveName, _
                                     Marshal.GetLastWin32Error)
                Return False
            End If

            Dim query As New Native.STORAGE_PROPERTY_QUERY()
            query.QueryType = Native.STORAGE_QUERY_TYPE.PropertyStandardQuery
            query.PropertyId = Native.STORAGE_PROPERTY_ID.StorageDeviceProperty

            ' The buffer is assigned to rawData before the call, so even a failed DeviceIoControl
            ' leaves a zero-filled 1024-byte array there.
            rawData = DirectCast(Array.CreateInstance(GetType(Byte), 1024), Byte())

            ' prepare buffer which is a STORAGE_DEVICE_DESCRIPTOR by setting the Size member variable.
            Dim buf = GCHandle.Alloc(rawData, GCHandleType.Pinned)
            ' Pinning keeps the array at one address while native code writes to it, and Finally
            ' frees the pin on every path, including each Return.
            Try
                Dim bufPtr = buf.AddrOfPinnedObject()
                ' Offset 4 is Size, after the four-byte Version, so the buffer tells the driver
                ' its full 1024 bytes are available.
                Marshal.WriteInt32(bufPtr, 4, rawData.Length)

                Dim returnSize As Integer
                ' The query structure is the input, and the pinned buffer receives the descriptor;
                ' returnSize gets the number of bytes written.
                If Not Native.DeviceIoControl(fileHandle, Native.IOCTL_STORAGE_QUERY_PROPERTY, query, _
                                              Marshal.SizeOf(query), bufPtr, _
                                              rawData.Length, returnSize, IntPtr.Zero) Then
                    StaticLog.WarnFormat("DeviceIoControl failed, error code: {0}", Marshal.GetLastWin32Error)
                    Return False
                End If

                ' Copies only the fixed leading fields into the structure, while the rest of the
                ' returned data stays in rawData.
                descriptor = DirectCast(Marshal.PtrToStructure(bufPtr, GetType(Native.STORAGE_DEVICE_DESCRIPTOR)), _
                                        Native.STORAGE_DEVICE_DESCRIPTOR)
                ' Returning inside Try still runs Finally, and End Using then disposes the handle.
                Return True
            Finally
                buf.Free()
            End Try

        End Using
    End Function

    Public Shared Function IsFixedDrive(driveName As String) As Boolean
        ' Anything not reported as Fixed fails here, without opening the device.
        If GetDriveType(driveName) <> DriveType.Fixed Then
            Return False
        End If

        Dim descriptor As New Native.STORAGE_DEVICE_DESCRIPTOR()
        Dim rawData As Byte() = Nothing
        ' A drive whose descriptor cannot be read counts as not fixed.
        If Not QueryStorageDeviceDescriptor(driveName, descriptor, rawData) Then
            Return False
        End If


        StaticLog.DebugFormat("driveName={0}, RemovableMedia={1}, BusType={2}", _
                              driveName, descriptor.RemovableMedia, descriptor.BusType)

        ' Removable media is accepted only on SATA. For example, RemovableMedia=1 on BusTypeSata
        ' goes on, while the same flag on BusTypeUsb returns False here.
        If descriptor.RemovableMedia <> 0 AndAlso descriptor.BusType <> Native.STORAGE_BUS_TYPE.BusTypeSata Then
            Return False
        End If

        ' A Static local, so the array is built on the first call and reused afterwards.
        Static removableBusTypes As Native.STORAGE_BUS_TYPE() = New Native.STORAGE_BUS_TYPE() {Native.STORAGE_BUS_TYPE.BusType1394, _
                                                                                               Native.STORAGE_BUS_TYPE.BusTypeMmc, Native.STORAGE_BUS_TYPE.BusTypeSd, _
                                                                                               Native.STORAGE_BUS_TYPE.BusTypeUsb}
        ' Even with RemovableMedia=0, these buses count as not fixed. For example, a USB disk that
        ' GetDriveType reports as Fixed returns False.
        If Array.IndexOf(removableBusTypes, descriptor.BusType) > -1 Then
            Return False
        End If

        ' Reached for a Fixed drive on any bus outside the list whose media flag is 0, or for SATA
        ' with either flag value.
        Return True
    End Function

    ''' <summary>
    ''' No instances, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
