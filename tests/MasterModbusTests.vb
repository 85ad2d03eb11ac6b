<TestFixture>
Public Class MasterModbusTests

    <Test>
    Public Sub MyTimer1_FlagIsSetOnceTheIntervalPassesAndClearedByRestartAndOff()
        Dim timer As New MyTimer1
        timer.IntervalValue = 20
        Assert.IsFalse(timer.ElapsedFlag)
        timer.RestartTimer()
        Assert.IsFalse(timer.ElapsedFlag)
        Threading.Thread.Sleep(60)
        Assert.IsTrue(timer.ElapsedFlag)
        timer.RestartTimer()
        Assert.IsFalse(timer.ElapsedFlag)
        Threading.Thread.Sleep(60)
        timer.OffTimer()
        Assert.IsFalse(timer.ElapsedFlag)
    End Sub

    <Test>
    Public Sub MDBSend_RejectsAMissingOrShortCommandBeforeThePortOpens()
        Dim master As New MasterModbus
        Dim reported As String = Nothing
        AddHandler master.MDBError, Sub(descrizione) reported = descrizione

        master.MDBSend()
        Assert.IsTrue(master.MDBErrorFlag)
        Assert.AreEqual("MDB Command: Undefined Command", master.MDBErrorType)
        Assert.AreEqual("MDB Command: Undefined Command", reported)

        master.MDBCommand = New Byte() {1, 3, 0, 0, 0}
        master.MDBSend()
        Assert.AreEqual("MDB Command: Command Lenght Error", reported)
        Assert.IsFalse(master.IsOpen)
    End Sub

    <Test>
    Public Sub Settings_KeepTheirValueOutsideTheirRange()
        Dim master As New MasterModbus
        master.MDBRxTimeout = 1000
        master.MDBRxTimeout = 499
        master.MDBRxTimeout = 5001
        Assert.AreEqual(1000, master.MDBRxTimeout)
        master.MDBRxInterframeTime = 20
        master.MDBRxInterframeTime = 4
        master.MDBRxInterframeTime = 101
        Assert.AreEqual(20, master.MDBRxInterframeTime)
    End Sub
End Class
