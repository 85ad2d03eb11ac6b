''' <summary>
''' Drives FormMain end to end: it loads the register maps beside the test program, then sends a
''' two-register read through the form to the device that StandInDevice started.
''' </summary>
<TestFixture>
Public Class FormMainTests

    <Test>
    Public Sub FormMain_ListsTheMapTablesAndShowsTheRegistersThatSendReads()
        Using form As New FormMain
            form.Show()
            Assert.AreEqual("BY1234 MB100 1.0", form.Text)
            Assert.AreEqual({"Main registers (4 registers)"}, form.ListTabelle.Items)
            form.TextPorta.Text = StandInDevice.PortName
            form.TextComando.Text = "01 03 00 00 00 02"
            form.ButtonSend.PerformClick()
            ' Registers 0 and 1 are never written by any test, so both read 0.
            Assert.AreEqual({"Received: 01 03 04 00 00 00 00", "0 = 0 (0000000000000000)", "1 = 0 (0000000000000000)"}, form.TextRisultato.Lines)
        End Using
    End Sub
End Class
