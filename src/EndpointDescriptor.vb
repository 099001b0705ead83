''' <summary>
''' The standard USB endpoint descriptor.
''' </summary>
Public Class EndpointDescriptor
    Public bEndpointAddress As EndpointAddress
    Public bmAttributes As EndpointAttributes
    Public wMaxPacketSize As UShort
    Public bInterval As Byte

    Friend Sub New(ByVal Buffer() As Byte, ByVal Offset As Integer)
        bEndpointAddress = New EndpointAddress(Buffer(Offset + 2))
        bmAttributes = New EndpointAttributes(Buffer(Offset + 3))
        wMaxPacketSize = BitConverter.ToUInt16(Buffer, Offset + 4)
        bInterval = Buffer(Offset + 6)
    End Sub
End Class

''' <summary>
''' bEndpointAddress: bits 0 to 3 are the endpoint number, bit 7 set means IN (device to host).
''' </summary>
Public Class EndpointAddress
    Public ReadOnly bEndpointAddress As Byte

    Friend Sub New(ByVal Address As Byte)
        bEndpointAddress = Address
    End Sub

    Public ReadOnly Property EndpointNumber() As Byte
        Get
            Return bEndpointAddress And &HF
        End Get
    End Property

    Public ReadOnly Property EndpointDirectionIsOut() As Boolean
        Get
            Return (bEndpointAddress And &H80) = 0
        End Get
    End Property
End Class

''' <summary>
''' bmAttributes: bits 0 and 1 are the transfer type, in the order of USBD_PIPE_TYPE.
''' </summary>
Public Class EndpointAttributes
    Public ReadOnly TransferType As Byte

    Friend Sub New(ByVal bmAttributes As Byte)
        TransferType = bmAttributes And &H3
    End Sub
End Class
