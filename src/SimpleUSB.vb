Imports System.IO
Imports System.ComponentModel


''' <summary>
''' A component that polls for the device with timers and reads in the background with a
''' BackgroundWorker. Methods report failure through STATUS_CODE values and events rather than
''' exceptions.
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SimpleUSB
    Inherits System.ComponentModel.Component

    Dim _GUID As Guid
    Dim _DeviceConnected As Boolean = False
    Dim _LastErrorString As String = ""
    Dim _MyGUID_USB As USB_Api_class.GUID_APP
    Dim _InBuffer() As Byte
    Dim _ReceivedBytes As Integer = 0
    Dim _CurrentEndpointRead As Byte = 0
    Dim _CurrentReadDataLength As Integer = 0
    ''' <summary>
    ''' The configuration and interface stay 0 in this class, so every endpoint lookup uses the
    ''' first configuration and its first interface.
    ''' </summary>
    Dim _CurrentConfiguration As Byte = 0
    Dim _CurrentInterface As Byte = 0
    Dim _CurrentTimeOut As UInt32 = 0
    ''' <summary>
    ''' Shared by the UI thread and the read loop. While it is True, RunWorkerCompleted keeps
    ''' restarting the read.
    ''' </summary>
    Dim _ContinueReading As Boolean = False
    Dim _DeviceDescriptor As New DeviceDescriptor

    '/******Funciones publicas que nos permiten manejar los eventos***/
    ''' <summary>
    ''' Evento que se dispara si se conecta el dispositivo
    ''' </summary>
    ''' <remarks></remarks>
    Public Event onDeviceConnect()
    ''' <summary>
    ''' Evento que se dispara si se desconecta el dispositivo
    ''' </summary>
    ''' <remarks></remarks>
    Public Event onDeviceDisconnect()
    ''' <summary>
    ''' Evento que se dispara luego de una lectura
    ''' </summary>
    ''' <remarks></remarks>
    Public Event onReadComplete()
    ''' <summary>
    ''' Evento que se dispara en caso de un error inesperado
    ''' </summary>
    ''' <remarks></remarks>
    Public Event onExceptionCatch()

    ''' <summary>
    ''' Guid asociado con el dispositivo
    ''' </summary>
    ''' <value>Valor tipo guid del dispositivo</value>
    ''' <returns>Valor tipo guid</returns>
    ''' <remarks>Debe estar asiciado con alguno de los dispositivos</remarks>
    Public Property GUID() As Guid
        Get
            'Retornamos el valor
            Return Me._GUID
        End Get
        Set(ByVal value As Guid)
            Me._GUID = value
        End Set
    End Property


    ''' <summary>
    ''' Nos informa en cualquier momento si el dispositivo está conectado o no
    ''' </summary>
    ''' <returns>True si ya fue establecida la comunicación, False de lo contrario</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DeviceConnected
        Get
            Return _DeviceConnected
        End Get
    End Property

    ''' <summary>
    ''' Nos permite obtener información del dispositivo
    ''' </summary>
    ''' <returns>DeviceDescriptor</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Device() As DeviceDescriptor
        Get
            Return _DeviceDescriptor
        End Get
    End Property

    ''' <summary>
    ''' Guarda el último mensaje de error generado 
    ''' </summary>
    ''' <value>el mensaje de error en String</value>
    ''' <returns>String con el mensaje de error</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastErrorString() As String
        Get
            Return Me._LastErrorString
        End Get
    End Property

    ''' <summary>
    ''' Abre la conexión con el dispositivo
    ''' Durante un determinado tiempo se verificará si
    ''' el dispositivo conectado está asociado 
    ''' con El GUID declarado anteriormente
    ''' Este modulo debe ser llamado solo cuando
    ''' la propiedad deviceConnected es false
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenConnection()
        'Evitamos abrir el dispositivo si ya está abierto
        If _DeviceConnected = True Then
            ' An existing connection is kept, and the GUID is not reparsed.
            Exit Sub
        End If
        'Convertimos el GUID a bytes
        Dim str As String = Me._GUID.ToString
        ' Guid.ToString gives 32 hex digits with hyphens at offsets 8, 13, 18 and 23, and the
        ' substrings skip them. For 00112233-4455-6677-8899-aabbccddeeff, DataA is 0x00112233,
        ' DataB 0x4455, DataC 0x6677, Data0 0x88 and Data7 0xff. A first group above 7FFFFFFF
        ' converts to a negative Int32 rather than overflowing.
        _MyGUID_USB.DataA = Convert.ToInt32(str.Substring(0, 8), 16)
        _MyGUID_USB.DataB = Convert.ToUInt16(str.Substring(9, 4), 16)
        _MyGUID_USB.DataC = Convert.ToUInt16(str.Substring(14, 4), 16)
        _MyGUID_USB.Data0 = Convert.ToByte(str.Substring(19, 2), 16)
        _MyGUID_USB.Data1 = Convert.ToByte(str.Substring(21, 2), 16)
        _MyGUID_USB.Data2 = Convert.ToByte(str.Substring(24, 2), 16)
        _MyGUID_USB.Data3 = Convert.ToByte(str.Substring(26, 2), 16)
        _MyGUID_USB.Data4 = Convert.ToByte(str.Substring(28, 2), 16)
        _MyGUID_USB.Data5 = Convert.ToByte(str.Substring(30, 2), 16)
        _MyGUID_USB.Data6 = Convert.ToByte(str.Substring(32, 2), 16)
        _MyGUID_USB.Data7 = Convert.ToByte(str.Substring(34, 2), 16)
        ' The connection is made later in TimerInitTick, every 200 ms until it succeeds. This
        ' method returns before that, so callers wait for onDeviceConnect.
        TimerInit.Start()
    End Sub

    ''' <summary>
    ''' Cierra la conexion con el USB.
    ''' En caso de estar alguna lectura activa, esta será LIBERADA INMEDIATAMENTE
    ''' </summary>
    ''' <remarks>Para saber si el proceso tuvo exito, se debe tener el evento de desconexión</remarks>
    Public Function CloseConnection() As STATUS_CODE
        'Detenemos los temporizadores
        TimerInit.Stop()
        ' Both timers stop before the connected check, so calling this while not connected still
        ' cancels a pending OpenConnection and returns DEVICE_DISCONNECTED.
        TimerDeviceIsAlive.Stop()
        'Verificamos que esté abierto
        If _DeviceConnected = False Then
            Return STATUS_CODE.DEVICE_DISCONNECTED
        End If
        Try
            'Abortamos las lecturas que estén activas en ese momento
            If _ContinueReading = True Then
                ' The active read is aborted before the device is freed. If the abort fails, the
                ' method returns with the device still open and DeviceConnected still True.
                If StopReadingInterruptEndpoint() <> STATUS_CODE.SUCCESS Then
                    Return STATUS_CODE.UNABLE_TO_ABORT_TRANSFER
                End If
            End If
            '/******Cierre de la conexión***/
            If USB_Api_class.usb_Free = True Then
                ' The flag is cleared before onDeviceDisconnect so handlers see the closed state.
                _DeviceConnected = False
                RaiseEvent onDeviceDisconnect()
                Return STATUS_CODE.SUCCESS
            Else
                Return STATUS_CODE.UNABLE_TO_CLOSE_CONNECTION
            End If
        Catch ex As Exception
            Return STATUS_CODE.UNABLE_TO_CLOSE_CONNECTION
        End Try
    End Function

    ''' <summary>
    ''' Configura el tiempo de respuesta para una lectura/escritura
    ''' Si no se transmite o se recibe en un tiempo menor al configurado
    ''' se aborta automáticamente la operación
    ''' </summary>
    ''' <param name="EndpointNumber">El número del endpoint ej: 2</param>
    ''' <param name="TimeOut">El tiempo de respuesta en milisegundos</param>
    ''' <returns>STATUS_CODE.SUCCESS si no hubo error, otro código de lo contrario</returns>
    ''' <remarks></remarks>
    Public Function SetTimeOut(ByVal EndpointNumber As Byte, ByVal TimeOut As UInt32) As STATUS_CODE
        'Buscamos el endpoint que se requiere
        Dim i As Integer = SearchEndpoint(EndpointNumber)
        Dim EndpointAddress As Byte = 0
        'Verificamos que lo habia encontrado
        If i = -1 Then
            Return STATUS_CODE.INVALID_ENDPOINT_NUMBER
        End If

        'Obtenemos el dato que nos permite identificar el endpoint que se va a leer
        EndpointAddress = _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(i).bEndpointAddress.bEndpointAddress

        'Enviamos los datos
        If USB_Api_class.usb_SetPipePolicy(EndpointAddress, USB_Api_class.PIPE_TRANSFER_TIMEOUT, 4, TimeOut) = True Then
            Return STATUS_CODE.SUCCESS
        Else
            Return STATUS_CODE.POLICIES_ERROR
        End If

    End Function

    ''' <summary>
    ''' Inicia una lectura constante de un endpoint, haciendo uso del evento 
    ''' onReadComplete, 
    ''' la operación actual será abortada inmediatamente en caso de que uno de los 
    ''' otros métodos de lectura/escritura sea llamado
    ''' </summary>
    ''' <param name="Endpoint">El endpoint que se va a leer</param>
    ''' <param name="DataLength">El numero de bytes a leer</param>
    ''' <remarks>Si no se transmiten el número especificado de bytes en un tiempo determinado
    ''' la operación de leer será abortada automáticamente, para ajustar un valor correcto
    ''' para este tiempo, consultar la referencia de SetTimeOut</remarks>
    Public Function StartReadingInterruptEndPoint(ByVal Endpoint As Byte, ByVal DataLength As Integer) As STATUS_CODE
        'Verificamos que la conexión esté abierta
        If _DeviceConnected = False Then
            Return STATUS_CODE.DEVICE_DISCONNECTED
        End If
        'Verificamos que no haya ninguna operación en progreso
        If _ContinueReading = True Then
            ' Only one background read may run at a time, and StopReadingInterruptEndpoint must
            ' end it before another starts.
            Return STATUS_CODE.ANOTHER_EP_IS_BEING_READ
        End If
        'Configuramos los datos antes de empezar
        Me._CurrentEndpointRead = Endpoint
        Me._CurrentReadDataLength = DataLength
        ' DataLength 64 gives indices 0 to 63. DataLength 0 gives an empty array.
        ReDim _InBuffer(DataLength - 1)
        'Buscamos el endpoint que se requiere
        Dim EpIndex As Integer = SearchEndpoint(_CurrentEndpointRead)
        If EpIndex = -1 Then
            Return STATUS_CODE.INVALID_ENDPOINT_NUMBER
        End If
        Dim DirectionIsOut As Boolean = _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(EpIndex).bEndpointAddress.EndpointDirectionIsOut

        'Verificamos que sea IN
        If DirectionIsOut = False Then
            'Iniciamos el proceso
            _ContinueReading = True
            ' A worker still busy with a stopped read is restarted by RunWorkerCompleted.
            If Me.BackgroundWorkerReadInterrupt.IsBusy = False Then
                Me.BackgroundWorkerReadInterrupt.RunWorkerAsync()
            End If
            Return STATUS_CODE.SUCCESS
        Else
            Me._LastErrorString = "Endpoint direction is out"
            ' The endpoint must be IN, device to host, for the background read.
            Return STATUS_CODE.INVALID_ENDPOINT_DIRECTION
        End If
    End Function

    ''' <summary>
    ''' Para la operación de lectura
    ''' </summary>
    Public Function StopReadingInterruptEndpoint() As STATUS_CODE
        'Verificamos que la conexión esté abierta
        If _DeviceConnected = False Then
            Return STATUS_CODE.DEVICE_DISCONNECTED
        End If

        'Obtenemos el endpoint que se va a cancelar
        Dim EpIndex As Integer = SearchEndpoint(Me._CurrentEndpointRead)
        'Verificamos que lo habia encontrado
        If EpIndex = -1 Then
            Return STATUS_CODE.INVALID_ENDPOINT_NUMBER
        End If

        'Detenemos la lectura
        _ContinueReading = False

        'Obtenemos el dato que nos permite identificar el endpoint que se va a leer
        Dim EndpointAddress As Byte = _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(EpIndex).bEndpointAddress.bEndpointAddress
        If USB_Api_class.usb_AbortPipe(EndpointAddress) = True Then
            ' DoWork never checks CancellationPending. The loop ends because the abort ends the
            ' blocking read and the cleared flag stops the restart.
            Me.BackgroundWorkerReadInterrupt.CancelAsync()
            Return STATUS_CODE.SUCCESS
        Else
            Return STATUS_CODE.UNABLE_TO_ABORT_TRANSFER
        End If

    End Function

    ''' <summary>
    ''' Busca información sobre un endpoint
    ''' </summary>
    ''' <param name="Number">El número del endpoint que se desea buscar</param>
    ''' <returns>-1 si no se encontró el valor, o el indice en el array si fue encontrado</returns>
    Private Function SearchEndpoint(ByVal Number As Byte) As Integer
        Dim i As Byte
        For i = 0 To _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).bNumEndpoints - 1
            ' Only the endpoint number is compared, not the direction bit. When an IN and an OUT
            ' endpoint share a number, the first one listed is returned and the caller's direction
            ' check decides.
            If _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(i).bEndpointAddress.EndpointNumber = Number Then
                Return i
            End If
        Next
        ' Callers turn -1 into INVALID_ENDPOINT_NUMBER.
        Return -1
    End Function

    ''' <summary>
    ''' Envia una trama de datos al dispositivo
    ''' </summary>
    ''' <param name="EndpointNumber">El endpoint que será usado para enviar los datos</param>
    ''' <param name="DataToWrite">Los datos a enviar</param>
    ''' <param name="Size">El tamaño de los datos en bytes</param>
    ''' <returns>STATUS_CODE.SUCCESS si no hubo error, otro código de lo contrario</returns>
    ''' <remarks></remarks>
    Public Function WriteData(ByVal EndpointNumber As Byte, ByVal DataToWrite() As Byte, ByVal Size As Integer) As STATUS_CODE
        Try
            Dim BytesWrite As Integer = 0
            Dim EndpointAddress As Byte = 0

            'Buscamos el endpoint que se requiere
            Dim i As Integer = SearchEndpoint(EndpointNumber)

            'Verificamos que lo habia encontrado
            If i = -1 Then
                Return STATUS_CODE.INVALID_ENDPOINT_NUMBER
            End If

            'Verificamos que realmente sea de envio
            If _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(i).bEndpointAddress.EndpointDirectionIsOut = False Then
                ' Writes are allowed only on OUT endpoints.
                Return STATUS_CODE.INVALID_ENDPOINT_DIRECTION
            End If

            'Obtenemos el dato que nos permite identificar el endpoint que se va a escribir
            EndpointAddress = _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(i).bEndpointAddress.bEndpointAddress

            'Enviamos los datos
            If USB_Api_class.usb_WritePipe(EndpointAddress, DataToWrite, Size, BytesWrite) = True Then
                ' A partial write returns LENGTH_TRANSFER_ERROR even though some bytes may already
                ' have been sent.
                If Size = BytesWrite Then
                    Return STATUS_CODE.SUCCESS
                Else
                    Return STATUS_CODE.LENGTH_TRANSFER_ERROR
                End If
            Else
                Return STATUS_CODE.WRITE_ERROR
            End If
        Catch ex As Exception
            Me._LastErrorString = ex.Message
            RaiseEvent onExceptionCatch()
            Return STATUS_CODE.EXCEPTION_THROWN
        End Try
    End Function

    ''' <summary>
    ''' Copia los datos de una lectura en segundo plano (Interrupt) del dispositivo
    ''' en un buffer, con un tamaño de y un número de endpoint que el programador
    ''' especifique, siempre que la operación StartReadingInterruptEndPoint haya sido llamada
    ''' anteriormente
    ''' </summary>
    ''' <param name="InBuffer">Un array de bytes donde se guardaran los datos de entrada</param>
    ''' <param name="Size">El tamaño de la lectura, siempre se debe llamar con este mismo valor
    ''' que se especificó al usar StartReadInterruptEndPoint</param>
    ''' <returns>STATUS_CODE.SUCCESS o STATUS_CODE.BUFFER_TO_SMALL</returns>
    ''' <remarks>La idea es que se pueda llamar varías veces un método que lea y copie los datos del buffer
    ''' hasta que se obtenga toda la trama de datos esperada, o generando unos que lean periodicamente el mismo
    ''' buffer, evitando así las complicadas instrucciones de lectura, proceso y escritura</remarks>
    Public Function ReadInterruptEndpoint(ByRef InBuffer() As Byte, ByVal Size As Integer) As STATUS_CODE
        Dim i As Integer = 0
        ' Before any read has started, _CurrentReadDataLength is 0, so every positive Size returns
        ' BUFFER_TO_SMALL. Size 0 copies nothing. InBuffer must hold at least Size bytes, or the
        ' uncaught index error propagates.
        If _CurrentReadDataLength < Size Then
            Return STATUS_CODE.BUFFER_TO_SMALL
        End If
        For i = 0 To Size - 1
            InBuffer(i) = _InBuffer(i)
        Next
        Return STATUS_CODE.SUCCESS
    End Function

    ''' <summary>
    ''' Lee los datos de la cola de entrada de datos del dispositivo (Bulk)
    ''' </summary>
    ''' <param name="EndpointNumber">El endpoint del que se van a leer los datos</param>
    ''' <param name="InBuffer">Array de longitud SIZE donde se guardaran los datos leidos</param>
    ''' <param name="Size">El tamaño del array</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadBulkEndpoint(ByVal EndpointNumber As Byte, ByRef InBuffer() As Byte, ByVal Size As Integer) As STATUS_CODE
        Try
            Dim BytesRead As Integer = 0
            Dim EndpointAddress As Byte = 0

            'Buscamos el endpoint que se requiere
            Dim i As Integer = SearchEndpoint(EndpointNumber)

            'Verificamos que lo habia encontrado
            If i = -1 Then
                Return STATUS_CODE.INVALID_ENDPOINT_NUMBER
            End If

            'Verificamos que realmente sea de recepción
            If _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(i).bEndpointAddress.EndpointDirectionIsOut = True Then
                ' Bulk reads are allowed only on IN endpoints.
                Return STATUS_CODE.INVALID_ENDPOINT_DIRECTION
            End If

            'Obtenemos el dato que nos permite identificar el endpoint que se va a leer
            EndpointAddress = _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(i).bEndpointAddress.bEndpointAddress

            'Leemos los datos
            If USB_Api_class.usb_ReadPipe(EndpointAddress, InBuffer, Size, BytesRead) = True Then
                ' The caller gets only a status. The number of bytes actually read is not
                ' returned, so Size is only an upper bound on what InBuffer holds.
                If BytesRead = 0 Then
                    Return STATUS_CODE.NO_DATA
                Else
                    Return STATUS_CODE.SUCCESS
                End If
            Else
                Return STATUS_CODE.READ_ERROR
            End If
        Catch ex As Exception
            Me._LastErrorString = ex.Message
            RaiseEvent onExceptionCatch()
            Return STATUS_CODE.EXCEPTION_THROWN
        End Try
    End Function

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        'Verificamos que el archivo que contiene las propidades de windowsusb
        'Exista, de lo contrario, lo creamos, esto evita eventos 
        '"Module not found" a la hora de compilar con
        '.net versiones diferentes a 4.0
        'Ya que el programador que lo necesite, puede manualmente agregarlo
        'al directorio de su programa petición
        If My.Computer.FileSystem.FileExists(AppDomain.CurrentDomain.BaseDirectory & "FSLwinusb.dll") = False Then
            ' The embedded DLL is written next to the executable only when no file with that name
            ' exists, so an existing copy is never replaced. A failed write throws out of the
            ' constructor.
            File.WriteAllBytes(AppDomain.CurrentDomain.BaseDirectory & "FSLwinusb.dll", My.Resources.FSLwinusb)
        End If

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                CloseConnection()
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Friend WithEvents TimerInit As System.Windows.Forms.Timer
    Friend WithEvents TimerDeviceIsAlive As System.Windows.Forms.Timer
    Friend WithEvents BackgroundWorkerReadInterrupt As System.ComponentModel.BackgroundWorker
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.TimerInit = New System.Windows.Forms.Timer(Me.components)
        Me.TimerDeviceIsAlive = New System.Windows.Forms.Timer(Me.components)
        Me.BackgroundWorkerReadInterrupt = New System.ComponentModel.BackgroundWorker
        '
        'TimerInit
        '
        Me.TimerInit.Interval = 200
        '
        'TimerDeviceIsAlive
        '
        Me.TimerDeviceIsAlive.Interval = 300
        '
        'BackgroundWorkerReadInterrupt
        '
        Me.BackgroundWorkerReadInterrupt.WorkerSupportsCancellation = True

    End Sub

#End Region

    '/*Temporizador que nos permite saber cuando conectaron el dispositivo*/
    Private Sub TimerInitTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerInit.Tick
        Try

            ' This runs on the UI thread through the Windows Forms timer, so a slow open blocks
            ' the form. If GetDeviceDescriptors fails, the timer keeps running and the whole open
            ' is retried on the next tick.
            If USB_Api_class.usb_open_device(Me._MyGUID_USB) = True Then

                'Debemos obtener todas las configuraciones posibles
                'del dispositivo para poder realizar el intercambio de datos
                If _DeviceDescriptor.GetDeviceDescriptors = True Then
                    _DeviceConnected = True
                    Dim i As Byte = 0
                    For i = 0 To _DeviceDescriptor.bNumConfigurations - 1
                        _DeviceDescriptor.Configurations(i) = New ConfigurationDescriptor
                        _DeviceDescriptor.Configurations(i).GetConfigurations()
                    Next
                    ' Polling stops before onDeviceConnect is raised, and the liveness check
                    ' starts only after the handler returns.
                    TimerInit.Stop()
                    RaiseEvent onDeviceConnect()
                    TimerDeviceIsAlive.Start()
                End If

            Else

                Me._DeviceConnected = False

            End If

        Catch ex As Exception
            Me._LastErrorString = ex.Message
            ' Any exception while opening leaves the component disconnected, and the timer keeps
            ' retrying.
            _DeviceConnected = False
            RaiseEvent onExceptionCatch()
        End Try
    End Sub

    '/*Temporizador que nos permite saber si el dispositivo sigue conectado*/
    Private Sub TimerDeviceIsAliveTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerDeviceIsAlive.Tick
        Try
            Dim InBuffer() As Byte
            Dim BufferLength As ULong = 1
            ReDim InBuffer(3)
            '/*Intentamos obtener datos de la verificación*/
            Me._DeviceConnected = USB_Api_class.usb_QueryDeviceInformation(1, BufferLength, InBuffer)
            If _DeviceConnected = False Then
                ' Polling restarts so that replugging the device reconnects it automatically.
                ' onDeviceDisconnect is raised here without calling usb_Free. The background read
                ' ends, and StartReadingInterruptEndPoint starts it again once reconnected.
                _ContinueReading = False
                TimerInit.Start()
                TimerDeviceIsAlive.Stop()
                RaiseEvent onDeviceDisconnect()
            End If
        Catch ex As Exception
            Me._LastErrorString = ex.Message
            _DeviceConnected = False
            RaiseEvent onExceptionCatch()
        End Try
    End Sub


    '/*Eventos del componente BackgroundWorkerReadInterrupt*/
    Private Sub BackgroundWorkerReadInterrupt_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerReadInterrupt.DoWork

        Try
            Dim PipeInfo As USB_Api_class.WINUSB_PIPE_INFORMATION
            Dim BytesRead As Integer = 0
            Dim EpIndex As Integer = SearchEndpoint(_CurrentEndpointRead)

            'Obtenemos la información del canal de lectura, para saber si 
            'el EP está configurado como bulk o interrupt

            'Obtenemos los datos que se necesitan
            PipeInfo.Interval = _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(EpIndex).bInterval
            PipeInfo.MaximumPacketSize = _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(EpIndex).wMaxPacketSize
            PipeInfo.PipeId = _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(EpIndex).bEndpointAddress.bEndpointAddress
            PipeInfo.PipeType = _DeviceDescriptor.Configurations(_CurrentConfiguration).Interfaces(_CurrentInterface).Endpoints(EpIndex).bmAttributes.TransferType

            'Leemos indefinidamente hasta que se detenga con esta operación o se pida otra lectura
            If USB_Api_class.usb_ReadPipe(PipeInfo.PipeId, _InBuffer, Me._CurrentReadDataLength, BytesRead) AndAlso BytesRead > 0 Then
                Me._ReceivedBytes = BytesRead
            End If

        Catch ex As Exception
            Me._LastErrorString = ex.Message
            ' RunWorkerCompleted raises onExceptionCatch, off the worker thread.
            e.Result = ex
        End Try

    End Sub
    '/*Esta función es invocada cuando se termina de ejecutar la funcion BackgroundWorkerReadInterrupt_DoWork*/
    Private Sub BackgroundWorkerReadInterrupt_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerReadInterrupt.RunWorkerCompleted
        If TypeOf e.Result Is Exception Then
            RaiseEvent onExceptionCatch()
        End If
        'Llamamos la función nuevamente siempre que la variable ContinueReading sea True
        '/*Esto es solo si el dispositivo sigue conectado*/
        If _ContinueReading = True Then
            '/*Llamamos el evento de salida de información*/
            RaiseEvent onReadComplete()
            ' Each DoWork does one blocking read and this handler restarts the worker, which forms
            ' the reading loop. onReadComplete is raised after every pass that ends with
            ' _ContinueReading True, including a failed or empty read, so handlers cannot assume
            ' new data.
            BackgroundWorkerReadInterrupt.RunWorkerAsync()
        End If

    End Sub


End Class
