''' <summary>
''' What SimpleUSB does, tried on the FSLwinusb stand-in of stubs/ and a device file that the tests
''' write. The stand-in is one per process, so these tests run one after another.
''' </summary>
Public Class SimpleUSBTests
    Implements IDisposable

    ''' <summary>
    ''' The device file must start with this GUID, and _USB is set to it so that it connects to that
    ''' device.
    ''' </summary>
    Const DeviceGuid As String = "5f3d2c1a-8b7e-4c6d-9a0b-1c2d3e4f5a6b"
    ''' <summary>
    ''' Each test copies device.txt here. Deleting the file is how a test unplugs the device, and
    ''' copying it back replugs it.
    ''' </summary>
    Dim _DevicePath As String = AppDomain.CurrentDomain.BaseDirectory & "plugged-device.txt"
    ''' <summary>
    ''' The library file that constructing SimpleUSB writes beside the test assembly when it is
    ''' missing.
    ''' </summary>
    Dim _Library As String = AppDomain.CurrentDomain.BaseDirectory & "FSLwinusb.dll"
    ''' <summary>
    ''' xunit creates a new class instance for each test, so each test gets its own component and
    ''' zeroed counters.
    ''' </summary>
    Dim _USB As New SimpleUSB.SimpleUSB With {.GUID = New Guid(DeviceGuid)}
    ''' <summary>
    ''' Incremented by the handlers added in New. Tests wait on these counts instead of on return
    ''' values.
    ''' </summary>
    Dim _Connects, _Disconnects, _Reads, _Exceptions As Integer

    Public Sub New()
        ' Mono starts a Windows Forms timer only on a thread that already has a message queue, and
        ' xunit may run a test on another thread than the one before: pumping once makes that queue.
        Application.DoEvents()
        ' Set before the file exists and before any OpenConnection, so the library finds the
        ' device file from the first poll.
        Environment.SetEnvironmentVariable("FSLWINUSB_DEVICE", _DevicePath)
        File.Copy(AppDomain.CurrentDomain.BaseDirectory & "device.txt", _DevicePath, True)
        AddHandler _USB.onDeviceConnect, Sub() _Connects += 1
        AddHandler _USB.onDeviceDisconnect, Sub() _Disconnects += 1
        AddHandler _USB.onReadComplete, Sub() _Reads += 1
        AddHandler _USB.onExceptionCatch, Sub() _Exceptions += 1
    End Sub

    ''' <summary>
    ''' Runs after each test. CloseConnection's status is ignored, since it is DEVICE_DISCONNECTED
    ''' whenever nothing is open.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _USB.CloseConnection()
        File.Delete(_DevicePath)
    End Sub

    ''' <summary>
    ''' Pumps the message loop, which runs the component's timers, until Condition holds or the
    ''' time passes.
    ''' </summary>
    Private Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Milliseconds As Integer = 5000) As Boolean
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        ' Each pass pumps queued messages and then sleeps 10 ms, so timers fire on this thread.
        While Not Condition() AndAlso Watch.ElapsedMilliseconds < Milliseconds
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        ' Checked once more after the loop, so a condition that became true during the last pump
        ' still counts.
        Return Condition()
    End Function

    Private Sub Connect()
        _USB.OpenConnection()
        ' Fails if no connect event arrives within the default 5000 ms.
        Assert.True(WaitFor(Function() _Connects > 0))
    End Sub

    <Fact>
    Public Sub WritesTheLibraryWhenMissingAndKeepsAnExistingOne()
        ' Constructing the component with the file absent must write it from the embedded
        ' resource.
        File.Delete(_Library)
        Dim Created As New SimpleUSB.SimpleUSB
        Dim Embedded() As Byte = New ResourceManager("SimpleUSB.Resources", GetType(SimpleUSB.SimpleUSB).Assembly).GetObject("FSLwinusb")
        Assert.Equal(Embedded, File.ReadAllBytes(_Library))
        File.Delete(_Library)
        File.WriteAllText(_Library, "kept")
        Created = New SimpleUSB.SimpleUSB
        Dim Kept As String = File.ReadAllText(_Library)
        File.Delete(_Library)
        ' Recreating the library before asserting means a failed assertion still leaves the
        ' library in place for later tests.
        Created = New SimpleUSB.SimpleUSB
        Assert.Equal("kept", Kept)
    End Sub

    <Fact>
    Public Sub ConnectsOnlyToTheDeviceWithItsGuid()
        ' A fresh random GUID matches no device file, so no connect may arrive within a second.
        _USB.GUID = Guid.NewGuid()
        _USB.OpenConnection()
        Assert.False(WaitFor(Function() _Connects > 0, 1000))
        _USB.GUID = New Guid(DeviceGuid)
        Connect()
        Assert.True(_USB.DeviceConnected)
    End Sub

    <Fact>
    Public Sub DeviceGivesTheDescriptorsOfTheDeviceFile()
        ' Another device than stubs/device.txt: a class-specific descriptor stands between the
        ' interface and its endpoints.
        File.WriteAllText(_DevicePath, DeviceGuid & vbLf &
            "12 01 10 02 00 00 00 08 cd ab 02 01 34 12 00 00 00 01" & vbLf &
            "09 02 29 00 01 01 00 a0 fa 09 04 00 00 02 03 00 00 00 09 21 11 01 00 01 22 20 00 07 05 81 03 08 00 05 07 05 02 02 00 02 00" & vbLf)
        Connect()
        Assert.Equal(&HABCD, CInt(_USB.Device.idVendor))
        Assert.Equal(&H102, CInt(_USB.Device.idProduct))
        Dim Interface0 As InterfaceDescriptor = _USB.Device.Configurations(0).Interfaces.Single()
        Assert.Equal(3, CInt(Interface0.bInterfaceClass))
        Dim Endpoints As String = String.Join(" ", Interface0.Endpoints.Select(Function(e) String.Format("{0}{1}:{2}:{3}:{4}",
            e.bEndpointAddress.EndpointNumber, If(e.bEndpointAddress.EndpointDirectionIsOut, "OUT", "IN"), e.bmAttributes.TransferType, e.wMaxPacketSize, e.bInterval)))
        ' Each entry is number, direction, transfer type, wMaxPacketSize and bInterval. The
        ' class-specific descriptor matches neither Case in GetConfigurations, so it adds nothing.
        Assert.Equal("1IN:3:8:5 2OUT:2:512:0", Endpoints)
    End Sub

    <Fact>
    Public Sub UnpluggingDisconnectsAndRepluggingReconnects()
        Connect()
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.StartReadingInterruptEndPoint(1, 4))
        ' Unplugs the device while a background read is running.
        File.Delete(_DevicePath)
        Assert.True(WaitFor(Function() _Disconnects > 0))
        Assert.False(_USB.DeviceConnected)
        ' Unplugging ends the background read: no more failed reads, and it can start again.
        Dim ReadsAtUnplug As Integer = _Reads
        ' The condition is never true, so this only pumps messages for 300 ms.
        WaitFor(Function() False, 300)
        Assert.Equal(ReadsAtUnplug, _Reads)
        File.Copy(AppDomain.CurrentDomain.BaseDirectory & "device.txt", _DevicePath)
        Assert.True(WaitFor(Function() _Connects > 1))
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.StartReadingInterruptEndPoint(1, 4))
        ' Writing to OUT endpoint 2 gives the restarted read on endpoint 1 something to complete
        ' with.
        _USB.WriteData(2, New Byte() {1}, 1)
        Assert.True(WaitFor(Function() _Reads > ReadsAtUnplug))
    End Sub

    <Fact>
    Public Sub CloseFreesTheDeviceAndCancelsAPendingOpen()
        Connect()
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.StartReadingInterruptEndPoint(1, 4))
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.CloseConnection())
        Assert.Equal(1, _Disconnects)
        Assert.False(_USB.DeviceConnected)
        ' A second close reports DEVICE_DISCONNECTED.
        Assert.Equal(STATUS_CODE.DEVICE_DISCONNECTED, _USB.CloseConnection())
        _USB.OpenConnection()
        ' A close straight after OpenConnection also reports DEVICE_DISCONNECTED, yet it must
        ' cancel the pending open so that no connect or read follows.
        Assert.Equal(STATUS_CODE.DEVICE_DISCONNECTED, _USB.CloseConnection())
        Assert.False(WaitFor(Function() _Connects > 1 OrElse _Reads > 0, 1000))
    End Sub

    <Fact>
    Public Sub ReadFailsAfterTheTimeOut()
        Connect()
        ' 9 is not an endpoint of the device, so the timeout is refused.
        Assert.Equal(STATUS_CODE.INVALID_ENDPOINT_NUMBER, _USB.SetTimeOut(9, 300))
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.SetTimeOut(3, 300))
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        ' Nothing was written, so the read waits out the 300 ms and fails. The upper bound leaves
        ' room for slow timers.
        Assert.Equal(STATUS_CODE.READ_ERROR, _USB.ReadBulkEndpoint(3, New Byte(7) {}, 8))
        Assert.InRange(Watch.ElapsedMilliseconds, 250, 3000)
    End Sub

    <Fact>
    Public Sub WriteDataReachesTheDeviceOnlyThroughAnOutEndpoint()
        Connect()
        Dim Data() As Byte = {1, 2, 3}
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.WriteData(2, Data, 3))
        Dim InBuffer(4) As Byte
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.ReadBulkEndpoint(3, InBuffer, 5))
        ' The bytes written to endpoint 2 come back on endpoint 3. The last two buffer bytes stay
        ' zero.
        Assert.Equal(New Byte() {1, 2, 3, 0, 0}, InBuffer)
        ' Endpoint 1 is IN, and 7 does not exist.
        Assert.Equal(STATUS_CODE.INVALID_ENDPOINT_DIRECTION, _USB.WriteData(1, Data, 3))
        Assert.Equal(STATUS_CODE.INVALID_ENDPOINT_NUMBER, _USB.WriteData(7, Data, 3))
    End Sub

    <Fact>
    Public Sub BulkReadOfAnEmptyPacketOrAnOutEndpoint()
        Connect()
        ' A zero-length write succeeds, and the read that follows gets NO_DATA rather than an
        ' error.
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.WriteData(2, New Byte() {}, 0))
        Assert.Equal(STATUS_CODE.NO_DATA, _USB.ReadBulkEndpoint(3, New Byte(7) {}, 8))
        Assert.Equal(STATUS_CODE.INVALID_ENDPOINT_DIRECTION, _USB.ReadBulkEndpoint(2, New Byte(7) {}, 8))
    End Sub

    <Fact>
    Public Sub BackgroundReadCopiesTheLastData()
        ' Refused before any connection.
        Assert.Equal(STATUS_CODE.DEVICE_DISCONNECTED, _USB.StartReadingInterruptEndPoint(1, 4))
        Connect()
        Assert.Equal(STATUS_CODE.INVALID_ENDPOINT_DIRECTION, _USB.StartReadingInterruptEndPoint(2, 4))
        Assert.Equal(STATUS_CODE.INVALID_ENDPOINT_NUMBER, _USB.StartReadingInterruptEndPoint(9, 4))
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.StartReadingInterruptEndPoint(1, 4))
        ' Only one background read may run at a time.
        Assert.Equal(STATUS_CODE.ANOTHER_EP_IS_BEING_READ, _USB.StartReadingInterruptEndPoint(3, 8))
        _USB.WriteData(2, New Byte() {5, 6, 7, 8}, 4)
        Assert.True(WaitFor(Function() _Reads > 0))
        Dim InBuffer(4) As Byte
        ' Asking for 5 bytes from a read started with 4 gives BUFFER_TO_SMALL. Asking for 4 copies
        ' them and leaves the fifth byte zero.
        Assert.Equal(STATUS_CODE.BUFFER_TO_SMALL, _USB.ReadInterruptEndpoint(InBuffer, 5))
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.ReadInterruptEndpoint(InBuffer, 4))
        Assert.Equal(New Byte() {5, 6, 7, 8, 0}, InBuffer)
    End Sub

    <Fact>
    Public Sub StopReadingEndsTheBackgroundRead()
        Connect()
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.StartReadingInterruptEndPoint(1, 4))
        WaitFor(Function() False, 300)
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.StopReadingInterruptEndpoint())
        _USB.WriteData(2, New Byte() {9}, 1)
        WaitFor(Function() False, 300)
        ' After the stop, the write must produce no read event.
        Assert.Equal(0, _Reads)
        ' No background read is left to take the data.
        _USB.SetTimeOut(3, 500)
        ' The byte written after the stop is still waiting on endpoint 3 for a bulk read.
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.ReadBulkEndpoint(3, New Byte(0) {}, 1))
        ' A read starts again at once, before the stopped one has completed.
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.StartReadingInterruptEndPoint(1, 4))
        WaitFor(Function() False, 300)
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.StopReadingInterruptEndpoint())
        ' Restarting straight after a stop must succeed.
        Assert.Equal(STATUS_CODE.SUCCESS, _USB.StartReadingInterruptEndPoint(1, 4))
    End Sub

    ''' <summary>
    ''' Mono keeps a library that failed to load failed for the whole process, so the README's
    ''' test command runs this test alone in a process of its own.
    ''' </summary>
    <Fact, Trait("Process", "Own")>
    Public Sub AnExceptionWhileConnectingIsReported()
        File.Delete(_Library)
        ' A file that is not a library makes connecting throw, which must surface as
        ' onExceptionCatch.
        File.WriteAllText(_Library, "not a library")
        _USB.OpenConnection()
        Dim Reported As Boolean = WaitFor(Function() _Exceptions > 0)
        ' Deleted before asserting, so that later tests get a freshly written library even if an
        ' assertion fails.
        File.Delete(_Library)
        Assert.True(Reported)
        Assert.Contains("FSLwinusb", _USB.LastErrorString)
    End Sub
End Class
