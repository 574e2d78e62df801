' Stand-in for the USB library CyUSB.dll that RX888toRSS calls. It holds only the members the
' program calls; the device behind them is SimulatedRx888 (see that file), not real USB.

Public NotInheritable Class CyConst
    Public Const DEVICES_CYUSB As Byte = 1
    Public Const TGT_DEVICE As Byte = 0
    Public Const REQ_VENDOR As Byte = 2
    Public Const DIR_TO_DEVICE As Byte = 0
End Class

Public Enum FX3_FWDWNLOAD_MEDIA_TYPE
    RAM
End Enum

Public Enum FX3_FWDWNLOAD_ERROR_CODE
    SUCCESS
    FAILED
    INVALID_FILE
    CORRUPT_FIRMWARE_IMAGE_FILE
End Enum

''' <summary>The devices present when the list is made; disposing it closes them.</summary>
Public Class USBDeviceList
    Implements IDisposable

    Private ReadOnly devices As New List(Of USBDevice)

    Public Sub New(deviceMask As Byte)
        If (deviceMask And CyConst.DEVICES_CYUSB) = 0 Then Return
        Select Case SimulatedRx888.State
            Case "bootloader" : devices.Add(New CyFX3Device(SimulatedRx888.BootloaderProductId))
            Case "operational" : devices.Add(New CyFX3Device(SimulatedRx888.OperationalProductId))
        End Select
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return devices.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As USBDevice
        Get
            Return devices(index)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each device In devices
            device.Closed = True
        Next
    End Sub
End Class

Public Class USBDevice
    Friend Closed As Boolean

    Friend Sub New(productId As UShort)
        Me.ProductID = productId
    End Sub

    Public ReadOnly Property VendorID As UShort = SimulatedRx888.VendorId
    Public ReadOnly Property ProductID As UShort
End Class

Public Class CyUSBDevice
    Inherits USBDevice

    Private ReadOnly bulkIn As CyBulkEndPoint
    Public ReadOnly Property ControlEndPt As CyControlEndPoint

    Friend Sub New(productId As UShort)
        MyBase.New(productId)
        ControlEndPt = New CyControlEndPoint(Me)
        ' Only the operational firmware exposes the sample endpoint.
        If productId = SimulatedRx888.OperationalProductId Then bulkIn = New CyBulkEndPoint(Me)
    End Sub

    Public Function EndPointOf(address As Byte) As CyUSBEndPoint
        If address = &H81 Then Return bulkIn
        If address = 0 Then Return ControlEndPt
        Return Nothing
    End Function
End Class

Public Class CyFX3Device
    Inherits CyUSBDevice

    Friend Sub New(productId As UShort)
        MyBase.New(productId)
    End Sub

    Public Function IsBootLoaderRunning() As Boolean
        Return Not Closed AndAlso ProductID = SimulatedRx888.BootloaderProductId AndAlso SimulatedRx888.State = "bootloader"
    End Function

    Public Function DownloadFw(fileName As String, media As FX3_FWDWNLOAD_MEDIA_TYPE) As FX3_FWDWNLOAD_ERROR_CODE
        If Not IsBootLoaderRunning() Then Return FX3_FWDWNLOAD_ERROR_CODE.FAILED
        Return SimulatedRx888.Download(IO.File.ReadAllBytes(fileName))
    End Function

    Public Function GetFwErrorString(code As FX3_FWDWNLOAD_ERROR_CODE) As String
        Select Case code
            Case FX3_FWDWNLOAD_ERROR_CODE.SUCCESS : Return "Success"
            Case FX3_FWDWNLOAD_ERROR_CODE.INVALID_FILE : Return "Not an FX3 boot image"
            Case FX3_FWDWNLOAD_ERROR_CODE.CORRUPT_FIRMWARE_IMAGE_FILE : Return "Damaged FX3 boot image"
            Case Else : Return "Download failed"
        End Select
    End Function
End Class

Public MustInherit Class CyUSBEndPoint
    Protected ReadOnly Device As USBDevice

    Friend Sub New(owner As USBDevice)
        Device = owner
    End Sub

    Public Property TimeOut As UInteger = 10000
    Public Property LastError As UInteger
    Public Property NtStatus As UInteger

    Public MustOverride Function XferData(ByRef buf As Byte(), ByRef len As Integer) As Boolean
End Class

Public Class CyBulkEndPoint
    Inherits CyUSBEndPoint

    Friend Sub New(owner As USBDevice)
        MyBase.New(owner)
    End Sub

    ''' <summary>Fills buf with ADC samples; fails after TimeOut when the device is not streaming.</summary>
    Public Overrides Function XferData(ByRef buf As Byte(), ByRef len As Integer) As Boolean
        If Not Device.Closed AndAlso SimulatedRx888.ReadSamples(buf, Math.Min(len, buf.Length)) Then
            len = Math.Min(len, buf.Length)
            Return True
        End If
        ' This stub waits TimeOut but never more than 10 seconds before failing, unlike CyUSB,
        ' whose wait follows TimeOut alone.
        Threading.Thread.Sleep(CInt(Math.Min(TimeOut, 10000UI)))
        len = 0
        ' 997: the transfer was still pending when it timed out.
        LastError = 997
        NtStatus = &HC0000120UI
        Return False
    End Function
End Class

Public Class CyControlEndPoint
    Inherits CyUSBEndPoint

    Friend Sub New(owner As USBDevice)
        MyBase.New(owner)
    End Sub

    Public Property Target As Byte
    Public Property ReqType As Byte
    Public Property Direction As Byte
    Public Property ReqCode As Byte
    Public Property Value As UShort
    Public Property Index As UShort

    Public Overrides Function XferData(ByRef buf As Byte(), ByRef len As Integer) As Boolean
        ' Here only vendor requests from host to device on the operational firmware succeed; the
        ' real control endpoint also carries standard and class requests and transfers from the
        ' device, which this stub fails with error 31.
        If Not Device.Closed AndAlso Target = CyConst.TGT_DEVICE AndAlso ReqType = CyConst.REQ_VENDOR AndAlso
           Direction = CyConst.DIR_TO_DEVICE AndAlso Device.ProductID = SimulatedRx888.OperationalProductId AndAlso
           SimulatedRx888.VendorRequest(ReqCode, Value, Index, buf, len) Then Return True
        ' 31: the device stalled the request.
        LastError = 31
        Return False
    End Function
End Class
