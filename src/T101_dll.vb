Imports System.IO.Ports
Imports System.Text

Public Class T101_dll

    Private Enum MessageType
        Incoming
        Outgoing
        Normal
        Warning
        [Error]
    End Enum

    ' Definimos Modelo USB-T101
    Private USB_T101 As String = "16 00 08 00 06 11 00 35 "

    ' The main control for communicating through the RS-232 port
    Private COMM As New SerialPort
    ' Cabecera Trama Out
    Private Cabecera As String = "16000FFF02"

    Private m_CommPort As String
    Private m_BaudRate As Integer = 115200
    Private m_Parity As Parity = System.IO.Ports.Parity.None
    Private m_StopBits As StopBits = System.IO.Ports.StopBits.One
    Private m_DataBits As Integer = 8
    Private m_Handshake As Handshake = System.IO.Ports.Handshake.None
    Private m_Activity As Boolean

    Private In1, In2, In3, In4, In5, In6, In7, In8 As Boolean

    'Variables Stado Salidas
    Private Out1 As String = "00"
    Private Out2 As String = "00"
    Private Out3 As String = "00"
    Private Out4 As String = "00"
    Private Out5 As String = "00"
    Private Out6 As String = "00"
    Private Out7 As String = "00"
    Private Out8 As String = "00"
    Private BccFinal As String = "0000"

    Dim comBuffer() As Byte
    Dim Conectado As Boolean
    Dim VerificarModelo As Boolean
    Dim ModeloCorrecto As Boolean
    Dim Alternar As Boolean = False
    Dim countLed As Integer = 0

    ''' <summary>
    ''' Properties take Object and convert implicitly on set, so a value that cannot convert throws
    ''' here rather than in Connect.
    ''' </summary>
    Public Property PortName As Object
        Get
            Return m_CommPort
        End Get
        Set(value As Object)
            m_CommPort = value
        End Set
    End Property

    Public Property BaudRate As Object
        Get
            Return m_BaudRate
        End Get
        Set(value As Object)
            m_BaudRate = value
        End Set
    End Property

    Public Property Parity As Object
        Get
            Return m_Parity
        End Get
        Set(value As Object)
            m_Parity = value
        End Set
    End Property

    Public Property StopBits As Object
        Get
            Return m_StopBits
        End Get
        Set(value As Object)
            m_StopBits = value
        End Set
    End Property

    Public Property DataBits As Object
        Get
            Return m_DataBits
        End Get
        Set(value As Object)
            m_DataBits = value
        End Set
    End Property

    Public Property Handshake As Object
        Get
            Return m_Handshake
        End Get
        Set(value As Object)
            m_Handshake = value
        End Set
    End Property

    Public Property Activity As Object
        Get
            Return m_Activity
        End Get
        Set(value As Object)
            m_Activity = value
        End Set
    End Property

    'Función de Conexión con el Rele
    Public Function Connect() As Boolean
        If Not Conectado Then
            Try
                'Configuración del puerto serie y abrir
                COMM.PortName = m_CommPort 'Puerto
                COMM.BaudRate = m_BaudRate 'Velocidad
                COMM.Parity = m_Parity     'Paridad
                COMM.StopBits = m_StopBits  'Bits de Stop
                COMM.DataBits = m_DataBits  'Bits datos
                COMM.Handshake = m_Handshake  'Control de flujo
                COMM.ReadTimeout = 500
                COMM.WriteTimeout = 500
                'Función de recepción de datos por puerto serie
                RemoveHandler Me.COMM.DataReceived, AddressOf DataReceivedHandler
                AddHandler Me.COMM.DataReceived, AddressOf DataReceivedHandler
                ' Conectado is set only after Open and the model request, so an open or send
                ' failure leaves the board reported as disconnected.
                COMM.Open()
                'Se establece conexión
                'Solicita Modelo al Rele
                DataSend("160007FF050121")
                Conectado = COMM.IsOpen
            Catch ex As Exception
                Conectado = False
            End Try
        End If
        Return Conectado
    End Function

    'Función de Desconexión con el Rele
    Public Function Disconnect() As Boolean
        ' Clearing the flag first makes the reads and writes behave as disconnected even if Close
        ' throws.
        Conectado = False
        COMM.Close()
        Return True
    End Function

    'Función de Reseteo con el Rele
    Public Function Reset() As Boolean
        ' The Out fields are cleared as well, so the next output frame does not switch the relays
        ' back on.
        If Conectado = True Then
            Out1 = "00"
            Out2 = "00"
            Out3 = "00"
            Out4 = "00"
            Out5 = "00"
            Out6 = "00"
            Out7 = "00"
            Out8 = "00"
            DataSend("160007FF01011D") 'Apagamos todas las salidas
            Return Conectado
        Else
            Return False
        End If
    End Function

    'Función de Lectura del estado de la entrada 1 del Rele
    Public Function ReadInput_1() As Boolean
        If Conectado = True Then
            Return In1
        Else
            Return False
        End If
    End Function

    'Función de Lectura del estado de la entrada 2 del Rele
    Public Function ReadInput_2() As Boolean
        If Conectado = True Then
            Return In2
        Else
            Return False
        End If
    End Function

    'Función de Lectura del estado de la entrada 3 del Rele
    Public Function ReadInput_3() As Boolean
        If Conectado = True Then
            Return In3
        Else
            Return False
        End If
    End Function

    'Función de Lectura del estado de la entrada 4 del Rele
    Public Function ReadInput_4() As Boolean
        If Conectado = True Then
            Return In4
        Else
            Return False
        End If
    End Function

    'Función de control del estado de la salida 1 del Rele
    Public Function WriteOutput_1(ByRef State As Boolean) As Boolean
        ' This only stores the state; the board receives it with the next output frame of the poll
        ' cycle. The return value is the stored "00"/"01" converted to Boolean, unchanged when
        ' disconnected.
        If Conectado = True Then
            If State = True Then 'Encender Salida 1
                Out1 = "01"
            Else  'Apagar Salida 1
                Out1 = "00"
            End If
        End If
        Return Out1
    End Function

    'Función de control del estado de la salida 2 del Rele
    Public Function WriteOutput_2(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then 'Encender Salida 2
                Out2 = "01"
            Else  'Apagar Salida 2
                Out2 = "00"
            End If
        End If
        Return Out2
    End Function

    'Función de control del estado de la salida 3 del Rele
    Public Function WriteOutput_3(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then 'Encender Salida 3
                Out3 = "01"
            Else  'Apagar Salida 3
                Out3 = "00"
            End If
        End If
        Return Out3
    End Function

    'Función de control del estado de la salida 4 del Rele
    Public Function WriteOutput_4(ByRef State As Boolean) As Boolean
        If Conectado = True Then
            If State = True Then 'Encender Salida 4
                Out4 = "01"
            Else  'Apagar Salida 4
                Out4 = "00"
            End If
        End If
        Return Out4
    End Function

    'Convertir Trama Hexadecimal a Byte para ser enviada por el Puerto USB 
    Private _msg As String
    Private _type As MessageType
    Private Function HexToByte(msg As String) As Byte()
        'Hexadecimal no puede ser impar, de ser así retornamos nada
        If msg.Length Mod 2 <> 0 Then
            Return Nothing
        End If

        'Eliminar espacios en blanco 
        _msg = msg.Replace(" ", "")
        'Crear un Arreglo de Bytes
        Dim comBuffer As Byte() = New Byte(_msg.Length / 2 - 1) {}
        'Convertir desde HEX to Byte
        For i As Integer = 0 To _msg.Length - 1 Step 2
            comBuffer(i / 2) = Convert.ToByte(_msg.Substring(i, 2), 16)
        Next i
        'Retornamos el arreglo 
        Return comBuffer
    End Function

    'Convertir Bytes Recibidos en formato Hexadecimal
    Private Function ByteToHex(comByte As Byte()) As String
        Dim builder As New StringBuilder(comByte.Length * 3)
        For Each data As Byte In comByte
            ' Each byte becomes two uppercase hex digits plus a space, for example 0x6 gives
            ' "06 ".
            builder.Append(Convert.ToString(data, 16).PadLeft(2, "0"c).PadRight(3, " "c))
        Next data
        Return builder.ToString().ToUpper()
    End Function

    'Calcular BCC
    Private Function CalcularBcc(Data As String) As String
        ' Data ends with the two-byte BccFinal placeholder, so the loop sums the header and
        ' outputs only. For example, 16+00+0F+FF+02 = 0x126 with all outputs off gives "126",
        ' which is padded to "0126". With all eight outputs at 01 the sum is 0x12E, so it always
        ' fits in two bytes.
        Dim comBuffer As Byte() = HexToByte(Data)
        Dim Respuesta As Integer
        For index As Integer = 0 To comBuffer.Length - 3
            Respuesta += comBuffer(index)
        Next index
        Dim Bcc As String = Hex(Respuesta)
        If (Bcc.Length Mod 2) = 0 Then

        Else
            Bcc = "0" + Bcc
        End If
        Data = Cabecera + Out1 + Out2 + Out3 + Out4 + Out5 + Out6 + Out7 + Out8 + Bcc
        Return Data
    End Function

    'Envio de datos por Puerto USB  
    Private Sub DataSend(ByRef Data As String)
        Try
            Dim comBuffer() As Byte = HexToByte(Data)
            COMM.Write(comBuffer, 0, comBuffer.Length)
        Catch ex As Exception
            ' A frame that cannot be sent gets no reply, so the poll would stop: close the port,
            ' then report disconnected, so the caller sees it and Connect can open it again.
            COMM.Close()
            Conectado = False
        End Try

    End Sub

    'Recepción de datos por Puerto USB 
    Private Sub DataReceivedHandler(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        Try
            Dim count As Integer = COMM.BytesToRead 'Longitud de la trama 
            ReDim comBuffer(count - 1)
            COMM.Read(comBuffer, 0, count)  'Leer Buffer de Entrada
        Catch ex As Exception
            ' The port failed or closed under the handler (the cable was pulled): close it and
            ' report disconnected instead of ending the program.
            COMM.Close()
            Conectado = False
            Return
        End Try
        ' Each event treats whatever bytes are waiting as one frame; a reply split across two
        ' events is checked as two separate chunks, and anything under 7 bytes is ignored.
        If comBuffer.Length >= 7 Then
            Dim L As Integer = comBuffer.Length - 2 ' Rango para realizar el recorrido 
            Dim index As Integer = 0
            Dim Rx_Bcc As Integer
            Dim val1 As Integer = comBuffer(comBuffer.Length - 1 - 1)
            Dim val2 As Integer = comBuffer(comBuffer.Length - 1)
            ' A frame is accepted when the sum of all bytes but the last two equals the sum of
            ' those two bytes. For example, the model reply 16 00 08 00 06 11 sums to 0x35,
            ' matching 00 + 35.
            Rx_Bcc = val1 + val2
            Dim Bcc As Integer
            While (index < L)
                Bcc = Bcc + comBuffer(index)
                index = index + 1
            End While
            If Rx_Bcc = Bcc Then
                UpdateControls(ByteToHex(comBuffer)) 'Actualiza Display USB de entrada
            Else
            End If
        End If

        ' Each received event sends exactly one frame, alternating between the input request and
        ' the output frame. Polling only continues while the board keeps answering.
        If Alternar = False Then
            Alternar = True
            DataSend("160007FF03011F")
        Else
            Alternar = False
            ActualizaEstadoSalidas()
        End If

        Actividad()

    End Sub

    ' Encargada de Actualizar Estado
    Private Sub UpdateControls(Cadena As String)

        If VerificarModelo = False Then 'Verificar Modelo de Dispositivo 

            ' Only the first accepted frame per instance is compared. Disconnect does not clear
            ' VerificarModelo, so after a mismatch inputs are never updated again.
            VerificarModelo = True
            ' USB_T101 must keep ByteToHex's format: two uppercase digits and a trailing space per
            ' byte.
            If USB_T101 = Cadena Then 'Comparamos Modelo del Dispositivo Rele 
                ModeloCorrecto = True
                'Puerto Conectado
            Else
                ModeloCorrecto = False
                ' MsgBox is modal and runs inside the receive handler, so no further poll frame is
                ' sent until it is dismissed.
                MsgBox("Model error!!!")
            End If
        Else
            If ModeloCorrecto = True Then
                'Condición para determinar entradas
                Dim Display_entrance As String = Hex(comBuffer(4))
                Select Case Display_entrance
                    Case "4" 'Estado de las entradas
                        ActualizaEstadoEntradas(comBuffer)
                    Case "6"
                    Case "8"
                    Case "B"
                    Case "F"
                        'ValorPWM
                    Case "12"
                        'EstadoPwm
                    Case "AA"
                        ' Clave del  dispositivo
                    Case Else
                End Select
            End If
        End If
    End Sub

    'Actualiza Estado Entrada
    Private Sub ActualizaEstadoEntradas(ByVal DataArray As Byte())
        ' Only a 15-byte frame updates the inputs. Bytes 5 to 12 map to inputs 1 to 8, and only a
        ' value of exactly 1 counts as on. Any other length keeps the previous states.
        If DataArray.Length = &HF Then
            If DataArray(5) = 1 Then
                In1 = True
            Else
                In1 = False
            End If
            If DataArray(6) = 1 Then
                In2 = True
            Else
                In2 = False
            End If
            If DataArray(7) = 1 Then
                In3 = True
            Else
                In3 = False
            End If
            If DataArray(8) = 1 Then
                In4 = True
            Else
                In4 = False
            End If
            If DataArray(9) = 1 Then
                In5 = True
            Else
                In5 = False
            End If
            If DataArray(10) = 1 Then
                In6 = True
            Else
                In6 = False
            End If
            If DataArray(11) = 1 Then
                In7 = True
            Else
                In7 = False
            End If
            If DataArray(12) = 1 Then
                In8 = True
            Else
                In8 = False
            End If
        Else
        End If

    End Sub

    'Actualiza Estado Salidas
    Private Sub ActualizaEstadoSalidas() 'Actualizar Estado de las Salidas
        DataSend(CalcularBcc(Cabecera + Out1 + Out2 + Out3 + Out4 + Out5 + Out6 + Out7 + Out8 + BccFinal))
    End Sub

    'Verifica Estado de la Comunicación Serie (Tx-Rx-Error)
    Private Sub Actividad()
        ' Toggles m_Activity once every 18 received events: the count climbs to 10, toggles, then
        ' jumps to 12 in the same call and resets when it reaches 20.
        If countLed < 10 Then
            countLed = countLed + 1
        End If

        If countLed = 10 Then
            If m_Activity = False Then
                m_Activity = True
            Else
                m_Activity = False
            End If
            countLed = countLed + 1
        End If

        If countLed > 10 Then
            countLed = countLed + 1
        End If

        If countLed >= 20 Then
            countLed = 0
        End If
    End Sub

    Dim write As Boolean = True 'Condición para Refrescar estado de Salidas 

End Class
