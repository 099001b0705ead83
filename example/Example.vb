''' <summary>
''' Example: Example.exe GUID TEXT connects to the device with that interface GUID, prints its
''' descriptor, writes TEXT to endpoint 2, reads it back from endpoint 3 and closes.
''' </summary>
Module Example
    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below receive the component's events. Main
    ''' assigns the component before it calls OpenConnection.
    ''' </summary>
    WithEvents USB As SimpleUSB.SimpleUSB
    ''' <summary>
    ''' Kept in a field because the write happens later, in the connect handler, not in Main.
    ''' </summary>
    Dim _Text As String

    Sub Main(ByVal args() As String)
        ' args(0) is the interface GUID and args(1) is the text. With fewer than two arguments,
        ' this line throws.
        _Text = args(1)
        USB = New SimpleUSB.SimpleUSB
        USB.GUID = New Guid(args(0))
        USB.OpenConnection()
        ' Runs the message loop that delivers the component's events. It returns when the connect
        ' handler calls Application.Exit.
        Application.Run()
    End Sub

    Private Sub USB_onDeviceConnect() Handles USB.onDeviceConnect
        Console.WriteLine("idVendor {0:X4} idProduct {1:X4}", USB.Device.idVendor, USB.Device.idProduct)
        ' Only the first interface of the first configuration is listed.
        For Each Endpoint As SimpleUSB.EndpointDescriptor In USB.Device.Configurations(0).Interfaces(0).Endpoints
            Console.WriteLine("endpoint {0} {1} transfer type {2} wMaxPacketSize {3}", Endpoint.bEndpointAddress.EndpointNumber,
                              If(Endpoint.bEndpointAddress.EndpointDirectionIsOut, "OUT", "IN"), Endpoint.bmAttributes.TransferType, Endpoint.wMaxPacketSize)
        Next
        Dim Data() As Byte = Text.Encoding.ASCII.GetBytes(_Text)
        Console.WriteLine("WriteData: {0}", USB.WriteData(2, Data, Data.Length))
        ' The buffer holds 64 bytes. Bytes the read leaves unfilled stay zero, and TrimEnd strips
        ' them before printing.
        Dim InBuffer(63) As Byte
        Console.WriteLine("ReadBulkEndpoint: {0}", USB.ReadBulkEndpoint(3, InBuffer, InBuffer.Length))
        Console.WriteLine("read: {0}", Text.Encoding.ASCII.GetString(InBuffer).TrimEnd(Chr(0)))
        Console.WriteLine("CloseConnection: {0}", USB.CloseConnection())
        Application.Exit()
    End Sub

    Private Sub USB_onExceptionCatch() Handles USB.onExceptionCatch
        Console.WriteLine("exception: {0}", USB.LastErrorString)
    End Sub
End Module
