''' <summary>
''' Checks Prepara_Registri and DecToBinString. Each test gets a fresh temporary folder, writes map
''' files into it with WriteMap, and calls Load. Load runs Prepara_Registri while a WinForms timer
''' closes and counts every form it opens, so warnings can be asserted without a user.
''' </summary>
<TestFixture>
Public Class ModuloComuneTests
    ''' <summary>
    ''' The tests read back the title, PRODOTTO 1234, MODELLO MB100, VERSIONE 1.0, ProgNoprogNoread
    ''' PROG and PrefPortName COM1. The other fields are not checked.
    ''' </summary>
    Private Const Header As String = "Main registers,1234,MB100,1.0,A,PROG,COM1,19200,50"
    ''' <summary>
    ''' Fields read back: Nodo, Indirizzo, AllineamentoBytes, Descrizione, then TipoNumero, Permesso
    ''' and Decimali in the sixth, eighth and ninth places.
    ''' </summary>
    Private Const Register As String = "1,0,BB,Setpoint,SP1,DEC,C,RW,D"
    Private folder As String
    Private boxesShown As Integer

    <SetUp>
    Public Sub MakeFolder()
        folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
    End Sub

    <TearDown>
    Public Sub RemoveFolder()
        IO.Directory.Delete(folder, True)
    End Sub

    Private Sub WriteMap(name As String, ParamArray lines() As String)
        ' The last line also ends with CR LF.
        IO.File.WriteAllText(IO.Path.Combine(folder, name), String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    ' Prepara_Registri as the program calls it; a timer on this thread counts and closes the message boxes it shows.
    Private Function Load() As Boolean
        boxesShown = 0
        ' The timer ticks on this thread's message loop, which a modal message box keeps pumping,
        ' so it can close the box.
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        ' ToList copies OpenForms first, because closing a form
                                        ' changes the collection.
                                        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            box.Close()
                                            boxesShown += 1
                                        Next
                                    End Sub
            closer.Start()
            ' Returning inside Using still disposes the timer, so it stops before the next test.
            Return Prepara_Registri(folder)
        End Using
    End Function

    <Test>
    Public Sub Prepara_Registri_LoadsEveryMapTableOfOneProduct()
        WriteMap("MAP_TABLE_1.txt", Header, Register, "1,2.3,BB,Alarm,AL1,BOL,,RO,N")
        WriteMap("MAP_TABLE_2.txt", Header.Replace("Main", "Other"), Register)
        ' A file not named like MAP_TABLE_n is not loaded, so two tables result.
        WriteMap("notes.txt", "not a map")

        Assert.IsTrue(Load())
        Assert.AreEqual(0, boxesShown)
        Assert.AreEqual(2, NumTabelleReg)
        Assert.AreEqual({"1234", "MB100", "1.0"}, {PRODOTTO, MODELLO, VERSIONE})
        Dim main = TabellaRegistri.Single(Function(t) t.Titolo = "Main registers")
        Assert.AreEqual("PROG", main.ProgNoprogNoread)
        Assert.AreEqual("COM1", main.PrefPortName)
        Assert.AreEqual(2, main.Registri.Length)
        Assert.AreEqual({"1", "0", "BB", "Setpoint", "DEC", "RW", "D"}, {main.Registri(0).Nodo, main.Registri(0).Indirizzo,
                        main.Registri(0).AllineamentoBytes, main.Registri(0).Descrizione, main.Registri(0).TipoNumero,
                        main.Registri(0).Permesso, main.Registri(0).Decimali})
        ' An address of "2.3" gives Indirizzo 2 and NumeroBit 3.
        Assert.AreEqual({"2", "3", "BOL"}, {main.Registri(1).Indirizzo, main.Registri(1).NumeroBit, main.Registri(1).TipoNumero})
    End Sub

    <Test>
    Public Sub Prepara_Registri_WarnsOfAnEmptyDecimalsFieldAndTakesN()
        ' The decimals field is empty: the load still succeeds, with one warning.
        WriteMap("MAP_TABLE_1.txt", Header, "1,4,BB,Level,LV1,DEC,,RO,")
        Assert.IsTrue(Load())
        Assert.AreEqual(1, boxesShown)
        Assert.AreEqual("N", TabellaRegistri(0).Registri(0).Decimali)
    End Sub

    <Test>
    Public Sub Prepara_Registri_RefusesMapsOfAnotherProduct()
        WriteMap("MAP_TABLE_1.txt", Header, Register)
        ' A second product code fails the whole load with one warning, though NumTabelleReg still
        ' counts both files.
        WriteMap("MAP_TABLE_2.txt", Header.Replace("1234", "9999"), Register)
        Assert.IsFalse(Load())
        Assert.AreEqual({2, 1}, {NumTabelleReg, boxesShown})
    End Sub

    <Test>
    Public Sub Prepara_Registri_RefusesAWrongRegisterLine()
        ' Only eight fields, with Decimali missing, are refused.
        WriteMap("MAP_TABLE_1.txt", Header, "1,0,BB,Setpoint,SP1,DEC,C,RW")
        Assert.IsFalse(Load())
        Assert.AreEqual(1, boxesShown)
        ' Node 256 is refused. boxesShown is reset in Load, so the count is 1 again.
        WriteMap("MAP_TABLE_1.txt", Header, Register.Replace("1,0,", "256,0,"))
        Assert.IsFalse(Load())
        Assert.AreEqual(1, boxesShown)
    End Sub

    <Test>
    Public Sub DecToBinString_PadsToTheByteWidthAndTakesTwosComplement()
        ' Width 1 pads to 8 digits, and -1 at width 2 gives 16 ones. 256 at width 1 keeps all 9
        ' digits instead of being cut, and width 0 with value 0 gives "".
        Assert.AreEqual("00000101", DecToBinString(5, 1))
        Assert.AreEqual(New String("1"c, 16), DecToBinString(-1, 2))
        Assert.AreEqual("100000000", DecToBinString(256, 1))
        Assert.AreEqual("", DecToBinString(0, 0))
    End Sub
End Class
