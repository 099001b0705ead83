''' <summary>
''' The standard USB device descriptor, with the configurations that the device reports.
''' </summary>
Public Class DeviceDescriptor
    Public bLength As Byte
    Public bDescriptorType As Byte
    Public bcdUSB As UShort
    Public bDeviceClass As Byte
    Public bDeviceSubClass As Byte
    Public bDeviceProtocol As Byte
    Public bMaxPacketSize0 As Byte
    Public idVendor As UShort
    Public idProduct As UShort
    Public bcdDevice As UShort
    Public iManufacturer As Byte
    Public iProduct As Byte
    Public iSerialNumber As Byte
    Public bNumConfigurations As Byte
    ''' <summary>
    ''' This array is only sized by GetDeviceDescriptors, one slot per reported configuration. Its
    ''' entries are left Nothing there.
    ''' </summary>
    Public Configurations() As ConfigurationDescriptor

    ''' <summary>
    ''' Lee el descriptor del dispositivo abierto
    ''' </summary>
    ''' <returns>True si se pudo leer, False de lo contrario</returns>
    Public Function GetDeviceDescriptors() As Boolean
        ' The device descriptor is 18 bytes, at indexes 0 to 17. BitConverter reads the two-byte
        ' fields in host order, which matches USB's little-endian layout on little-endian hosts.
        Dim Buffer(17) As Byte
        Dim LengthTransferred As Integer = 0
        If USB_Api_class.usb_GetDescriptor(USB_Api_class.DESCRIPTOR_TYPE.DEVICE_DESCRIPTOR, 0, 0, Buffer, Buffer.Length, LengthTransferred) = False Then
            Return False
        End If
        bLength = Buffer(0)
        bDescriptorType = Buffer(1)
        bcdUSB = BitConverter.ToUInt16(Buffer, 2)
        bDeviceClass = Buffer(4)
        bDeviceSubClass = Buffer(5)
        bDeviceProtocol = Buffer(6)
        bMaxPacketSize0 = Buffer(7)
        idVendor = BitConverter.ToUInt16(Buffer, 8)
        idProduct = BitConverter.ToUInt16(Buffer, 10)
        bcdDevice = BitConverter.ToUInt16(Buffer, 12)
        iManufacturer = Buffer(14)
        iProduct = Buffer(15)
        iSerialNumber = Buffer(16)
        bNumConfigurations = Buffer(17)
        ' If the device reports zero configurations, ReDim to -1 gives an empty array rather than
        ' failing.
        ReDim Configurations(bNumConfigurations - 1)
        Return True
    End Function
End Class
