''' <summary>
''' Checks MasterModbus and its InterframeTimer: the checks that stop a send before the port opens,
''' the limits on its settings, and full exchanges over a pseudo-terminal in RTU and ASCII framing.
''' Connect builds a master the way FormMain does and can record its phase events. The exchanges go
''' to the device that StandInDevice runs, while the corrupt-reply cases open their own
''' pseudo-terminal and answer by hand.
''' </summary>
<TestFixture>
Public Class MasterModbusTests

    <Test>
    Public Sub InterframeTimer_FlagIsSetOnceTheIntervalPassesAndClearedByRestartAndOff()
        Dim timer As New InterframeTimer
        timer.IntervalValue = 100
        ' Before any RestartTimer the stopwatch is not running, so the flag stays False.
        Assert.IsFalse(timer.ElapsedFlag)
        timer.RestartTimer()
        Assert.IsFalse(timer.ElapsedFlag)
        ' Sleeping 200 ms, twice the interval, leaves margin for thread scheduling.
        Threading.Thread.Sleep(200)
        Assert.IsTrue(timer.ElapsedFlag)
        timer.RestartTimer()
        Assert.IsFalse(timer.ElapsedFlag)
        Threading.Thread.Sleep(200)
        ' OffTimer resets the stopwatch, so the flag falls back to False even though more than the
        ' interval has passed.
        timer.OffTimer()
        Assert.IsFalse(timer.ElapsedFlag)
    End Sub

    <Test>
    Public Sub MDBSend_RejectsAMissingOrShortCommandBeforeThePortOpens()
        Dim master As New MasterModbus
        Dim reported As String = Nothing
        AddHandler master.MDBError, Sub(descrizione) reported = descrizione

        ' MDBCommand was never set. The failure sets MDBErrorFlag and MDBErrorType and raises
        ' MDBError with the same text.
        master.MDBSend()
        Assert.IsTrue(master.MDBErrorFlag)
        Assert.AreEqual("MDB Command: Undefined Command", master.MDBErrorType)
        Assert.AreEqual("MDB Command: Undefined Command", reported)

        master.MDBCommand = New Byte() {1, 3, 0, 0, 0}
        ' A five-byte command is refused for its length before the port is opened, so IsOpen stays
        ' False.
        master.MDBSend()
        Assert.AreEqual("MDB Command: Command Lenght Error", reported)
        Assert.IsFalse(master.IsOpen)
    End Sub

    <Test>
    Public Sub Settings_KeepTheirValueOutsideTheirRange()
        Dim master As New MasterModbus
        master.MDBRxTimeout = 1000
        ' 499 and 5001 are each refused and leave 1000 in place. 4 and 101 do the same for the
        ' interframe time.
        master.MDBRxTimeout = 499
        master.MDBRxTimeout = 5001
        Assert.AreEqual(1000, master.MDBRxTimeout)
        master.MDBRxInterframeTime = 20
        master.MDBRxInterframeTime = 4
        master.MDBRxInterframeTime = 101
        Assert.AreEqual(20, master.MDBRxInterframeTime)
    End Sub

    ' MasterModbus as a caller uses it on portName, noting the phase events it raises.
    Private Function Connect(portName As String, ascii As Boolean, Optional phases As List(Of String) = Nothing) As MasterModbus
        Dim master As New MasterModbus With {.PortName = portName, .MDBASCIIMode = ascii}
        If phases IsNot Nothing Then
            AddHandler master.MDB_StartTX, Sub() phases.Add("StartTX")
            AddHandler master.MDB_StopTX, Sub() phases.Add("StopTX")
            AddHandler master.MDB_StartRX, Sub() phases.Add("StartRX")
            AddHandler master.MDB_StopRX, Sub() phases.Add("StopRX")
            AddHandler master.MDBEnd, Sub() phases.Add("End")
        End If
        Return master
    End Function

    ''' <summary>
    ''' The RTU reply ends with its CRC F7 44. The ASCII LRC is B2, because 01+03+04+12+34 is 4E hex
    ''' and 100-4E is B2. Addresses 5 and 9 keep the two cases on separate registers of the shared
    ''' device.
    ''' </summary>
    <TestCase(False, 5, "01-03-04-00-00-12-34-F7-44")>
    <TestCase(True, 9, ":01030400001234B2" & vbCrLf)>
    Public Sub MDBSend_WritesARegisterAndReadsItBack(ascii As Boolean, address As Byte, rawReply As String)
        Dim phases As New List(Of String)
        Dim master As MasterModbus = Connect(StandInDevice.PortName, ascii, phases)
        ' Function 06 writes 1234 hex. The device echoes a write request, so MDBReceived equals
        ' the command.
        master.MDBCommand = New Byte() {1, 6, 0, address, &H12, &H34}
        master.MDBSend()
        ' An empty MDBErrorType marks success.
        Assert.AreEqual("", master.MDBErrorType)
        Assert.AreEqual(New Byte() {1, 6, 0, address, &H12, &H34}, master.MDBReceived)

        phases.Clear()
        ' Two registers from address - 1 cover an unwritten register, which reads 0, and the one
        ' just written.
        master.MDBCommand = New Byte() {1, 3, 0, address - 1, 0, 2}
        master.MDBSend()
        Assert.AreEqual({"StartTX", "StopTX", "StartRX", "StopRX", "End"}, phases)
        Assert.AreEqual(New Byte() {1, 3, 4, 0, 0, &H12, &H34}, master.MDBReceived)
        ' MDBReadArray pairs each register number with its value.
        Dim registers = master.MDBReadArray.Cast(Of MasterModbus.Registro_Valore)().Select(Function(r) {r.Register, r.Value})
        Assert.AreEqual({({address - 1, 0}), ({address, &H1234})}, registers)
        ' MDBRawReceived keeps the frame as it arrived, checksum included (and, in ASCII, the
        ' colon and CR LF), while MDBReceived lacks the checksum.
        Dim raw As Byte() = master.MDBRawReceived
        Assert.AreEqual(rawReply, If(ascii, Text.Encoding.ASCII.GetString(raw), BitConverter.ToString(raw)))
    End Sub

    <Test>
    Public Sub MDBSend_KeepsTheModeItStartedWith()
        Dim master As MasterModbus = Connect(StandInDevice.PortName, True)
        ' Switching to RTU once transmission ends must not change how the ASCII reply is read, so
        ' the send still succeeds.
        AddHandler master.MDB_StopTX, Sub() master.MDBASCIIMode = False
        master.MDBCommand = New Byte() {1, 3, 0, 0, 0, 1}
        master.MDBSend()
        Assert.AreEqual("", master.MDBErrorType)
    End Sub

    <Test>
    Public Sub MDBSend_ReportsAnExceptionReplyAndANodeThatDoesNotAnswer()
        Dim master As MasterModbus = Connect(StandInDevice.PortName, False)
        ' Each failure follows a good read, whose reply must not be read after it.
        master.MDBCommand = New Byte() {1, 3, 0, 0, 0, 1}
        master.MDBSend()
        ' The device does not serve function 2B. It answers with exception 1 and the function code
        ' ORed with 80, giving AB.
        master.MDBCommand = New Byte() {1, &H2B, 0, 0, 0, 0}
        master.MDBSend()
        Assert.AreEqual("MDB Receive (RTU Mode): Modbus error 0xAB, Exception Code 0x1", master.MDBErrorType)
        ' MDBReceived is cleared instead of keeping the previous good reply.
        Assert.IsNull(master.MDBReceived)
        master.MDBCommand = New Byte() {1, 3, 0, 0, 0, 1}
        master.MDBSend()
        ' The device answers only node 1, so node 7 gets nothing and the receive timeout expires.
        master.MDBCommand = New Byte() {7, 3, 0, 0, 0, 1}
        master.MDBSend()
        Assert.AreEqual("Timeout", master.MDBErrorType)
        Assert.IsNull(master.MDBReceived)
        Assert.IsNull(master.MDBRawReceived)
    End Sub

    ''' <summary>
    ''' In the RTU reply 00 00 stands where the CRC belongs. In the ASCII reply the last 00 is read
    ''' as the LRC, where 01+03+02+00+07 = 0D calls for F3.
    ''' </summary>
    <TestCase(False, "01 03 02 00 07 00 00", "MDB Receive (RTU Mode): Wrong CRC")>
    <TestCase(True, ":010302000700" & vbCrLf, "MDB Receive (ASCII Mode): Wrong LRC")>
    Public Sub MDBSend_RefusesACorruptReply(ascii As Boolean, reply As String, expectedError As String)
        Dim port As String = Nothing
        Dim device As Integer = ModbusSlave.OpenPty(port)
        Dim replyBytes As Byte() = If(ascii, Text.Encoding.ASCII.GetBytes(reply), reply.Split(" "c).Select(Function(h) Convert.ToByte(h, 16)).ToArray())
        ' Plays a device that answers the request with the corrupt reply, which the stand-in never sends.
        Task.Run(Sub()
                     ' Reading first waits for the request, so the corrupt reply is written only
                     ' after MDBSend has transmitted.
                     ModbusSlave.ReadFile(device, New Byte(255) {}, New IntPtr(256))
                     ModbusSlave.WriteFile(device, replyBytes, New IntPtr(replyBytes.Length))
                 End Sub)
        Dim master As MasterModbus = Connect(port, ascii)
        master.MDBCommand = New Byte() {1, 3, 0, 0, 0, 1}
        master.MDBSend()
        Assert.AreEqual(expectedError, master.MDBErrorType)
    End Sub
End Class
