' Loads an RX888 firmware image into the RAM of a Cypress FX3 device that is running its
' bootloader, using the CyUSB library. The file must exist first. The first listed FX3 device with
' the bootloader vendor and product IDs is then chosen. It must report a running bootloader and
' accept the download. Each of these failures, and finding no such device, throws
' InvalidOperationException or FileNotFoundException.
Imports CyUSB

Friend Module Rx888FirmwareLoader

    Private Const CypressVendorId As UShort = &H4B4US
    Private Const Rx888BootloaderProductId As UShort = &HF3US

    Friend Function LoadToRam(firmwarePath As String) As String
        If Not IO.File.Exists(firmwarePath) Then
            Throw New IO.FileNotFoundException("RX888 firmware image was not found.", firmwarePath)
        End If

        ' The device list is disposed when the method returns or throws from inside the loop.
        Using deviceList As New USBDeviceList(CyConst.DEVICES_CYUSB)
            For index = 0 To deviceList.Count - 1
                ' TryCast skips list entries that are not FX3 devices instead of throwing.
                Dim device = TryCast(deviceList(index), CyFX3Device)

                If device IsNot Nothing AndAlso
                   device.VendorID = CypressVendorId AndAlso
                   device.ProductID = Rx888BootloaderProductId Then

                    If Not device.IsBootLoaderRunning() Then
                        Throw New InvalidOperationException(
                            "The Cypress device was found, but its FX3 bootloader is not running.")
                    End If

                    Dim result = device.DownloadFw(firmwarePath,
                                                   FX3_FWDWNLOAD_MEDIA_TYPE.RAM)

                    If result <> FX3_FWDWNLOAD_ERROR_CODE.SUCCESS Then
                        Throw New InvalidOperationException(
                            $"Firmware loading failed: {device.GetFwErrorString(result)} ({result}).")
                    End If

                    ' Only the first matching device is loaded; later entries are never examined.
                    Return "Firmware download completed. Waiting for the RX888 to reconnect..."
                End If
            Next
        End Using

        Throw New InvalidOperationException(
            "The RX888 FX3 bootloader was not found by the Cypress API.")
    End Function

End Module
