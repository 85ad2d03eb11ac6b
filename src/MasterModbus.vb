' Turns a SerialPort into a Modbus master that sends one request and waits for its reply. The
' caller puts a binary request (address, function, data, without checksum) in MDBCommand, picks
' ASCII or RTU framing and the receive timings, and calls MDBSend. MDBSend copies those settings
' into the _Int* fields, frames the request with an LRC or CRC, and writes it. It then polls the
' port until the receive deadline passes or the interframe timer flag is set after the first byte.
' The reply goes through the matching To_MDBRx function, which reports problems through the shared
' _IntErrorType field, and for functions 3 and 4 it is unpacked into register/value pairs that the
' read-only properties expose.
Imports System.IO.Ports
Imports System.ComponentModel


Public Class MasterModbus
    Inherits SerialPort


#Region "Properties"
    ''' <summary>
    ''' The _Int* fields are working copies filled at the start of MDBSend; because DoEvents lets
    ''' other code run during the exchange, later changes to the public properties only take effect
    ''' on the next call.
    ''' </summary>
    Private _IntASCIIMode As Boolean = False
    ''' <summary>
    ''' Set by ME_DataReceived and reset before every receive phase; MDBSend reads it to tell a
    ''' reply that arrived from a plain timeout.
    ''' </summary>
    Private F_AvvenutaRX As Boolean = False
    Private _IntErrorFlag As Boolean = False
    ''' <summary>
    ''' Also written by both To_MDBRx functions, which set it to an empty string on success; MDBSend
    ''' treats any non-empty text after conversion as a failed reply.
    ''' </summary>
    Private _IntErrorType As String = ""
    Private _IntMatriceComando As Byte()
    Private _IntMatriceRisposta As Byte()
    Private _IntMDBRxTimeout As Integer
    Private _IntMDBRxInterframeTime As Integer
    Private _IntMatriceRegistri As Registro_Valore() = Nothing
    ''' <summary>
    ''' Pairs a register address with its 16-bit value, as decoded from a function 3 or 4 reply.
    ''' </summary>
    Public Structure Registro_Valore
        Public Property Register As Integer
        Public Property Value As Integer
    End Structure
    Private tm As New InterframeTimer

    ' Elementi "Browsable"
    Private _Busy As Boolean = False
    Private _ErrorFlag As Boolean = False
    Private _ErrorType As String = ""
    Private _MatriceComando As Byte() = Nothing
    Private _MatriceRisposta As Byte() = Nothing
    Private _MatriceRegistri As Registro_Valore() = Nothing
    ''' <summary>
    ''' Raw reply bytes as they came off the wire, framing and checksum included; unlike the decoded
    ''' arrays, it is not cleared when validation fails.
    ''' </summary>
    Private _MatriceRx As Byte() = Nothing
    ''' <summary>
    ''' These defaults lie inside the ranges that the MDBRxTimeout and MDBRxInterframeTime setters
    ''' accept.
    ''' </summary>
    Private _MDBRxTimeout As Integer = 500
    Private _MDBRxInterframeTime As Integer = 50
    Private _ASCIIMode As Boolean = False

#End Region

#Region "Events"
    ''' <summary>
    ''' MDBSend finishes by raising MDBEnd after a valid reply, or MDBError with the error text
    ''' otherwise; the other four mark the transmit and receive phases.
    ''' </summary>
    Public Event MDBError(ByVal Descrizione As String)
    Public Event MDBEnd()
    Public Event MDB_StartTX()
    Public Event MDB_StopTX()
    Public Event MDB_StartRX()
    Public Event MDB_StopRX()

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Defaults give COM1 at 19200 baud, 8 data bits, even parity, one stop bit, no handshake.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Set of default values
        PortName = "COM1"
        Handshake = Handshake.None
        BaudRate = 19200
        Parity = Parity.Even
        DataBits = 8
        StopBits = StopBits.One
        RtsEnable = True
        DtrEnable = True

        ReadTimeout = -1
        ReadBufferSize = 4096
        WriteTimeout = -1
        WriteBufferSize = 2048
        DiscardNull = False
        ReceivedBytesThreshold = 1
    End Sub

#End Region

#Region "Functions and Subroutines"
    ''' <summary>
    ''' Runs one exchange on the calling thread and blocks it until a reply is judged or the timeout
    ''' passes, pumping messages with DoEvents meanwhile. _Busy reads true for the whole call, and
    ''' the result is left in the flag, error text and array properties.
    ''' </summary>
    Public Sub MDBSend()
        Dim Funzione As Byte
        Dim RegistroIniziale As Integer
        Dim NumRecByte As Integer
        Dim F_AvvioRX As Boolean

        _Busy = True
        _IntASCIIMode = _ASCIIMode
        _IntMDBRxTimeout = _MDBRxTimeout
        _IntMDBRxInterframeTime = _MDBRxInterframeTime
        _IntMatriceComando = _MatriceComando
        ' The error flag starts true and is only cleared once a reply passes conversion, so every
        ' early jump to FineProcesso reports a failure.
        _IntErrorFlag = True
        _IntErrorType = "Undefined Error"

        Try
            ' A request needs at least address, function, and four data bytes.
            If _IntMatriceComando Is Nothing Then
                _IntErrorType = "MDB Command: Undefined Command"
                GoTo FineProcesso
            ElseIf _IntMatriceComando.Count < 6 Then
                _IntErrorType = "MDB Command: Command Lenght Error"
                GoTo FineProcesso
            Else
                ' Valori variabili per il comando 3 o 4 (lettura)
                Funzione = _IntMatriceComando(1)
                ' For the read functions the start register is kept so each decoded value can be
                ' labelled with its address.
                If Funzione = 3 Or Funzione = 4 Then
                    ' Big-endian start address, e.g. bytes 0x00 and 0x6B give 107.
                    RegistroIniziale = (_IntMatriceComando(2) * 256) + _IntMatriceComando(3)
                End If
            End If

            ' Generazione del comando CRC o LRC e conversione in ASCII
            If _IntASCIIMode Then
                ' Both framers return a new byte array, so the array the caller put in MDBCommand
                ' is left as it was.
                _IntMatriceComando = Me.To_MDBTx_ASCII(_IntMatriceComando)
            Else
                _IntMatriceComando = Me.To_MDBTx_RTU(_IntMatriceComando)
            End If

            If Not IsOpen Then Open()
            RaiseEvent MDB_StartTX()
            ' DoEvents processes pending window messages so UI changes made by MDB_StartTX
            ' handlers can show before the busy wait.
            My.Application.DoEvents()

            ' Attendi un po'!
            Dim sw As Stopwatch = Stopwatch.StartNew
            ' Spins the CPU for about 20 ms before sending; Elapsed.Milliseconds is only the
            ' millisecond part of the elapsed time, which is enough for a wait under one second.
            While sw.Elapsed.Milliseconds < 20
            End While

            ' Dropping stale input means BytesToRead later counts only bytes that follow this
            ' request.
            DiscardInBuffer()
            Write(_IntMatriceComando, 0, _IntMatriceComando.Length)

            RaiseEvent MDB_StopTX()
            My.Application.DoEvents()

            NumRecByte = 0
            _IntErrorFlag = True
            ' If no byte ever arrives, this text is what the caller finally sees.
            _IntErrorType = "Timeout"

            ' Ricezione dati su porta seriale
            F_AvvenutaRX = False
            ' Clearing the previous reply and raw frame keeps data from an earlier exchange from
            ' showing after a failed one.
            _IntMatriceRisposta = Nothing
            _MatriceRx = Nothing
            tm.OffTimer()

            ' With the default 500 ms, the loop below gives up about half a second after this
            ' point, even in the middle of a frame.
            Dim endTime As DateTime = Now().AddMilliseconds(_IntMDBRxTimeout)
            F_AvvioRX = False

            ' Aspetta che la ricezione termini o sia passato il timeout
            While Not tm.ElapsedFlag And Now() < endTime
                My.Application.DoEvents()
                ' If an event handler closed the port during DoEvents, the call ends with the
                ' Timeout error still set.
                If Not IsOpen Then GoTo FineProcesso
                ' Mono never raises DataReceived, so more buffered bytes than at the last look count as
                ' an arrival here, through the handler that the event calls on Windows.
                If BytesToRead > NumRecByte Then NumRecByte = BytesToRead : ME_DataReceived(Me, Nothing)
                ' F_AvvioRX makes sure the StartRX event and the interval setup happen once per
                ' exchange.
                If F_AvvenutaRX And F_AvvioRX = False Then
                    RaiseEvent MDB_StartRX()
                    ' The interframe interval comes from the copy taken at the start, e.g. 50 ms.
                    tm.IntervalValue = _IntMDBRxInterframeTime
                    tm.RestartTimer()
                    F_AvvioRX = True
                End If
            End While

            ' Nothing arrived, so nothing is read and the Timeout error stays in place.
            If Not F_AvvenutaRX Then
                ' Timeout!
            Else
                RaiseEvent MDB_StopRX()
                My.Application.DoEvents()

                ' Everything buffered at this moment is taken as the reply; bytes that arrive
                ' later stay in the driver buffer.
                NumRecByte = BytesToRead
                ' If the flag was set but no bytes are buffered, the error flag stays true and the
                ' call ends with the Timeout text.
                If NumRecByte > 0 Then
                    ' Lettura dei byte ricevuti
                    ReDim _IntMatriceRisposta(0 To NumRecByte - 1)
                    For k = 0 To NumRecByte - 1
                        _IntMatriceRisposta(k) = CByte(ReadByte())
                    Next

                    ' The raw copy is kept before decoding replaces _IntMatriceRisposta.
                    _MatriceRx = _IntMatriceRisposta

                    If _IntASCIIMode Then
                        _IntMatriceRisposta = Me.To_MDBRx_ASCII_Bin(_IntMatriceRisposta)
                        ' Conversion failures keep the error flag true and skip the register
                        ' unpacking.
                        If _IntErrorType <> "" Then GoTo FineProcesso
                    Else
                        _IntMatriceRisposta = Me.To_MDBRx_RTU_Bin(_IntMatriceRisposta)
                        If _IntErrorType <> "" Then GoTo FineProcesso
                    End If

                    ' Only a reply that passed conversion gets here, which clears the error.
                    _IntErrorFlag = False
                    _IntErrorType = ""
                End If

                _MatriceRisposta = _IntMatriceRisposta

                ' Conversione matrice se comando 03 o 04
                If (Funzione = 3 Or Funzione = 4) And Not _IntMatriceRisposta Is Nothing Then
                    ' Calcolo lunghezza array
                    ReDim _IntMatriceRegistri(_IntMatriceRisposta(2) / 2 - 1)
                    ' Byte count over two gives the number of registers, e.g. a count of 4 gives
                    ' entries 0 and 1 for registers Start and Start+1.
                    Dim j As Double
                    For j = 0 To (_IntMatriceRisposta(2) / 2) - 1
                        _IntMatriceRegistri(j).Register = RegistroIniziale + j
                        ' Each register is two bytes, high byte first, after the address, function
                        ' and count bytes, e.g. 0x01 and 0x2C give 300.
                        _IntMatriceRegistri(j).Value = (_IntMatriceRisposta(j * 2 + 3) * 256) + _IntMatriceRisposta(j * 2 + 4)
                    Next
                    _MatriceRegistri = _IntMatriceRegistri
                Else
                    ' Functions other than 3 and 4 leave no register array.
                    _MatriceRegistri = Nothing
                End If
            End If

' Every path, normal or early exit, meets here to close the port and publish the outcome held in
' _IntErrorFlag and _IntErrorType.
FineProcesso:
            If IsOpen Then Close()

            If Not _IntErrorFlag Then ' No Errors
                _ErrorType = ""
                _ErrorFlag = False
                RaiseEvent MDBEnd()
            Else
                ' No reply or register array is exposed after a failed exchange.
                _MatriceRisposta = Nothing
                _MatriceRegistri = Nothing
                _ErrorFlag = True
                _ErrorType = _IntErrorType
                RaiseEvent MDBError(_ErrorType)
            End If
            _Busy = False

        Catch ex As Exception
            ' Any exception, such as the port failing to open, is reported with its message and
            ' clears the result arrays, as an ordinary failure does.
            _IntErrorFlag = True
            _IntErrorType = ex.Message
            _ErrorFlag = True
            _ErrorType = ex.Message
            _MatriceRisposta = Nothing
            _MatriceRegistri = Nothing
            RaiseEvent MDBError(_IntErrorType)
            ' A second failure while closing is ignored, because MDBError has already been raised
            ' for the first one.
            Try
                If IsOpen Then Close()
            Catch ex1 As Exception

            End Try

            My.Application.DoEvents()
            _Busy = False
        End Try
    End Sub

#End Region

#Region "Browsable Elements"

    ' Element Browsable NON DOCUMENTATI
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overloads Property ReadTimeout As Object

    ''' <summary>
    ''' Each declaration redeclares a SerialPort property by name as an Object-typed property that
    ''' the designer grid and IntelliSense do not show.
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overloads Property ReadBufferSize As Object
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overloads Property WriteTimeout As Object

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overloads Property WriteBufferSize As Object

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overloads Property DiscardNull As Object

    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overloads Property ReceivedBytesThreshold As Object

    ' Element Browsable di DUE FLAG: BUSY (busy process), ERROR (errors in process)
    <Browsable(False)> _
    <Description("Get the status of Modbus process. If true, it's busy")> _
    <DefaultValue(GetType(Boolean), "False")> _
    <Category("MDBFlags")> _
    Public ReadOnly Property MDBBusyFlag() As Boolean
        Get
            MDBBusyFlag = _Busy
        End Get
    End Property

    <Description("Get the result of Modbus process. Errors if it's true")> _
    <DefaultValue(GetType(Boolean), "False")> _
    <Category("MDBFlags")> _
    <Browsable(False)> _
    Public ReadOnly Property MDBErrorFlag() As Boolean
        Get
            MDBErrorFlag = _ErrorFlag
        End Get
    End Property

    'Element Browsable di STATO
    <Description("Get the type of error. If the string is empty, there's no errors")> _
    <DefaultValue(GetType(String), "")> _
    <Category("MDBStats")> _
    <Browsable(False)> _
    Public ReadOnly Property MDBErrorType() As String
        Get
            MDBErrorType = _ErrorType
        End Get
    End Property

    'Command Array
    <Category("MDBArrays")> _
    <Description("Get or Set the binary command array (without CRC - autogenerated)")> _
    <DefaultValue(GetType(Array), Nothing)> _
    <Browsable(False)> _
    Public Overridable Property MDBCommand() As Array
        Get
            MDBCommand = _MatriceComando
        End Get
        Set(ByVal value As Array)
            ' The value is stored in a Byte() field, so it must be a byte array laid out as
            ' address, function, then data, with no checksum.
            _MatriceComando = value
        End Set
    End Property

    'Received (valid) Array
    <Description("Get the valid received binary data array (without CRC). It's = Nothing if invalid reception.")> _
    <DefaultValue(GetType(Array), Nothing)> _
    <Category("MDBArrays")> _
    <Browsable(False)> _
    Public ReadOnly Property MDBReceived() As Array
        Get
            ' After a valid reply this is the decoded frame without the ':'/CRLF framing or the
            ' checksum: address, function, then data.
            MDBReceived = _MatriceRisposta
        End Get
    End Property

    'Converted Received Array
    <Description("Get the bi-dimensional binary registers and value array for the valid reading functions 03 or 04. It's = nothing if invalid reception.")> _
    <Category("MDBArrays")> _
    <Browsable(False)> _
    <DefaultValue(GetType(Array), Nothing)> _
    Public ReadOnly Property MDBReadArray() As Array
        Get
            ' Holds Registro_Valore entries, only after a valid function 3 or 4 reply.
            MDBReadArray = _MatriceRegistri
        End Get
    End Property

    'Raw Received Array 
    <Description("Get all data bytes (raws) in the received frame, after the transmission of the command. Type of data is binary in RTU mode and HEXCHAR in ASCII mode.")> _
    <DefaultValue(GetType(Array), Nothing)> _
    <Category("MDBArrays")> _
    <Browsable(False)> _
    Public ReadOnly Property MDBRawReceived() As Array
        Get
            ' Binary bytes in RTU mode and ASCII characters in ASCII mode; it keeps the frame even
            ' when the reply fails validation.
            MDBRawReceived = _MatriceRx
        End Get
    End Property


    'Setup Time-out (ms) for the receiving process
    <Description("Get or Set the timeout time in milliseconds, from 500 to 5000.")> _
    <DefaultValue(GetType(Integer), "500")> _
    <Category("MDBSettings")> _
    <RefreshProperties(RefreshProperties.All)> _
    <Browsable(True)> _
    Public Overridable Property MDBRxTimeout() As Integer
        Get
            Return _MDBRxTimeout
        End Get
        Set(ByVal value As Integer)
            ' Values out of range are ignored, e.g. 6000 leaves the earlier setting in place.
            If value >= 500 And value <= 5000 Then
                _MDBRxTimeout = value
            End If
        End Set
    End Property

    'Setup Inter-frame time (delay time) for the stop of the receiving
    <Description("Get or Set the inter-frame time in milliseconds, from 5 to 100.")> _
    <DefaultValue(GetType(Integer), "50")> _
    <RefreshProperties(RefreshProperties.All)> _
    <Browsable(True)> _
    <Category("MDBSettings")> _
    Public Overridable Property MDBRxInterframeTime() As Integer
        Get
            Return _MDBRxInterframeTime
        End Get
        Set(ByVal value As Integer)
            ' Values out of range are ignored, e.g. 200 keeps the earlier setting.
            If value >= 5 And value <= 100 Then
                _MDBRxInterframeTime = value
            End If
        End Set
    End Property

    'Setup the protocol mode (ASCII or RTU modes)
    <Description("Get or Set the protocol mode, true=ASCII Mode or false=RTU Mode.")> _
    <DefaultValue(GetType(Boolean), "False")> _
    <Category("MDBSettings")> _
    <RefreshProperties(RefreshProperties.All)> _
    <Browsable(True)> _
    Public Overridable Property MDBASCIIMode() As Boolean
        Get
            Return _ASCIIMode
        End Get
        Set(ByVal value As Boolean)
            _ASCIIMode = value
        End Set
    End Property

#End Region

#Region "Internal Functions and Subroutines"

    ''' <summary>
    ''' Attached to the port's DataReceived event and also called by MDBSend's polling loop with e =
    ''' Nothing; it only marks that bytes arrived and restarts tm.
    ''' </summary>
    Public Sub ME_DataReceived(ByVal sender As Object, _
ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles Me.DataReceived
        F_AvvenutaRX = True
        tm.RestartTimer()
    End Sub

    ''' <summary>
    ''' Appends the Modbus CRC-16: it starts at 0xFFFF and feeds each byte in least significant bit
    ''' first with the reflected polynomial 0xA001. For example, 01 03 00 00 00 01 gets 84 0A.
    ''' </summary>
    Private Function To_MDBTx_RTU(ByVal matrice As Array) As Array
        Dim Polinomio As Integer
        Dim BufferByte As Byte
        Dim Extract As Byte
        ' The result has two more bytes than the input to hold the CRC.
        Dim matrice_ric(matrice.Length - 1 + 2) As Byte

        Polinomio = &HFFFF

        ' The upper bound skips the two CRC slots, so only the request bytes are copied and
        ' hashed.
        For indice = 0 To matrice_ric.Length - 3

            BufferByte = matrice(indice)
            matrice_ric(indice) = CByte(matrice(indice))
            For cont = 1 To 8
                ' Extract is 0, 1 or 2, and it is 1 only when the low bits of the CRC and the data
                ' differ, which is when the polynomial must be applied after the shift.
                Extract = CByte((Polinomio Mod 2) + (BufferByte Mod 2))
                Polinomio = Int(Polinomio / 2)
                BufferByte = CByte(Int(BufferByte / 2))
                If Extract = 1 Then Polinomio = Polinomio Xor &HA001
            Next cont
        Next indice
        ' Modbus sends the CRC low byte first.
        matrice_ric(matrice_ric.Length - 2) = CByte(Polinomio Mod 256)
        matrice_ric(matrice_ric.Length - 1) = CByte(Int(Polinomio / 256))
        Return matrice_ric
    End Function

    ''' <summary>
    ''' Builds an ASCII frame: ':' then two uppercase hex digits per byte, then the LRC and CR LF.
    ''' For 01 03 00 00 00 01 the sum is 5, so the LRC is FB and the frame is ":010300000001FB" plus
    ''' CR LF.
    ''' </summary>
    Private Function To_MDBTx_ASCII(ByVal matrice As Array) As Array
        Dim stringa As String = ":"
        Dim sommaByte As Integer
        Dim coppiaHex As String = ""
        Dim indice As Integer
        Dim matrice_ric As Byte()

        ' Calcolo del LRC dei dati binari
        sommaByte = 0
        For indice = 0 To matrice.Length - 1
            sommaByte = sommaByte + matrice(indice)
            coppiaHex = Hex(matrice(indice))
            ' Padding to two digits keeps every byte at exactly two characters.
            If Len(coppiaHex) = 1 Then coppiaHex = "0" & coppiaHex
            stringa += coppiaHex
        Next indice
        ' The LRC is the two's complement of the byte sum; Hex of a negative Integer gives eight
        ' digits, and Right keeps the low byte.
        sommaByte = -sommaByte
        coppiaHex = Hex(sommaByte)
        If Len(coppiaHex) = 1 Then coppiaHex = "0" & coppiaHex
        coppiaHex = Right(coppiaHex, 2)
        stringa = stringa & coppiaHex & vbCrLf

        ReDim matrice_ric(0 To Len(stringa) - 1)
        For indice = 0 To Len(stringa) - 1
            matrice_ric(indice) = Asc(Mid(stringa, indice + 1, 1))
        Next

        Return matrice_ric
    End Function

    ''' <summary>
    ''' Checks and decodes an ASCII reply. For ":0103020001F9" followed by CR LF, intCTR ends on the
    ''' final '9'. Five pairs decode to 01 03 02 00 01, and their sum of 7 gives the expected LRC
    ''' F9.
    ''' </summary>
    Private Function To_MDBRx_ASCII_Bin(ByVal matrice_ric As Array) As Array
        Dim coppiaHex As String
        Dim valoreByte As Byte
        Dim intCTR As Integer
        Dim contatore As Integer
        Dim indice As Integer
        Dim contLRC As Integer
        Dim stringLRC As String

        Dim matrice_Rx As Byte() = Nothing

        ' Verifica bytes iniziali
        If matrice_ric.Length < 9 Then
            ' Nine characters is the smallest frame this accepts.
            _IntErrorType = "MDB Receive (ASCII Mode): Response too short (" & matrice_ric.Length - 1 & " chars)"
            Return matrice_Rx
        End If

        intCTR = matrice_ric.Length - 1
        ' At least one CR or LF at the end is needed; each one found moves intCTR back so it
        ' points at the last LRC character.
        If matrice_ric(matrice_ric.Length - 1) = 10 Or matrice_ric(matrice_ric.Length - 1) = 13 Then intCTR -= 1
        If matrice_ric(matrice_ric.Length - 2) = 10 Or matrice_ric(matrice_ric.Length - 2) = 13 Then intCTR -= 1
        If intCTR = matrice_ric.Length - 1 Then
            _IntErrorType = "MDB Receive (ASCII Mode): Missing terminator(s) [CR/LF]"
            Return matrice_Rx
        End If
        indice = 0
        If matrice_ric(0) = 58 Then
            indice += 1
        Else
            _IntErrorType = "MDB Receive (ASCII Mode): Missing starting indicator [:]"
            Return matrice_Rx
        End If

        ' The character pairs after ':' include the LRC pair, so the upper bound leaves it out; in
        ' the example, (12 - 1) \ 2 - 1 = 4 gives five data bytes.
        ReDim matrice_Rx(0 To (((intCTR - indice) \ 2) - 1))
        coppiaHex = ""
        stringLRC = ""
        contLRC = 0
        contatore = 0
        For posizione = indice To intCTR - 2 Step 2
            coppiaHex = Chr(CInt(matrice_ric(posizione))) + Chr(CInt(matrice_ric(posizione + 1)))
            ' An invalid digit makes HexToDec return -1, which cannot convert to Byte, so the
            ' resulting exception ends up in MDBSend's Catch block.
            valoreByte = HexToDec(coppiaHex)
            matrice_Rx(contatore) = valoreByte
            contLRC = contLRC + valoreByte
            contatore += 1
        Next posizione

        ' Test sull'utilizzo di modbus error (se byte1 > 128)
        If matrice_Rx(1) > 128 Then
            ' An exception reply carries the function code with its high bit set, followed by the
            ' exception code.
            _IntErrorType = "MDB Receive (ASCII Mode): Modbus error 0x" & Hex(matrice_Rx(1)) & ", Exception Code 0x" & Hex(matrice_Rx(2))
            matrice_Rx = Nothing
            Return matrice_Rx
        End If
        ' Test dei dati ricevuti
        If matrice_Rx(1) = 3 Or matrice_Rx(1) = 4 Then
            ' For read replies the byte count must equal the data bytes that follow, e.g. 2 for 01
            ' 03 02 00 01.
            If matrice_Rx(2) <> matrice_Rx.Length - 3 Then
                _IntErrorType = "MDB Receive (ASCII Mode): Number of received data is wrong " & _
                "[expected " & Hex(matrice_Rx(2)) & ", received " & Hex(matrice_Rx.Length - 3)
                matrice_Rx = Nothing
                Return matrice_Rx
            End If
        End If

        contLRC = -contLRC
        stringLRC = Right(Hex(contLRC), 2)
        ' The two characters just before the terminators are the received LRC, compared as text
        ' with the computed value.
        coppiaHex = Chr(CInt(matrice_ric(intCTR - 1))) + Chr(CInt(matrice_ric(intCTR)))
        If coppiaHex <> stringLRC Then
            matrice_Rx = Nothing
            _IntErrorType = "MDB Receive (ASCII Mode): Wrong LRC"
        Else
            ' An empty error text is what tells MDBSend the reply is valid.
            _IntErrorType = ""
        End If
        Return matrice_Rx
    End Function

    ''' <summary>
    ''' Checks an RTU reply by recomputing the CRC over all but its last two bytes and comparing the
    ''' result with those bytes, low byte first. It returns the reply without the CRC, or Nothing
    ''' with _IntErrorType set.
    ''' </summary>
    Private Function To_MDBRx_RTU_Bin(ByVal matrice_ric As Array) As Array
        Dim Polinomio As Integer
        Dim BufferByte As Byte
        Dim byte_LSB As Byte
        Dim byte_MSB As Byte
        Dim Extract As Byte
        Dim fine_dati_stringa As Integer

        ' Verifica bytes iniziali
        If matrice_ric.Length < 4 Then
            _IntErrorType = "MDB Receive (RTU Mode): Response too short (" & matrice_ric.Length - 1 & " chars)"
            Return Nothing
        End If

        ' Index of the last data byte; for a 7-byte reply 01 03 02 00 01 plus CRC it is 4.
        fine_dati_stringa = matrice_ric.Length - 3
        Dim matrice_Rx(0 To fine_dati_stringa) As Byte


        Polinomio = &HFFFF

        For indice = 0 To fine_dati_stringa

            BufferByte = matrice_ric(indice)
            matrice_Rx(indice) = BufferByte
            For cont = 1 To 8
                Extract = CByte((Polinomio Mod 2) + (BufferByte Mod 2))
                Polinomio = Int(Polinomio / 2)
                BufferByte = CByte(Int(BufferByte / 2))
                If Extract = 1 Then Polinomio = Polinomio Xor &HA001
            Next cont
        Next indice
        ' Test sull'utilizzo di modbus error (se byte1 > 128)
        If matrice_Rx(1) > 128 Then
            _IntErrorType = "MDB Receive (RTU Mode): Modbus error 0x" & Hex(matrice_Rx(1)) & ", Exception Code 0x" & Hex(matrice_Rx(2))
            matrice_Rx = Nothing
            Return matrice_Rx
        End If
        ' Test dei dati ricevuti
        If matrice_Rx(1) = 3 Or matrice_Rx(1) = 4 Then
            ' The byte count must match the data that follows, e.g. 2 for a five-byte 01 03 02 00
            ' 01.
            If matrice_Rx(2) <> matrice_Rx.Length - 3 Then
                _IntErrorType = "MDB Receive (RTU Mode): Number of received data is wrong " & _
                "[expected " & Hex(matrice_Rx(2)) & ", received " & Hex(matrice_Rx.Length - 3)
                matrice_Rx = Nothing
                Return matrice_Rx
            End If
        End If
        byte_LSB = CByte(Polinomio Mod 256)
        byte_MSB = CByte(Int(Polinomio / 256))

        ' A match clears the error text, which MDBSend reads as success.
        If matrice_ric(fine_dati_stringa + 1) = byte_LSB And matrice_ric(fine_dati_stringa + 2) = byte_MSB Then
            _IntErrorType = ""
        Else
            matrice_Rx = Nothing
            _IntErrorType = "MDB Receive (RTU Mode): Wrong CRC"
        End If
        Return matrice_Rx
    End Function

    ''' <summary>
    ''' Reads hex digits right to left, weighting each by a power of 16, e.g. "2C" gives 12 + 2 * 16
    ''' = 44. Only '0'-'9' and uppercase 'A'-'F' are accepted; any other character gives -1.
    ''' </summary>
    Private Function HexToDec(ByVal Stringa As String) As Double
        Dim cifra As String
        Dim posizione As Integer
        Dim valore_letto As Double = 0
        For posizione = 0 To Len(Stringa) - 1
            cifra = Mid(Stringa, Len(Stringa) - posizione, 1)
            If (Asc(cifra) < 48 Or Asc(cifra) > 70) Then
                valore_letto = -1
                Exit For
            ElseIf (Asc(cifra) < 65 And Asc(cifra) > 57) Then
                valore_letto = -1
                Exit For
            ElseIf (Asc(cifra) > 64) Then
                valore_letto += (Asc(cifra) - 55) * 16 ^ posizione
            Else
                valore_letto += (Asc(cifra) - 48) * 16 ^ posizione
            End If
        Next posizione
        Return valore_letto
    End Function

#End Region

End Class
