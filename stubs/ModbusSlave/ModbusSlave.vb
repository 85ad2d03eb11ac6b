' Stand-in for a Modbus slave device, which these machines do not have. It opens a pseudo-terminal
' pair, prints the slave end's path (the PortName to give MasterModbus) and answers requests on it
' until it is stopped: 03 and 04 read registers of a bank that starts at 0, 06 writes one, in the
' framing that the request came in (RTU or ASCII). Usage: mono ModbusSlave.exe [node, 1 if not given]
Public Module ModbusSlave
    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100
    Private Const NumRegistri As Integer = 100

    Private Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Private Declare Function OpenFile Lib "libc" Alias "open" (ByVal path As String, ByVal flags As Integer) As Integer
    Private Declare Function tcgetattr Lib "libc" (ByVal fd As Integer, ByVal termios As Byte()) As Integer
    Private Declare Sub cfmakeraw Lib "libc" (ByVal termios As Byte())
    Private Declare Function tcsetattr Lib "libc" (ByVal fd As Integer, ByVal azione As Integer, ByVal termios As Byte()) As Integer
    Public Declare Function ReadFile Lib "libc" Alias "read" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    Public Declare Function WriteFile Lib "libc" Alias "write" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr

    Private ReadOnly Registri(NumRegistri - 1) As Integer

    ''' <summary>
    ''' Opens a pseudo-terminal pair in raw mode and holds its slave end open, so that the port being
    ''' closed after every exchange does not hang up the line. Returns the master end.
    ''' </summary>
    Public Function OpenPty(ByRef slavePath As String) As Integer
        Dim master As Integer = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then Throw New IO.IOException("No pseudo-terminal")
        slavePath = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(master))
        Dim slave As Integer = OpenFile(slavePath, O_RDWR Or O_NOCTTY)
        Dim termios(255) As Byte
        tcgetattr(slave, termios)
        cfmakeraw(termios)
        tcsetattr(slave, 0, termios)
        Return master
    End Function

    Sub Main(ByVal args() As String)
        Dim nodo As Byte = If(args.Length > 0, CByte(args(0)), CByte(1))
        Dim slavePath As String = Nothing
        Dim master As Integer = OpenPty(slavePath)
        Console.WriteLine(slavePath)
        Dim buffer(1023) As Byte
        Dim richiesta As New List(Of Byte)
        Do
            Dim letti As Integer = ReadFile(master, buffer, New IntPtr(buffer.Length)).ToInt32()
            If letti <= 0 Then Exit Do
            richiesta.AddRange(buffer.Take(letti))
            ' An ASCII request ends with LF; an RTU request comes in one write.
            If richiesta(0) = Asc(":") And richiesta.Last() <> 10 Then Continue Do
            Dim risposta As Byte() = Rispondi(richiesta.ToArray(), nodo)
            richiesta.Clear()
            If risposta IsNot Nothing Then WriteFile(master, risposta, New IntPtr(risposta.Length))
        Loop
    End Sub

    ''' <summary>
    ''' The answer to a request, framed as the request was; Nothing for another node or for a wrong
    ''' CRC or LRC, as a device gives no answer then.
    ''' </summary>
    Private Function Rispondi(ByVal richiesta As Byte(), ByVal nodo As Byte) As Byte()
        Dim ascii As Boolean = richiesta(0) = Asc(":")
        Dim dati As Byte()
        If ascii Then
            Dim testo As String = Text.Encoding.ASCII.GetString(richiesta).Substring(1).TrimEnd(ChrW(13), ChrW(10))
            Dim frame As Byte() = Enumerable.Range(0, testo.Length \ 2).Select(Function(i) Convert.ToByte(testo.Substring(i * 2, 2), 16)).ToArray()
            dati = frame.Take(frame.Length - 1).ToArray()
            If frame.Length < 2 OrElse Lrc(dati) <> frame.Last() Then Return Nothing
        Else
            If richiesta.Length < 4 Then Return Nothing
            dati = richiesta.Take(richiesta.Length - 2).ToArray()
            If Not Crc(dati).SequenceEqual(richiesta.Skip(dati.Length)) Then Return Nothing
        End If
        If dati(0) <> nodo Then Return Nothing

        Dim risposta As Byte() = Esegui(dati)
        If ascii Then
            Return Text.Encoding.ASCII.GetBytes(":" & String.Concat(risposta.Concat({Lrc(risposta)}).Select(Function(b) b.ToString("X2"))) & vbCrLf)
        End If
        Return risposta.Concat(Crc(risposta)).ToArray()
    End Function

    Private Function Esegui(ByVal dati As Byte()) As Byte()
        Dim indirizzo As Integer = dati(2) * 256 + dati(3)
        Dim valore As Integer = dati(4) * 256 + dati(5)
        Select Case dati(1)
            Case 3, 4
                If indirizzo + valore > NumRegistri Then Return Eccezione(dati, 2)
                Dim risposta As New List(Of Byte) From {dati(0), dati(1), CByte(valore * 2)}
                For Each registro As Integer In Registri.Skip(indirizzo).Take(valore)
                    risposta.Add(CByte(registro \ 256))
                    risposta.Add(CByte(registro Mod 256))
                Next
                Return risposta.ToArray()
            Case 6
                If indirizzo >= NumRegistri Then Return Eccezione(dati, 2)
                Registri(indirizzo) = valore
                Return dati
            Case Else
                Return Eccezione(dati, 1)
        End Select
    End Function

    Private Function Eccezione(ByVal dati As Byte(), ByVal codice As Byte) As Byte()
        Return {dati(0), CByte(dati(1) Or &H80), codice}
    End Function

    ' CRC-16 of Modbus RTU: start FFFF, reflected polynomial A001, low byte sent first.
    Private Function Crc(ByVal dati As Byte()) As Byte()
        Dim valore As Integer = &HFFFF
        For Each b As Byte In dati
            valore = valore Xor b
            For i As Integer = 1 To 8
                valore = If((valore And 1) = 1, (valore >> 1) Xor &HA001, valore >> 1)
            Next
        Next
        Return {CByte(valore And &HFF), CByte(valore >> 8)}
    End Function

    ' LRC of Modbus ASCII: the two's complement of the byte sum, in one byte.
    Private Function Lrc(ByVal dati As Byte()) As Byte
        Return CByte((256 - dati.Sum(Function(b) CInt(b)) Mod 256) Mod 256)
    End Function
End Module
