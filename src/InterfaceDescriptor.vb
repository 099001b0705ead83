''' <summary>
''' The standard USB interface descriptor, with the endpoint descriptors that follow it.
''' </summary>
Public Class InterfaceDescriptor
    Public bInterfaceNumber As Byte
    Public bAlternateSetting As Byte
    Public bNumEndpoints As Byte
    Public bInterfaceClass As Byte
    Public bInterfaceSubClass As Byte
    Public bInterfaceProtocol As Byte
    Public iInterface As Byte
    ''' <summary>
    ''' Filled by ConfigurationDescriptor.GetConfigurations with every endpoint descriptor that
    ''' follows this interface, so its count need not equal bNumEndpoints.
    ''' </summary>
    Public Endpoints As New List(Of EndpointDescriptor)

    ''' <summary>
    ''' Offset is the index of this descriptor's bLength byte. The fields start at Offset + 2, after
    ''' bLength and bDescriptorType.
    ''' </summary>
    Friend Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer)
        bInterfaceNumber = Buffer(Offset + 2)
        bAlternateSetting = Buffer(Offset + 3)
        bNumEndpoints = Buffer(Offset + 4)
        bInterfaceClass = Buffer(Offset + 5)
        bInterfaceSubClass = Buffer(Offset + 6)
        bInterfaceProtocol = Buffer(Offset + 7)
        iInterface = Buffer(Offset + 8)
    End Sub
End Class
