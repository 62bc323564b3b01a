''' <summary>
''' Wrapper of the Windows HID API (hid.dll, setupapi.dll, kernel32.dll) used by MBVariable to find
''' the controller on USB, read its capabilities and exchange reports with it.
''' </summary>
Public Class HidUsbClass

#Region "HidStructures"
    ''' <summary>
    ''' VendorID and ProductID are unsigned 16-bit values, e.g. product &amp;HFE61.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        ''' <summary>
        ''' The API expects Size to hold the byte size of this structure before HidD_GetAttributes
        ''' fills the rest.
        ''' </summary>
        Public Size As Int32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    ''' <summary>
    ''' Sequential layout copies the fields in declaration order, so their order and 16-bit widths
    ''' must match the native capabilities structure exactly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public Usage As Int16
        Public UsagePage As Int16
        Public InputReportByteLength As Int16
        Public OutputReportByteLength As Int16
        Public FeatureReportByteLength As Int16
        ''' <summary>
        ''' SizeConst makes the marshaller reserve 17 Int16 values inline, so the counts that follow
        ''' land at their native offsets.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> Public Reserved() As Int16
        Public NumberLinkCollectionNodes As Int16
        Public NumberInputButtonCaps As Int16
        Public NumberInputValueCaps As Int16
        Public NumberInputDataIndices As Int16
        Public NumberOutputButtonCaps As Int16
        Public NumberOutputValueCaps As Int16
        Public NumberOutputDataIndices As Int16
        Public NumberFeatureButtonCaps As Int16
        Public NumberFeatureValueCaps As Int16
        Public NumberFeatureDataIndices As Int16
    End Structure

    ''' <summary>
    ''' Reserved is an IntPtr, so the structure is larger on 64-bit than on 32-bit. This is why
    ''' FindDeviceFromGuid takes cbSize from Marshal.SizeOf rather than from a fixed number.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Int32
        Public InterfaceClassGuid As System.Guid
        Public Flags As Int32
        Public Reserved As IntPtr
    End Structure
#End Region

#Region "HidDeclarations"
    ''' <summary>
    ''' Both flags are combined in FindDeviceFromGuid: only devices that are present, listed by the
    ''' interface class passed in.
    ''' </summary>
    Public Const DIGCF_PRESENT As Int32 = &H2
    Public Const DIGCF_DEVICEINTERFACE As Int32 = &H10

    ''' <summary>
    ''' Returns the interface class GUID of HID devices, which is the kind of GUID
    ''' FindDeviceFromGuid enumerates.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As System.Guid)
    End Sub

    ''' <summary>
    ''' The hid.dll functions return a one-byte BOOLEAN, hence U1 marshalling. The setupapi.dll ones
    ''' return a four-byte BOOL and use the default.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_FlushQueue(ByVal HidDeviceObject As SafeFileHandle) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_GetNumInputBuffers(ByVal HidDeviceObject As SafeFileHandle, ByRef NumberBuffers As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_GetPreparsedData(ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' Returns an NTSTATUS code, not a Boolean; GetDeviceCapabilities does not look at it.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32
    End Function

    ''' <summary>
    ''' The first byte of the buffer carries the report ID, and the length is normally the input
    ''' report length from HIDP_CAPS.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_GetInputReport(ByVal HidDeviceObject As SafeFileHandle, ByVal lpReportBuffer() As Byte, ByVal ReportBufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Shared Function HidD_SetOutputReport(ByVal HidDeviceObject As SafeFileHandle, ByVal lpReportBuffer() As Byte, ByVal ReportBufferLength As Int32) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' The returned device information set must be released with SetupDiDestroyDeviceInfoList.
    ''' </summary>
    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function SetupDiGetClassDevs(ByRef ClassGuid As System.Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Public Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As System.Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    ''' <summary>
    ''' Called twice per interface: once with no buffer to learn RequiredSize, then with a buffer of
    ''' that size.
    ''' </summary>
    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Public Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returning SafeFileHandle lets the handle close when it is disposed, and lets the hid.dll
    ''' calls above take it directly.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInt32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle
    End Function
#End Region

#Region "HidFunctions"
    ''' <summary>
    ''' GetDeviceCapabilities only returns a structure and does not write this field.
    ''' </summary>
    Public Capabilities As HIDP_CAPS

    ''' <summary>
    ''' Fills devicePathName with the interface paths of every present device of class myGuid, at
    ''' most devicePathName.Length of them. Returns True when at least one was found.
    ''' </summary>
    Public Shared Function FindDeviceFromGuid(ByVal myGuid As System.Guid, ByRef devicePathName() As String) As Boolean
        Dim deviceFound As Boolean = False
        ' The same GUID is passed later to SetupDiEnumDeviceInterfaces, so the set and the
        ' enumeration cover one class.
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        Dim interfaceData As New SP_DEVICE_INTERFACE_DATA
        Dim memberIndex As Int32 = 0
        Dim bufferSize As Int32 = 0

        Try
            ' SetupDiEnumDeviceInterfaces rejects the structure unless cbSize is set first.
            interfaceData.cbSize = Marshal.SizeOf(interfaceData)
            ' The loop ends at the first index the enumeration refuses (no more interfaces) or
            ' when the array is full. memberIndex is also the array slot, so with 10 slots and 3
            ' devices, slots 0 to 2 are filled. A slot whose detail call fails stays Nothing while
            ' later slots are still filled.
            Do While memberIndex < devicePathName.Length AndAlso SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, interfaceData)
                ' The first call only returns the size that the detail data needs.
                SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, IntPtr.Zero, 0, bufferSize, IntPtr.Zero)
                ' bufferSize is the RequiredSize that the first call reported.
                Dim detailDataBuffer As IntPtr = Marshal.AllocHGlobal(bufferSize)
                Try
                    ' cbSize is that of the fixed part: 4 + one character on 32-bit, 8 on 64-bit.
                    Marshal.WriteInt32(detailDataBuffer, If(IntPtr.Size = 4, 4 + Marshal.SystemDefaultCharSize, 8))
                    ' bufferSize is passed both as the buffer size and as the ByRef RequiredSize,
                    ' so the call may overwrite it.
                    If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, detailDataBuffer, bufferSize, bufferSize, IntPtr.Zero) Then
                        ' The path starts right after the four-byte cbSize field on both 32-bit
                        ' and 64-bit, and is read up to its terminating null.
                        devicePathName(memberIndex) = Marshal.PtrToStringAuto(New IntPtr(detailDataBuffer.ToInt64 + 4))
                        deviceFound = True
                    End If
                Finally
                    ' Freed in Finally, so every loop pass releases its buffer even if a call
                    ' throws.
                    Marshal.FreeHGlobal(detailDataBuffer)
                End Try
                memberIndex = memberIndex + 1
            Loop
        Finally
            ' The device information set is released even when enumeration throws.
            SetupDiDestroyDeviceInfoList(deviceInfoSet)
        End Try

        Return deviceFound
    End Function

    ''' <summary>
    ''' Reads the report lengths and usage of the open device. On failure the capabilities stay
    ''' empty.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        ' The HID driver allocates the preparsed data; it is freed only after HidP_GetCaps has
        ' copied what it needs. When HidD_GetPreparsedData fails, caps comes back with every field
        ' zero.
        Dim preparsedData As IntPtr = IntPtr.Zero
        Dim caps As New HIDP_CAPS

        If HidD_GetPreparsedData(hidHandle, preparsedData) Then
            HidP_GetCaps(preparsedData, caps)
            HidD_FreePreparsedData(preparsedData)
        End If

        Return caps
    End Function

    Public Shared Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        ' Discards the input reports the driver has queued for this handle.
        Return HidD_FlushQueue(hidHandle)
    End Function

    Public Shared Function GetNumberOfInputBuffers(ByVal hidHandle As SafeFileHandle, ByRef numberOfInputBuffers As Int32) As Boolean
        ' Reports how many input reports the driver buffers for this handle.
        Return HidD_GetNumInputBuffers(hidHandle, numberOfInputBuffers)
    End Function

    ''' <summary>
    ''' Names the top-level usage: usage page 1 with usage 2 is a mouse, with usage 6 a keyboard.
    ''' Any other device gives its usage page and usage in hex.
    ''' </summary>
    Public Shared Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        ' The page goes in the high byte and the usage in the low byte. For example, page 1 with
        ' usage 2 gives 256 + 2 = &H102, and page 1 with usage 5 gives &H105, which falls to Case
        ' Else.
        Select Case MyCapabilities.UsagePage * 256 + MyCapabilities.Usage
            Case &H102
                Return "mouse"
            Case &H106
                Return "keyboard"
            Case Else
                ' Hex writes no leading zeros, so page 12 with usage 1 gives "C:1".
                Return Hex(MyCapabilities.UsagePage) & ":" & Hex(MyCapabilities.Usage)
        End Select
    End Function
#End Region

    ''' <summary>
    ''' Reads one input report over the control pipe into readBuffer, which the caller sizes to
    ''' Capabilities.InputReportByteLength. Its signature matches MBVariable.ReadInputReportDelegate.
    ''' </summary>
    Public Class InputReportViaControlTransfer
        ''' <summary>
        ''' Only hidHandle, readBuffer and success are used; the other parameters exist so the
        ''' signature fits the delegate. success is False when the device does not answer the
        ''' control request.
        ''' </summary>
        Public Sub Read(ByVal hidHandle As SafeFileHandle, ByVal readHandle As SafeFileHandle, ByVal writeHandle As SafeFileHandle, ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)
            success = HidD_GetInputReport(hidHandle, readBuffer, readBuffer.Length)
        End Sub
    End Class

End Class
