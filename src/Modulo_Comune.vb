Module Modulo_Comune
    Public Const InputOutputDir As String = "MDBConfig_Resources"
    Public Const SeparatoreFileinput As String = ","

    ''*** Gestione Registri
    Public Structure RegistroMDB
        Dim Nodo As String
        Dim Indirizzo As String
        Dim AllineamentoBytes As String
        Dim Descrizione As String
        Dim IDRegistro As String
        Dim TipoNumero As String
        Dim UnitaMisura As String
        Dim Permesso As String
        Dim Decimali As String
        Dim NumeroBit As String

        ' Dai registri viene generato:
        Dim ValDecRegistro As String
        Dim DisplayValReg As String
    End Structure
    ''' <summary>
    ''' NumeroTabella is the table's index in TabellaRegistri.
    ''' </summary>
    Public Structure TabellaRegMDB
        Dim NumeroTabella As Integer
        Dim Titolo As String
        Dim CodiceProgetto As String
        Dim Modello As String
        Dim Versione As String
        Dim Revisione As String
        Dim ProgNoprogNoread As String

        Dim PrefPortName As String
        Dim PrefPortSpeed As String
        Dim PrefDelay As String

        Dim Registri() As RegistroMDB
    End Structure
    Public NumTabelleReg As Integer = 0
    Public ValidFolder As String
    Public TabellaRegistri() As TabellaRegMDB

    '*** Gestione Comandi MODBUS
    Public Structure ComSettings
        Dim CommPort As String
        Dim Bitrate As String
        Dim InterframeDelay As String
        Dim TimeOut As String
    End Structure
    Public Structure Comando_Modbus
        Dim F_Request As Boolean
        Dim PortSettings As ComSettings
        Dim Nodo As Byte
        Dim Funzione As Byte
        Dim IndirizzoH As Byte
        Dim IndirizzoL As Byte
        Dim DataH As Byte
        Dim DataL As Byte
    End Structure

    '*** Gestione Buffer Modbus
    Public Structure BufferMDB_Rx
        Dim Nodo As Byte
        Dim Funzione As Byte
        Dim BufferMDBRx() As Registro_Valore
        Dim F_RispOK As Boolean
        Dim TipoErrore As String
    End Structure
    Public Structure Registro_Valore
        Dim Registro As Integer
        Dim Valore As Integer
    End Structure

    '*** Controllo GUI Comandi
    'Pannello con controlli comando:
    Public Pannello_Comandi As Panel
    Public F_PROD_OK As Boolean = False
    Public F_MOD_OK As Boolean = False
    Public F_VER_OK As Boolean = False
    Public F_ABILITA_WR As Boolean = False
    '*** Colore led pannello modbus
    Public LedColor_RX_Off As Drawing.Color = Color.DarkGreen
    Public LedColor_RX_On As Drawing.Color = Color.GreenYellow
    Public LedColor_TX_Off As Drawing.Color = Color.Olive
    Public LedColor_TX_On As Drawing.Color = Color.Yellow
    Public LedColor_ERR_Off As Drawing.Color = Color.DarkRed
    Public LedColor_ERR_On As Drawing.Color = Color.Red
    Public PRODOTTO As String = ""
    Public MODELLO As String = ""
    Public VERSIONE As String = ""

    ''' <summary>
    ''' Loads every MAP_TABLE_ text file in folder into TabellaRegistri. Returns True only if at
    ''' least one loads without error and all share product, model and version, which are left in
    ''' PRODOTTO, MODELLO and VERSIONE.
    ''' </summary>
    Function Prepara_Registri(ByVal folder As String) As Boolean

        Dim Output As Boolean = False
        Dim filesin As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Dim fileuscita As String
        Dim nomefile As String
        Dim jj As Integer

        Try
            'Leggo la lista dei file nella directory indicata:
            filesin = My.Computer.FileSystem.GetFiles(folder)
            ' Resetting here makes a repeated call replace the previous tables instead of
            ' appending to them.
            NumTabelleReg = 0
            ReDim TabellaRegistri(0)

            For Each currentFile As String In filesin
                'Ricavo il nome del file:
                nomefile = Mid(currentFile, InStrRev(currentFile, IO.Path.DirectorySeparatorChar) + 1)
                'Verifico se il file é tra le "tabelle registri":
                If UCase(nomefile).StartsWith("MAP_TABLE_") And UCase(currentFile).Contains(".TXT") Then
                    'Deteziono le tabelle registri:
                    ' ASCII decoding turns every byte above 127 into '?', so non-ASCII text in
                    ' descriptions or units does not survive.
                    fileuscita = My.Computer.FileSystem.ReadAllText(currentFile, System.Text.Encoding.ASCII)
                    ' Grows the array so index NumTabelleReg exists. After the increment the array
                    ' length equals NumTabelleReg, which the Count checks below rely on.
                    ReDim Preserve TabellaRegistri(NumTabelleReg)
                    TabellaRegistri(NumTabelleReg) = BuildRegisters(fileuscita, NumTabelleReg)
                    'Verifico se il file contiene errori di codifica (definizione registri):
                    If TabellaRegistri(NumTabelleReg).ProgNoprogNoread = Nothing Then
                        Output = False
                        Exit Function
                    End If
                    NumTabelleReg = NumTabelleReg + 1
                End If
            Next

            'Verifico alcuni check minimi:
            If NumTabelleReg = 0 Then Output = False : Exit Function

            'Verifico coerenza tra file BY prodotto, modello e versione:
            PRODOTTO = TabellaRegistri(0).CodiceProgetto
            MODELLO = TabellaRegistri(0).Modello
            VERSIONE = TabellaRegistri(0).Versione
            ' Every file is compared with file 0. The first mismatch shows a message and returns
            ' False, leaving the tables already loaded in place.
            If (TabellaRegistri.Count > 1) Then
                For jj = 1 To (TabellaRegistri.Count - 1)
                    If Not (TabellaRegistri(jj).CodiceProgetto = PRODOTTO) Then
                        MsgBox("FILES PRODUCT ERROR: File 0 is for BY" & PRODOTTO & "and File " & jj & " is for BY" & TabellaRegistri(jj).CodiceProgetto & ".", MsgBoxStyle.Critical)
                        Exit Function
                    End If

                    If Not (TabellaRegistri(jj).Modello = MODELLO) Then
                        MsgBox("FILES BY" & PRODOTTO & " ERROR: File 0 is for model " & MODELLO & "and File " & jj & " is for model " & TabellaRegistri(jj).Modello & ".", MsgBoxStyle.Critical)
                        Exit Function
                    End If

                    If Not (TabellaRegistri(jj).Versione = VERSIONE) Then
                        MsgBox("FILES BY" & PRODOTTO & " ERROR: File 0 is for version " & VERSIONE & "and File " & jj & " is for version " & TabellaRegistri(jj).Versione & ".", MsgBoxStyle.Critical)
                        Exit Function
                    End If
                Next
            End If

            Output = True

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return Output
    End Function

    Function BuildRegisters(ByVal FileIngresso As String, ByVal NumeroTabella As Integer) As TabellaRegMDB
        Dim Righe() As String
        Dim segmento() As String
        Dim controllodati_file As Boolean
        Dim ii As Integer
        Dim ncontatore As Integer

        Dim TabellaTemp As New TabellaRegMDB

        TabellaTemp.NumeroTabella = NumeroTabella
        'Separo i vari comandi:
        Righe = Split(FileIngresso, vbCrLf)

        'Estrazione primal informazioni dal nome del progetto:
        segmento = Split(Righe(0), SeparatoreFileinput) 'Viene ricavato il contenuto della linea 1.
        'Controllo che la prima riga abbia 9 campi (8 le virgole):
        If Not segmento.Count = 9 Then
            MsgBox("FILE ERROR: line 0, different fields number.", MsgBoxStyle.Critical)
            Exit Function
        Else
            'Leggo le informazioni della linea 0:
            TabellaTemp.Titolo = segmento(0)
            TabellaTemp.CodiceProgetto = segmento(1)
            TabellaTemp.Modello = segmento(2)
            TabellaTemp.Versione = segmento(3)
            TabellaTemp.Revisione = segmento(4)
            TabellaTemp.ProgNoprogNoread = UCase(segmento(5).Trim) 'Il campo 5 identifica se il file è utilizzabile in programmazione o solo per compatibilitá.
            TabellaTemp.PrefPortName = UCase(segmento(6).Trim)
            TabellaTemp.PrefPortSpeed = UCase(segmento(7).Trim)
            TabellaTemp.PrefDelay = UCase(segmento(8).Trim)
            'Controllo il campo obbligatorio programmazione/solo lettura:
            If String.IsNullOrEmpty(TabellaTemp.ProgNoprogNoread) Then
                MsgBox("FILE ERROR: line 0, permission key not found in field 5.", MsgBoxStyle.Critical)
                Exit Function
            End If

            If Not (TabellaTemp.ProgNoprogNoread = "PROG") And Not (TabellaTemp.ProgNoprogNoread = "NOPROG") And Not (TabellaTemp.ProgNoprogNoread = "NOREAD") Then
                MsgBox("FILE ERROR: line 0, the permission key in field 5 is unknow [must be PROG or NOPROG or NOREAD].", MsgBoxStyle.Critical)
                Exit Function
            End If

            ncontatore = 0
            'Inizio elaborazione registri riga per riga:
            For ii = 1 To (Righe.Count - 1)
                ' Only truly empty lines are skipped; a line of spaces splits into one field and
                ' is rejected.
                If Not String.IsNullOrEmpty(Righe(ii)) Then
                    'Aprendo lo spazio per ogni riga controllo che ci siano esattamente 9 campi:
                    segmento = Split(Righe(ii), SeparatoreFileinput)
                    If Not segmento.Count = 9 Then
                        MsgBox("FILE ERROR: line " & ii & ", different fields number.", MsgBoxStyle.Critical)
                        Exit Function
                    Else
                        'Incremento la tabella x aggiungere un registro:
                        With TabellaTemp
                            ' ncontatore counts accepted registers only, so a register's index
                            ' differs from its file line ii when blank lines occur.
                            ReDim Preserve .Registri(ncontatore)

                            'Creazione dei registri:
                            .Registri(ncontatore).Nodo = segmento(0)
                            'Eventuale suddivisione indirizzo.bit se inserito in coda all'indirizzo:
                            If segmento(1).Contains(".") Then
                                .Registri(ncontatore).Indirizzo = segmento(1).Substring(0, InStr(segmento(1), ".") - 1)
                                .Registri(ncontatore).NumeroBit = segmento(1).Substring(InStr(segmento(1), "."))
                                .Registri(ncontatore).TipoNumero = "BOL" 'Se un registro é un bit viene individuato come booleano.
                            Else
                                .Registri(ncontatore).Indirizzo = segmento(1)
                                .Registri(ncontatore).NumeroBit = Nothing
                                .Registri(ncontatore).TipoNumero = UCase(segmento(5).Trim)
                            End If
                            .Registri(ncontatore).AllineamentoBytes = segmento(2).Trim
                            .Registri(ncontatore).Descrizione = segmento(3).Trim
                            .Registri(ncontatore).IDRegistro = segmento(4).Trim
                            .Registri(ncontatore).UnitaMisura = segmento(6).Trim
                            .Registri(ncontatore).Permesso = UCase(segmento(7).Trim)

                            'Questo campo potrebbe essere omesso nel caso in cui il valore del registro sia semplice senza decimali:
                            If String.IsNullOrEmpty(segmento(8)) Then
                                .Registri(ncontatore).Decimali = "N"
                            Else
                                .Registri(ncontatore).Decimali = UCase(segmento(8)).Trim
                            End If

                            'Inzio controlli sul registro:
                            '1- Numero nodo:
                            'Se il nodo è nullo genero un messagebox e dico che non trovo l'indicazione del DAC, quindi, do un messagebox ed esco:
                            controllodati_file = False
                            If String.IsNullOrEmpty(.Registri(ncontatore).Nodo) Then
                                MsgBox("FILE ERROR: line " & ii & ", the initial node number not found.", MsgBoxStyle.Critical)
                                Exit Function
                            End If
                            'Se il nodo è diverso da null controllo se è nel range da 1 a 255, se fuori range, do un messagebox ed esco:
                            If (CInt(.Registri(ncontatore).Nodo) < 1) Or (CInt(.Registri(ncontatore).Nodo) > 255) Then
                                MsgBox("FILE ERROR: line " & ii & ", the initial node number is out of range [must be 1 - 255].", MsgBoxStyle.Critical)
                                Exit Function
                            End If
                            '2- Indirizzo:
                            'Se l'indirizzo è nullo do un messagebox e esco:
                            If String.IsNullOrEmpty(.Registri(ncontatore).Indirizzo) Then
                                MsgBox("FILE ERROR: line " & ii & ", address not found.", MsgBoxStyle.Critical)
                                Exit Function
                            End If
                            'Se l'indirizzo è fuori range (0 - 65535) do un messagebox e esco:
                            If (CInt(.Registri(ncontatore).Indirizzo) < 0) Or (CInt(.Registri(ncontatore).Indirizzo) > 65535) Then
                                MsgBox("FILE ERROR: line " & ii & ", address out of range [must be 0 - 65535].", MsgBoxStyle.Critical)
                                Exit Function
                            End If

                            '3- Tipo numero:
                            'Se la tipologia di dato è null faccio un messsagebox e esco:
                            If String.IsNullOrEmpty(.Registri(ncontatore).TipoNumero) Then
                                MsgBox("FILE ERROR: line " & ii & ", the rappresentation type of values is not found in field 5.", MsgBoxStyle.Critical)
                                Exit Function
                            End If
                            ' In VB a String compared with Nothing is also equal when it is "", so
                            ' an address like "12." (empty bit) takes the no-bit branch.
                            ' TipoNumero is already BOL there, so the line is rejected.
                            If Not .Registri(ncontatore).NumeroBit = Nothing Then
                                'Deteziono la rappresentazione di un singolo bit in quanto é presente un valore per registro:
                                'Eseguo il controllo che il bit nel registro sia contenuto tra 0 e 15 altrimenti do un messagebox e esco:
                                If (CInt(.Registri(ncontatore).NumeroBit) < 0) Or (CInt(.Registri(ncontatore).NumeroBit) > 15) Then
                                    MsgBox("FILE ERROR: line " & ii & ", bit number in register is out of range [must be 0 - 15].", MsgBoxStyle.Critical)
                                    Exit Function
                                End If
                                'Se la parola chiave di rappresentazione dei dati é difforme da BOL avvertir con warning:
                                If Not UCase(segmento(5)).Trim = "BOL" Then
                                    MsgBox("WARNING: Implicit type of data rappresentation in line " & ii & " is BOOLEAN (assumed) but the declared type in field 5 is " & segmento(5) & " type.", MsgBoxStyle.Exclamation)
                                End If
                            Else
                                'Se la rappresentazione dei dati inserita é booleana ma non viene definito un numero di bit da indirizzare:
                                If UCase(segmento(5)).Trim = "BOL" Then
                                    MsgBox("FILE ERROR: line " & ii & ", missing bit number in register definition.", MsgBoxStyle.Critical)
                                    Exit Function
                                Else
                                    'Se la parola chiave non è bianca e non viene riconosciuata viene generato un messagebox:
                                    controllodati_file = False
                                    ' BOL is absent from this list because bit registers are
                                    ' handled in the branch above.
                                    If .Registri(ncontatore).TipoNumero = "DEC" Then controllodati_file = True
                                    If .Registri(ncontatore).TipoNumero = "DECS" Then controllodati_file = True
                                    If .Registri(ncontatore).TipoNumero = "BIN" Then controllodati_file = True
                                    If .Registri(ncontatore).TipoNumero = "HEX" Then controllodati_file = True
                                    If .Registri(ncontatore).TipoNumero = "BCD" Then controllodati_file = True
                                    If .Registri(ncontatore).TipoNumero = "ASCT" Then controllodati_file = True
                                    If controllodati_file = False Then
                                        MsgBox("FILE ERROR: line " & ii & ", the declared data type in field 5 is unknown (" & .Registri(ncontatore).TipoNumero & ")", MsgBoxStyle.Critical)
                                        Exit Function
                                    End If
                                End If
                            End If
                            '4- Allineamento dati:
                            'Se l'allineamento dei dati é null faccio un messsagebox e esco:
                            If String.IsNullOrEmpty(.Registri(ncontatore).AllineamentoBytes) Then
                                MsgBox("FILE ERROR: line " & ii & ", missing value alignment key in field 2.", MsgBoxStyle.Critical)
                                Exit Function
                            End If
                            controllodati_file = False
                            'Se la parola chiave non è bianca e non viene riconosciuata viene generato un messagebox:
                            If .Registri(ncontatore).AllineamentoBytes = "bB" Then controllodati_file = True
                            If .Registri(ncontatore).AllineamentoBytes = "Bb" Then controllodati_file = True
                            If .Registri(ncontatore).AllineamentoBytes = "BB" Then controllodati_file = True
                            If .Registri(ncontatore).AllineamentoBytes = "BBBB" Then controllodati_file = True
                            If controllodati_file = False Then
                                MsgBox("FILE ERROR: line " & ii & ", invalid value alignment key in field 2 [must be bB or Bb or BB or BBBB].", MsgBoxStyle.Critical)
                                Exit Function
                            End If

                            'Controllo il permesso di scrittura del registro (SOLO LETTURA O SOLO SCRITTURA O LETTURA/SCRITTURA):
                            'Se la permesso di accesso alla scrittura é null faccio un messsagebox e esco:
                            If String.IsNullOrEmpty(.Registri(ncontatore).Permesso) Then
                                MsgBox("FILE ERROR: line " & ii & ", missing register permission key in field 7.", MsgBoxStyle.Critical)
                                Exit Function
                            End If
                            controllodati_file = False
                            'Se la parola chiave non è bianca e non viene riconosciuata viene generato un messagebox:
                            If .Registri(ncontatore).Permesso = "RO" Then controllodati_file = True
                            If .Registri(ncontatore).Permesso = "RW" Then controllodati_file = True
                            If .Registri(ncontatore).Permesso = "WO" Then controllodati_file = True
                            If controllodati_file = False Then
                                MsgBox("FILE ERROR: line " & ii & ", invalid register permission key in field 2 [must be RO or RW or WO].", MsgBoxStyle.Critical)
                                Exit Function
                            End If
                            'Controllo la tipologia dei numeri (SE DECIMALI O NO):
                            'Se la rappresentazione dei decimali del numero é null faccio un messsagebox di avviso (Decimali é giá N):
                            If String.IsNullOrEmpty(segmento(8)) Then
                                MsgBox("WARNING: Implicit NO decimal of data rappresentation [N] in line " & ii & " because field 8 is empty.", MsgBoxStyle.Exclamation)
                            End If
                            controllodati_file = False
                            'Se la parola chiave non è bianca e non viene riconosciuata viene generato un messagebox:
                            If .Registri(ncontatore).Decimali = "N" Then controllodati_file = True
                            If .Registri(ncontatore).Decimali = "D" Then controllodati_file = True
                            If .Registri(ncontatore).Decimali = "C" Then controllodati_file = True
                            If .Registri(ncontatore).Decimali = "M" Then controllodati_file = True
                            If .Registri(ncontatore).Decimali = "DM" Then controllodati_file = True
                            If controllodati_file = False Then
                                MsgBox("FILE ERROR: line " & ii & ", invalid decimal point position key in field 8 [must be N or D or C or M or DM].", MsgBoxStyle.Critical)
                                Exit Function
                            End If
                            'Evento genrico di registro:
                            'Incremento il contatore dei regitri:
                            ncontatore += 1

                        End With
                    End If
                End If
            Next

            'Se non ci sono errori aggiorno la tabella:
            BuildRegisters = TabellaTemp
        End If

    End Function

    ''' <summary>
    ''' Returns the bits of SignedValue, padded to MinBytesLenght*8 digits. Negative values become
    ''' two's complement in that width: -1 with 2 bytes gives 65536-1 = 65535, sixteen 1s. 5 with 1
    ''' byte gives "00000101". Wider values are not cut, and 0 with 0 bytes gives "".
    ''' </summary>
    Public Function DecToBinString(ByVal SignedValue As Int64, ByVal MinBytesLenght As Byte) As String
        Dim BinaryValue As String = ""

        'Conversione Signed to Unsigned decimal (c2 code):
        If SignedValue < 0 Then SignedValue = CLng(SignedValue + Math.Pow(256, MinBytesLenght))

        'Conversione decimal to binary
        While (SignedValue > 0)
            If (SignedValue Mod 2) <> 0 Then
                BinaryValue = "1" & BinaryValue
            Else
                BinaryValue = "0" & BinaryValue
            End If
            ' Int floors the quotient, dropping the bit just written.
            SignedValue = Int(SignedValue / 2)
        End While

        'Allineo a 2, 4, 8 cifre in base alla impostazione MinBytesLenght:
        While (Len(BinaryValue) < (MinBytesLenght * 8))
            BinaryValue = "0" & BinaryValue
        End While

        DecToBinString = BinaryValue
    End Function


End Module
