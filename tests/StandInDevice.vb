' Starts the stand-in device (stubs/ModbusSlave) once for all the tests; PortName is its pseudo-terminal.
<SetUpFixture>
Public Class StandInDevice
    Private Shared device As Process
    Public Shared Property PortName As String

    <OneTimeSetUp>
    Public Sub Start()
        Dim slave As String = IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "ModbusSlave.exe")
        device = Process.Start(New ProcessStartInfo("mono", """" & slave & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        PortName = device.StandardOutput.ReadLine()
    End Sub

    <OneTimeTearDown>
    Public Sub [Stop]()
        device.Kill()
    End Sub
End Class
