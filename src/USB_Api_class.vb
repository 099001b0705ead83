' Declares entry points into one native WinUSB wrapper DLL, plus the USB and WinUSB structures and
' codes those calls exchange. Every function is an empty Shared stub, so each call is marshalled
' straight into the DLL. None of the functions takes a device handle, so the device they act on is
' chosen inside the native library, not passed by the caller. SetLastError is set on every import,
' so after a False result Marshal.GetLastWin32Error gives the native error code.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles



Friend Class USB_Api_class

    ''' <summary>
    ''' Fields follow the 16-byte GUID layout: a 4-byte value, two 2-byte values, then eight single
    ''' bytes. VB structures are sequential by default, so passing it ByRef to usb_open_device hands
    ''' the DLL a pointer to that exact layout.
    ''' </summary>
    Public Structure GUID_APP
        Public DataA As Integer
        Public DataB As UShort
        Public DataC As UShort
        Public Data0 As Byte
        Public Data1 As Byte
        Public Data2 As Byte
        Public Data3 As Byte
        Public Data4 As Byte
        Public Data5 As Byte
        Public Data6 As Byte
        Public Data7 As Byte
    End Structure

    ''' <summary>
    ''' Matches WinUSB's policy type code for a pipe transfer timeout. Pass it as PolicyType to
    ''' usb_SetPipePolicy or usb_GetPipePolicy, where Value is a UInt32 timeout in milliseconds.
    ''' </summary>
    Public Const PIPE_TRANSFER_TIMEOUT As Integer = 3

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_open_device(ByRef my_guid As GUID_APP) As Boolean

    End Function

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_Free() As Boolean

    End Function

    ''' <summary>
    ''' Byte lengths of fixed-size descriptors, for example DEVICE = &amp;H12 = 18 bytes. The
    ''' trailing underscores avoid clashes with the String and Interface keywords.
    ''' </summary>
    Private Enum DESCRIPTOR_SIZE As Integer
        DEVICE = &H12
        CONFIGURATION = &H9
        STRING_ = &H5
        INTERFACE_ = &H9
        ENDPOINT = &H7
    End Enum
    ''' <summary>
    ''' Standard USB bDescriptorType codes. Convert them to Byte when passing as the DescriptorType
    ''' argument of usb_GetDescriptor.
    ''' </summary>
    Public Enum DESCRIPTOR_TYPE As Integer
        DEVICE_DESCRIPTOR = 1
        CONFIGURATION_DESCRIPTOR = 2
        STRING_DESCRIPTOR = 3
        INTERFACE_DESCRIPTOR = 4
        ENDPOINT_DESCRIPTOR = 5
    End Enum
    ''' <summary>
    ''' The In/Out marshalling copies the DLL's writes back into Buffer, and LengthTransferred
    ''' reports how many bytes were filled. For example, type 1 with index 0 and an 18-byte buffer
    ''' returns the device descriptor with LengthTransferred = 18. BufferLength must not exceed
    ''' Buffer.Length.
    ''' </summary>
    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_GetDescriptor(ByVal DescriptorType As Byte, ByVal Index As Byte, ByVal LanguageID As Integer, <[In](), Out()> ByVal Buffer As Byte(), ByVal BufferLength As Integer, ByRef LengthTransferred As Integer) As Boolean

    End Function


    ' /// ******************************************************************
    ' /// Name : STRING_DESCRIPTOR
    ' /// ******************************************************************
    Private Structure STRING_DESCRIPTOR
        Dim bLength As Byte
        Dim bDescriptorType As Byte
        ''' <summary>
        ''' In string descriptor zero, the bytes after the 2-byte header are 16-bit language IDs in
        ''' order. bLength tells how many of these three fields are actually present.
        ''' </summary>
        Dim wLANGID_0 As UShort
        Dim wLANGID_1 As UShort
        Dim wLANGID_x As UShort
    End Structure

    ''' <summary>
    ''' Nine one-byte fields in USB order, so there is no padding and the size is 9, matching
    ''' DESCRIPTOR_SIZE.INTERFACE_.
    ''' </summary>
    Public Structure USB_INTERFACE_DESCRIPTOR
        Dim bLength As Byte
        Dim bDescriptorType As Byte
        Dim bInterfaceNumber As Byte
        Dim bAlternateSetting As Byte
        ''' <summary>
        ''' Bounds the PipeIndex given to usb_QueryPipe: valid indexes run from 0 to bNumEndpoints -
        ''' 1.
        ''' </summary>
        Dim bNumEndpoints As Byte
        Dim bInterfaceClass As Byte
        Dim bInterfaceSubClass As Byte
        Dim bInterfaceProtocol As Byte
        Dim iInterface As Byte
    End Structure

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_QueryInterfaceSettings(ByVal AlternateInterfaceNumber As Byte, ByRef UsbAltInterfaceDescriptor As USB_INTERFACE_DESCRIPTOR) As Boolean
        ' ** execute the code on the driver's side **
    End Function


    ''' <summary>
    ''' BufferLength is passed by reference, so the native side can read the buffer capacity and
    ''' write back the size it used.
    ''' </summary>
    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_QueryDeviceInformation(ByVal InformationType As Byte, ByRef BufferLength As ULong, <[In](), Out()> ByVal Buffer As Byte()) As Boolean

    End Function


    ' This enum types: used in WINUSB_PIPE_INFORMATION
    Public Enum USBD_PIPE_TYPE As Integer
        ''' <summary>
        ''' The implicit values 0 to 3 match the USB endpoint transfer-type encoding in bmAttributes
        ''' bits 0 and 1.
        ''' </summary>
        UsbdPipeTypeControl
        UsbdPipeTypeIsochronous
        UsbdPipeTypeBulk
        UsbdPipeTypeInterrupt
    End Enum

    ''' <summary>
    ''' Sequential layout places PipeType at offset 0, PipeId at 4, MaximumPacketSize at 6 after one
    ''' padding byte, and Interval at 8, giving 12 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure WINUSB_PIPE_INFORMATION
        ' Public members
        Public PipeType As USBD_PIPE_TYPE
        ''' <summary>
        ''' Endpoint address, where bit 7 set means IN. For example, &amp;H81 is IN endpoint 1 and
        ''' is used with usb_ReadPipe, while &amp;H01 is used with usb_WritePipe.
        ''' </summary>
        Public PipeId As Byte
        Public MaximumPacketSize As UShort
        Public Interval As Byte
    End Structure

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_SetCurrentAlternateSetting(ByVal SettingNumber As Byte) As Boolean

    End Function

    ' **********************************************************************
    ' *** I N T E R F A C E ( Query Alternate Interface Setting ) API *****
    ' **********************************************************************
    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_GetCurrentAlternateSetting(ByRef SettingNumber As Byte) As Boolean

    End Function

    ' **********************************************
    ' *** E N D P O I N T ( Query pipe ) API ********
    ' **********************************************
    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_QueryPipe(ByVal AlternateInterfaceNumber As Byte, ByVal PipeIndex As Byte, ByRef PipeInformation As WINUSB_PIPE_INFORMATION) As Boolean

    End Function

    ' *************************************************
    ' *** E N D P O I N T ( Pipe policy ) API *********
    ' *************************************************
    ' /*++
    ' Routine Description:

    '    Sets a WinUsb Pipe (endpoint) policy

    ' Arguments:

    '    PipeId - Pipe identifier
    '    PolicyType - Policy type to be changed
    '    ValueLength - Length of policy value
    '    Value - Policy value

    ' Return Value:

    '   SUCCESS / FAILURE

    ' --*/

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_SetPipePolicy(ByVal PipeID As Byte, ByVal PolicyType As UInt32, ByVal ValueLength As UInt32, ByRef Value As UInt32) As Boolean

    End Function

    ''' <summary>
    ''' The caller puts the size of Value (4 bytes) in ValueLength, and the DLL writes back the
    ''' length it actually returned.
    ''' </summary>
    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_GetPipePolicy(ByVal PipeID As Byte, ByVal PolicyType As UInt32, ByRef ValueLength As UInt32, ByRef Value As UInt32) As Boolean

    End Function

    ''' <summary>
    ''' A short read is normal: LengthTransferred can be less than BufferLength.
    ''' </summary>
    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_ReadPipe(ByVal PipeID As Byte, <[In](), Out()> ByVal Buffer As Byte(), ByVal BufferLength As Integer, ByRef LengthTransferred As Integer) As Boolean

    End Function

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_WritePipe(ByVal PipeID As Byte, <[In](), Out()> ByVal Buffer As Byte(), ByVal BufferLength As Integer, ByRef LengthTransferred As Integer) As Boolean

    End Function

    ''' <summary>
    ''' Packs the 8-byte USB setup packet at offsets 0, 1, 2, 4 and 6. For example, reading the
    ''' device descriptor uses RequestType &amp;H80, Request 6, Value &amp;H0100 (type 1 in the high
    ''' byte, index 0), Index 0 and Length 18.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure WINUSB_SETUP_PACKET
        Public RequestType As Byte
        Public Request As Byte
        Public Value As UShort
        Public Index As UShort
        ''' <summary>
        ''' The Buffer passed to usb_ControlTransfer must hold at least Length bytes.
        ''' </summary>
        Public Length As UShort
    End Structure

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_ControlTransfer(ByRef SetupPacket As WINUSB_SETUP_PACKET, <[In](), Out()> ByVal Buffer As Byte(), ByVal BufferLength As Integer, ByRef LengthTransferred As Integer) As Boolean

    End Function

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_ResetPipe(ByVal PipeID As Byte) As Boolean

    End Function

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_AbortPipe(ByVal PipeID As Byte) As Boolean

    End Function


    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_FlushPipe(ByVal PipeID As Byte) As Boolean

    End Function

    ''' <summary>
    ''' Value is passed as a reference to a single byte, so ValueLength should describe a one-byte
    ''' value.
    ''' </summary>
    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_SetPowerPolicy(ByVal PolicyType As Integer, ByVal ValueLength As Integer, ByRef Value As Byte) As Boolean

    End Function

    <DllImport("FSLwinusb", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function usb_GetPowerPolicy(ByVal PolicyType As Integer, ByRef ValueLength As Integer, ByRef Value As Byte) As Boolean

    End Function
End Class
