' Finds the first connected RX888 by walking the present USB devices through the Windows SetupAPI,
' and reports whether it is in bootloader or operational state. Detect opens a device information
' set, enumerates it by increasing index and reads each device's instance ID. It matches that ID
' against two vendor/product substrings. On a match, it returns a DetectionResult with a display
' name taken from the friendly name, the device description or a fixed fallback. The device set is
' released in a Finally block on every exit path, and a NotFound result is returned when
' enumeration ends without a match.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

Friend Module Rx888Detection

    ''' <summary>
    ''' Detect ORs these two flags so the set holds only devices currently present, across every
    ''' setup class, limited by the "USB" enumerator string.
    ''' </summary>
    Private Const DigcfPresent As UInteger = &H2
    Private Const DigcfAllClasses As UInteger = &H4
    Private Const SpdrpDeviceDesc As UInteger = &H0
    Private Const SpdrpFriendlyName As UInteger = &HC
    ''' <summary>
    ''' Detect compares the returned handle through ToInt64, so this sentinel works for both 32-bit
    ''' and 64-bit handle widths.
    ''' </summary>
    Private Const InvalidHandleValue As Long = -1

    ''' <summary>
    ''' The layout must match the native device-info record: cbSize is filled from Marshal.SizeOf
    ''' before each enumeration call, and Reserved is pointer-sized so the struct size follows the
    ''' process bitness.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SpDevInfoData
        Public cbSize As UInteger
        Public ClassGuid As Guid
        Public DevInst As UInteger
        Public Reserved As UIntPtr
    End Structure

    ''' <summary>
    ''' Detect passes IntPtr.Zero as classGuid because the all-classes flag is set.
    ''' </summary>
    <DllImport("setupapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function SetupDiGetClassDevs(classGuid As IntPtr, enumerator As String,
                                         hwndParent As IntPtr, flags As UInteger) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Function SetupDiEnumDeviceInfo(deviceInfoSet As IntPtr, memberIndex As UInteger,
                                           ByRef deviceInfoData As SpDevInfoData) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function SetupDiGetDeviceInstanceId(deviceInfoSet As IntPtr, ByRef deviceInfoData As SpDevInfoData,
                                                deviceInstanceId As StringBuilder, deviceInstanceIdSize As UInteger,
                                                ByRef requiredSize As UInteger) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function SetupDiGetDeviceRegistryProperty(deviceInfoSet As IntPtr, ByRef deviceInfoData As SpDevInfoData,
                                                      propertyCode As UInteger, ByRef propertyRegDataType As UInteger,
                                                      propertyBuffer As Byte(), propertyBufferSize As UInteger,
                                                      ByRef requiredSize As UInteger) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Function SetupDiDestroyDeviceInfoList(deviceInfoSet As IntPtr) As Boolean
    End Function

    Friend Enum Rx888State
        NotFound = 0
        Bootloader = 1
        Operational = 2
    End Enum

    Friend NotInheritable Class DetectionResult
        Friend Sub New(state As Rx888State, description As String, instanceId As String)
            Me.State = state
            Me.Description = description
            Me.InstanceId = instanceId
        End Sub

        Friend ReadOnly Property State As Rx888State
        Friend ReadOnly Property Description As String
        Friend ReadOnly Property InstanceId As String
    End Class

    ''' <summary>
    ''' The first device whose instance ID matches either product wins, and any other SetupAPI
    ''' failure surfaces as a Win32Exception.
    ''' </summary>
    Friend Function Detect() As DetectionResult
        Dim deviceSet = SetupDiGetClassDevs(IntPtr.Zero, "USB", IntPtr.Zero,
                                            DigcfPresent Or DigcfAllClasses)

        If deviceSet.ToInt64() = InvalidHandleValue Then
            Throw New Win32Exception(Marshal.GetLastWin32Error(), "Unable to enumerate USB devices.")
        End If

        Try
            Dim index As UInteger = 0
            Do
                ' A fresh struct with cbSize set is built for every index, because the native call
                ' checks cbSize before filling the record.
                Dim device As New SpDevInfoData With {
                    .cbSize = CUInt(Marshal.SizeOf(Of SpDevInfoData)())
                }

                If Not SetupDiEnumDeviceInfo(deviceSet, index, device) Then
                    Dim errorCode = Marshal.GetLastWin32Error()
                    ' Error 259 is treated as the normal end of the list; any other error aborts
                    ' detection with an exception.
                    If errorCode = 259 Then
                        Exit Do
                    End If

                    Throw New Win32Exception(errorCode, "Unable to enumerate a USB device.")
                End If

                Dim instanceId = GetInstanceId(deviceSet, device)
                ' The match is a case-insensitive substring test, and the bootloader ID is tested
                ' first. For example, an ID containing "vid_04b4&pid_00f3" yields Bootloader, and
                ' one containing "VID_04B4&PID_00F1" yields Operational.
                If instanceId.IndexOf("VID_04B4&PID_00F3", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return New DetectionResult(Rx888State.Bootloader,
                                               GetDeviceDescription(deviceSet, device),
                                               instanceId)
                ElseIf instanceId.IndexOf("VID_04B4&PID_00F1", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return New DetectionResult(Rx888State.Operational,
                                               GetDeviceDescription(deviceSet, device),
                                               instanceId)
                End If

                index += 1UI
            Loop
        Finally
            ' This runs on the Return paths inside the loop too, so the set is always destroyed
            ' before a result leaves Detect.
            SetupDiDestroyDeviceInfoList(deviceSet)
        End Try

        ' This is reached only after the loop exits through the end-of-list error.
        Return New DetectionResult(Rx888State.NotFound, "No RX888 device found", String.Empty)
    End Function

    Private Function GetInstanceId(deviceSet As IntPtr, ByRef device As SpDevInfoData) As String
        ' This allows 512 characters; an instance ID longer than that makes the call fail and
        ' throws instead of truncating.
        Dim builder As New StringBuilder(512)
        Dim requiredSize As UInteger

        If Not SetupDiGetDeviceInstanceId(deviceSet, device, builder, CUInt(builder.Capacity), requiredSize) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error(), "Unable to read a USB device ID.")
        End If

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' The fallback order is friendly name, then device description, then a fixed label. Blank or
    ''' whitespace-only values count as missing.
    ''' </summary>
    Private Function GetDeviceDescription(deviceSet As IntPtr, ByRef device As SpDevInfoData) As String
        Dim friendlyName = GetDeviceProperty(deviceSet, device, SpdrpFriendlyName)

        If Not String.IsNullOrWhiteSpace(friendlyName) Then
            Return friendlyName
        End If

        Dim description = GetDeviceProperty(deviceSet, device, SpdrpDeviceDesc)
        If Not String.IsNullOrWhiteSpace(description) Then
            Return description
        End If

        Return "RX888 MkII"
    End Function

    Private Function GetDeviceProperty(deviceSet As IntPtr, ByRef device As SpDevInfoData,
                                       propertyCode As UInteger) As String
        ' The buffer is 1024 bytes; any failure, including a property longer than this buffer or
        ' absent on the device, yields an empty string, which GetDeviceDescription treats as
        ' missing.
        Dim buffer(1023) As Byte
        Dim propertyType As UInteger
        Dim requiredSize As UInteger

        If Not SetupDiGetDeviceRegistryProperty(deviceSet, device, propertyCode, propertyType,
                                                buffer, CUInt(buffer.Length), requiredSize) Then
            Return String.Empty
        End If

        ' The reported size counts the UTF-16 terminator, so 2 bytes are dropped after clamping to
        ' the buffer. For example, a 5-character name reports 12 bytes, giving 10 bytes and 5
        ' characters. TrimEnd removes any further trailing nulls.
        Dim byteCount = Math.Max(0, CInt(Math.Min(requiredSize, CUInt(buffer.Length))) - 2)
        Return Encoding.Unicode.GetString(buffer, 0, byteCount).TrimEnd(ChrW(0))
    End Function

End Module
