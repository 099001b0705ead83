''' <summary>
''' The standard USB configuration descriptor, with its interfaces and their endpoints in the
''' order the device lists them.
''' </summary>
Public Class ConfigurationDescriptor
    Public wTotalLength As UShort
    Public bNumInterfaces As Byte
    Public bConfigurationValue As Byte
    Public iConfiguration As Byte
    Public bmAttributes As Byte
    Public MaxPower As Byte
    Public Interfaces As New List(Of InterfaceDescriptor)

    ''' <summary>
    ''' Lee el descriptor de configuración completo del dispositivo abierto
    ''' </summary>
    ''' <returns>True si se pudo leer, False de lo contrario</returns>
    Public Function GetConfigurations() As Boolean
        Dim Buffer(8) As Byte
        Dim LengthTransferred As Integer = 0
        'Primero los 9 bytes que nos dicen la longitud total
        If USB_Api_class.usb_GetDescriptor(USB_Api_class.DESCRIPTOR_TYPE.CONFIGURATION_DESCRIPTOR, 0, 0, Buffer, Buffer.Length, LengthTransferred) = False Then
            Return False
        End If
        wTotalLength = BitConverter.ToUInt16(Buffer, 2)
        ReDim Buffer(wTotalLength - 1)
        If USB_Api_class.usb_GetDescriptor(USB_Api_class.DESCRIPTOR_TYPE.CONFIGURATION_DESCRIPTOR, 0, 0, Buffer, Buffer.Length, LengthTransferred) = False Then
            Return False
        End If
        bNumInterfaces = Buffer(4)
        bConfigurationValue = Buffer(5)
        iConfiguration = Buffer(6)
        bmAttributes = Buffer(7)
        MaxPower = Buffer(8)

        'Cada endpoint pertenece a la última interfaz leída; los demás descriptores se saltan
        Dim Offset As Integer = Buffer(0)
        While Offset + 1 < LengthTransferred AndAlso Buffer(Offset) > 0
            Select Case Buffer(Offset + 1)
                Case USB_Api_class.DESCRIPTOR_TYPE.INTERFACE_DESCRIPTOR
                    Interfaces.Add(New InterfaceDescriptor(Buffer, Offset))
                Case USB_Api_class.DESCRIPTOR_TYPE.ENDPOINT_DESCRIPTOR
                    Interfaces(Interfaces.Count - 1).Endpoints.Add(New EndpointDescriptor(Buffer, Offset))
            End Select
            Offset += Buffer(Offset)
        End While
        Return True
    End Function
End Class
