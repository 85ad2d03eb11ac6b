''' <summary>
''' Sends one raw Modbus request typed as hex and shows the reply. Load fills the table list from
''' the register maps that Prepara_Registri reads. ButtonSend_Click parses the typed bytes and hands
''' them to MasterModbus1. The MasterModbus1 event handlers switch the TX, RX and error LEDs and
''' write the received bytes and any read registers into TextRisultato.
''' </summary>
Public Class FormMain

    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Pannello_Comandi = PanelComandi
        ' The LEDs start in their off colours. The MDB_Start and MDB_Stop handlers below light
        ' them only while a phase of an exchange is running.
        LedTX.BackColor = LedColor_TX_Off
        LedRX.BackColor = LedColor_RX_Off
        LedERR.BackColor = LedColor_ERR_Off

        ' The register maps are the InputOutputDir folder beside the program.
        ValidFolder = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, InputOutputDir)
        ' A successful load fills TabellaRegistri, PRODOTTO, MODELLO and VERSIONE. A header of
        ' 1234, MB100, 1.0 gives the caption "BY1234 MB100 1.0".
        If Prepara_Registri(ValidFolder) Then
            Text = "BY" & PRODOTTO & " " & MODELLO & " " & VERSIONE
            For Each tabella As TabellaRegMDB In TabellaRegistri
                ' If(..., 0) counts a table whose Registri is Nothing as 0 registers instead of
                ' throwing.
                ListTabelle.Items.Add(tabella.Titolo & " (" & If(tabella.Registri?.Length, 0) & " registers)")
            Next
            ' Assumes that a successful load left at least one table.
            TextPorta.Text = TabellaRegistri(0).PrefPortName
        Else
            ' Prepara_Registri has already shown why.
            ListTabelle.Items.Add("No register table loaded from " & ValidFolder)
        End If
    End Sub

    Private Sub ButtonSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonSend.Click
        ' RemoveEmptyEntries lets bytes be separated by several spaces, so "01  03" gives two
        ' parts.
        Dim parti() As String = TextComando.Text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' With no parts this declares comando(-1), an empty array.
        Dim comando(parti.Length - 1) As Byte
        For i As Integer = 0 To parti.Length - 1
            ' Each part is read as hex without a prefix: "FF" gives 255, while "100" or "G1" fail
            ' and stop the send before the port is touched.
            If Not Byte.TryParse(parti(i), Globalization.NumberStyles.HexNumber, Nothing, comando(i)) Then
                TextRisultato.Text = "The command must be hex bytes with spaces, such as 01 03 00 00 00 02."
                Exit Sub
            End If
        Next
        ' Port, command and mode are set again on every click, so edits to the boxes take effect
        ' on the next send.
        MasterModbus1.PortName = TextPorta.Text
        ' An empty box sends no command: MDBSend reports it.
        MasterModbus1.MDBCommand = If(parti.Length = 0, Nothing, comando)
        MasterModbus1.MDBASCIIMode = CheckASCII.Checked
        ' MDBSend reports its outcome through events: MDBEnd after a reply, or MDBError with a
        ' description, as for a missing command.
        MasterModbus1.MDBSend()
    End Sub

    Private Sub MasterModbus1_MDBEnd() Handles MasterModbus1.MDBEnd
        ' A good reply turns off the error LED left on by an earlier failure.
        LedERR.BackColor = LedColor_ERR_Off
        Dim risultato As String = "Received: " & String.Join(" ", MasterModbus1.MDBReceived.Cast(Of Byte).Select(Function(b) b.ToString("X2")))
        ' MDBReadArray is Nothing but after a 03 or 04 read.
        If MasterModbus1.MDBReadArray IsNot Nothing Then
            For Each registro As MasterModbus.Registro_Valore In MasterModbus1.MDBReadArray
                ' Width 2 pads to 16 binary digits, so register 0 holding 0 shows "0 = 0
                ' (0000000000000000)".
                risultato &= vbCrLf & registro.Register & " = " & registro.Value & " (" & DecToBinString(registro.Value, 2) & ")"
            Next
        End If
        TextRisultato.Text = risultato
    End Sub

    Private Sub MasterModbus1_MDBError(ByVal Descrizione As String) Handles MasterModbus1.MDBError
        LedERR.BackColor = LedColor_ERR_On
        TextRisultato.Text = "Error: " & Descrizione
    End Sub

    ''' <summary>
    ''' The phases are raised in the order StartTX, StopTX, StartRX, StopRX, then End.
    ''' </summary>
    Private Sub MasterModbus1_MDB_StartTX() Handles MasterModbus1.MDB_StartTX
        LedTX.BackColor = LedColor_TX_On
    End Sub

    Private Sub MasterModbus1_MDB_StopTX() Handles MasterModbus1.MDB_StopTX
        LedTX.BackColor = LedColor_TX_Off
    End Sub

    Private Sub MasterModbus1_MDB_StartRX() Handles MasterModbus1.MDB_StartRX
        LedRX.BackColor = LedColor_RX_On
    End Sub

    Private Sub MasterModbus1_MDB_StopRX() Handles MasterModbus1.MDB_StopRX
        LedRX.BackColor = LedColor_RX_Off
    End Sub
End Class
