Imports CommLibrary
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text
''' <summary>
''' Gestisce le comunicazioni con il dispositivo e la programmazione della memoria flash
''' </summary>
''' <remarks></remarks>
Public Class VELNOVIOVisual

    ''' <summary>
    ''' Numero di protocollo di comunicazione
    ''' </summary>
    ''' <remarks>
    ''' Da leggere con la Sub ReadProtocollo
    ''' Valori del protocollo:
    ''' 1 -> caratteristiche predefinite
    ''' 2 -> funzioni lettura/scrittura NVRAM
    ''' 5 -> funzioni lettura/scrittura Flashcode
    ''' 8 -> funzioni lettura/scrittura caratteristiche protezione e validazione dati
    ''' </remarks>
    Public Property Protocollo As Byte
    ''' <summary>
    ''' Numero di estensioni del programma
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Estensioni As Byte

    Private TipoComm As tipoporta = tipoporta.tipoNONE
    Private WithEvents Comm1 As New GenericComm
    ''' <summary>
    ''' buffTX and buffRX are shared by every exchange, so only one request can run at a time.
    ''' Callers must read a reply from buffRX before making the next call.
    ''' </summary>
    Private buffRX(50) As Byte
    Private buffTX(50) As Byte
    Private FlashInfo As New FlashData
    'Comandi disponibili
    Private Const cmd01 As Byte = 1 'Lettura protocollo
    Private Const cmd13 As Byte = 13 'Lettura flash
    Private Const cmd14 As Byte = 14 'Scrittura NVRAM
    Private Const cmd15 As Byte = 15 'Lettura NVRAM
    Private Const cmd16 As Byte = 16 'Scrittura flash
    Private Const cmd43 As Byte = 43 'Programmazione diretta al servodriver
    Private Const cmd44 As Byte = 44 'Accesso alla memoria del PIC

    ''' <summary>
    ''' Apre la comunicazione verso il dispositivo e ne verifica l'esistenza
    ''' </summary>
    ''' <param name="Porta">Stringa con il descrittore della porta</param>
    ''' <returns>True: Comunicazione aperta
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks>
    ''' Esempi di descrittore:
    ''' COMxx -> porta seriale
    ''' USB:yyy -> linea USB
    ''' IP:xxx.xxx.xxx.xxx:zzz -> ethenet - protocollo UDP
    ''' </remarks>
    Public Function ApriComunicazione(ByVal Porta As String) As Boolean
        ' The prefix tests are case-sensitive. On failure TipoComm keeps the type that was tried.
        If Mid(Porta, 1, 3) = "COM" Then
            TipoComm = tipoporta.tipoRS
            Try
                ' Serial reads time out after 50 ms and network reads after 500 ms. This bounds
                ' every RxByte wait, including each echo.
                Comm1.ReadTimeout = 50
                Comm1.Open(Porta, 115200, 8, StopBits.One, Parity.None)
            Catch e As Exception
                Return False
            End Try
        ElseIf Mid(Porta, 1, 4) = "USB:" Then
            TipoComm = tipoporta.tipoUSB
            Try
                ' This branch does not set ReadTimeout, so it keeps whatever was last set on
                ' Comm1.
                Comm1.OpenUSB(Mid(Porta, 5), 115200, 8, StopBits.One, Parity.None)
            Catch e As Exception
                Return False
            End Try
        ElseIf Mid(Porta, 1, 3) = "IP:" Then
            TipoComm = tipoporta.tipoETH
            Dim Port() As String = Split(Mid(Porta, 4), ":")
            Try
                Comm1.ReadTimeout = 500
                ' A descriptor without a second colon makes Port(1) raise inside the Try, so the
                ' call returns False. Val gives 0 for a non-numeric port.
                Comm1.Connect(System.Net.IPAddress.Parse(Port(0)), Val(Port(1)))
                Comm1.WriteByte(0)
            Catch e As Exception
                Return False
            End Try
        Else
            TipoComm = tipoporta.tipoNONE
            Return False
        End If
        Try
            Comm1.DiscardInBuffer()
            Return True
        Catch e As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Chiude la comunicazione verso il dispositivo
    ''' </summary>
    ''' <returns>True: chiusura avvenuta. False altrimenti</returns>
    ''' <remarks></remarks>
    Public Function ChiudiComunicazione() As Boolean
        Try
            ' TipoComm is reset only when Close does not raise.
            Comm1.Close()
            TipoComm = tipoporta.tipoNONE
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Legge l'identificativo del protocollo con cui è programmato il dispositivo
    ''' </summary>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function ReadProtocollo() As Boolean
        ' This is a length-2 frame starting with command 1. The reply should carry two payload
        ' bytes, Estensioni then Protocollo, and they are stored even when the count differs.
        ' Estensioni then gates the counter and deformation coefficient calls.
        buffTX(0) = 2
        buffTX(1) = cmd01
        If Invia() Then
            _Estensioni = buffRX(1)
            _Protocollo = buffRX(2)
            Return buffRX(0) = 2
        End If
        Return False
    End Function
    ''' <summary>
    ''' Legge il conteggio delle scritture con segnale di chiusura contatto
    ''' </summary>
    ''' <param name="Total">Valore del conteggio</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks>
    ''' Per i dispositivi vecchi la funzione viene simulata con l'accesso diretto alla memoria
    ''' In questo caso il valore 0 restituisce un errore
    ''' </remarks>
    Public Function ReadCounter(ByRef Total As ULong) As Boolean
        Dim Buf(3) As Byte
        Dim ptr As Byte
        Dim Check As Boolean
        Check = ReadNVRam1Byte(11, ptr)
        ' Bytes 72 to 75 are read only when Estensioni is at least 51 and NVRAM byte 11 is between
        ' 11 and 254. Otherwise Buf stays zero, and a successful read of byte 11 reports a count
        ' of 0.
        If Estensioni >= 51 And ptr > 10 And ptr < 255 Then
            If Check Then Check = ReadNVRam1Byte(72, Buf(0))
            If Check Then Check = ReadNVRam1Byte(73, Buf(1))
            If Check Then Check = ReadNVRam1Byte(74, Buf(2))
            If Check Then Check = ReadNVRam1Byte(75, Buf(3))
        End If
        ' This is a little-endian 32-bit count: bytes 72 to 75 = 10 01 00 00 give 272. When any
        ' read fails, Total keeps its old value.
        If Check Then Total = BitConverter.ToUInt32(Buf, 0)
        Return Check
    End Function
    ''' <summary>
    ''' Scrive il conteggio delle scritture con segnale di chiusura contatto
    ''' </summary>
    ''' <param name="Total">Valore del conteggio</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks>
    ''' Per i dispositivi vecchi la funzione viene simulata con l'accesso diretto alla memoria
    ''' </remarks>
    Public Function WriteCounter(ByRef Total As ULong) As Boolean
        Dim bit() As Byte
        Dim ptr As Byte
        Dim Check As Boolean
        Check = ReadNVRam1Byte(11, ptr)
        If Estensioni >= 51 And ptr > 10 And ptr < 255 Then
            ' GetBytes of a ULong gives 8 little-endian bytes and only the low four are stored, so
            ' counts above 4294967295 lose their upper bits.
            bit = BitConverter.GetBytes(Total)
            If Check Then Check = WriteNVRam1Byte(72, bit(0))
            If Check Then Check = WriteNVRam1Byte(73, bit(1))
            If Check Then Check = WriteNVRam1Byte(74, bit(2))
            If Check Then Check = WriteNVRam1Byte(75, bit(3))
        End If
        ' When the condition above is false nothing is written, and the result is that of reading
        ' byte 11 alone.
        Return Check
    End Function
    ''' <summary>
    ''' Legge il numero di letture aggiuntive con segnale di contatto portato a 0v
    ''' </summary>
    ''' <param name="Samples">Numero di letture</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function ReadWaitEndSamples(ByRef Samples As Integer) As Boolean
        Dim F As Boolean
        Dim Buf As Byte
        ' Samples is converted to Byte before the read, so it must be within 0 to 255 on entry or
        ' the conversion raises an overflow.
        Buf = Samples
        F = ReadNVRam1Byte(53, Buf)
        Samples = Buf
        Return F
    End Function
    ''' <summary>
    ''' Scrive il numero di letture aggiuntive con segnale di contatto portato a 0v
    ''' </summary>
    ''' <param name="Valore">Numero di letture</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function WriteWaitEndSamples(ByVal Valore As Integer) As Boolean
        Dim Buf As Byte
        ' Valore must be within 0 to 255, or the conversion to Byte raises an overflow.
        Buf = Valore
        Return WriteNVRam1Byte(53, Buf)
    End Function
    ''' <summary>
    ''' Lettura del coefficiente di deformazione per i servomotori di tipo A forzato da CE
    ''' </summary>
    ''' <param name="Coefficient">Coefficiente di deformazione</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks>
    ''' Solo per orologi con EEPROM cofificata
    ''' </remarks>
    Public Function ReadDeformationCoefficient(ByRef Coefficient As Integer) As Boolean
        ' Devices with Estensioni of 30 or less have no coefficient. The read then reports 0 and
        ' success without any exchange.
        If Estensioni > 30 Then
            Dim ok As Boolean
            Dim Buf As Byte
            Buf = Coefficient
            ok = ReadNVRam1Byte(&H10D, Buf) 'indirizzo 269 base decimale
            Coefficient = Buf
            Return ok
        Else
            Coefficient = 0
            Return True
        End If
    End Function
    ''' <summary>
    ''' Scrittura del coefficiente di deformazione per i servomotori di tipo A forzato da CE
    ''' </summary>
    ''' <param name="Coefficient">Coefficiente di deformazione</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks>
    ''' Solo per orologi con EEPROM cofificata
    ''' </remarks>
    Public Function WriteDeformationCoefficient(ByVal Coefficient As Integer) As Boolean
        If Estensioni > 30 Then
            ' Coefficient must be within 0 to 255 for the conversion to Byte. On devices with
            ' Estensioni of 30 or less nothing is sent and True is returned.
            Return WriteNVRam1Byte(&H10D, Coefficient) 'indirizzo 269 base decimale
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Scrive un byte nella memoria dedicata del dispositivo (NV-Ram)
    ''' </summary>
    ''' <param name="Addr">Indirizzo del byte nella memoria</param>
    ''' <param name="Dato">Valore del dato da scrivere</param>
    ''' <returns>True: Comunicazione OK False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function WriteNVRam1Byte(ByVal Addr As Long, ByVal Dato As Byte) As Boolean
        Dim Bit() As Byte
        Bit = BitConverter.GetBytes(Addr)
        buffTX(0) = 5
        buffTX(1) = cmd14
        ' Only the low three bytes of Addr are sent. The reply payload is not checked, so True
        ' means only that the exchange and its checksum succeeded.
        buffTX(2) = Bit(0)
        buffTX(3) = Bit(1)
        buffTX(4) = Bit(2)
        buffTX(5) = Dato
        Return Invia()
    End Function
    ''' <summary>
    ''' Legge un byte dalla memoria dedicata del dispositivo (NV-Ram)
    ''' </summary>
    ''' <param name="Addr">Indirizzo del byte nella memoria</param>
    ''' <param name="Dato">Valore del dato da leggere</param>
    ''' <returns>True: Comunicazione OK False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Private Function ReadNVRam1Byte(ByVal Addr As Long, ByRef Dato As Byte) As Boolean
        buffTX(0) = 4
        buffTX(1) = cmd15
        ' The address goes out over 3 bytes, low byte first, so &H10D is sent as 0D 01 00. Bits
        ' above 23 are dropped.
        buffTX(2) = CByte(Addr And &HFFL)
        buffTX(3) = CByte(Int((Addr And &HFF00L) / 256))
        buffTX(4) = CByte(Int((Addr And &HFF0000L) / (256 * 256)))
        If Invia() Then
            Dato = buffRX(1)
            ' This is True only for a one-byte payload. Dato is overwritten even when the count
            ' differs.
            Return buffRX(0) = 1
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Invia un messaggio al dispositivo tramite porta di comunicazione
    ''' Inoltre verifica la presenza del dispositivo
    ''' La comunicazione richiede lo scambio di due tipi di messaggi
    ''' Messaggi di tipo A:
    ''' Messaggio = lunghezza (ld) + comando + parametri (p0,p1,p2,p3) + checksum (cs) 
    ''' bytes dei parametri (ld+1) =  [ld p0 ... pld cs] 
    '''                                |comando = (ld)|    
    ''' Es.:Messaggio tipico di invio da parte del PC per tipo A (comando=15, leggi eeprom  a indirizzo 5A).
    ''' Serial buffer in byte: [04, 15, 90, 00, 00, A9] 
    ''' Risposta tipica del dispositivo per tipo A (comando=1, ok).
    ''' Serial buffer in byte: [01, 01, 02] 
    ''' Messaggi di tipo B:
    ''' Messaggio = lunghezza (19h) + lunghezza parametro (ld) + comando + parametri (p0,p1,p2,p3) + checksum (cs) 
    ''' parametri di tipo B (ld+2) = [ld+1 ld p0 ... pld cs] 
    '''                                     |comando = (ld)|     come sopra
    ''' Es.:Messaggio tipico di invio da parte del PC per tipo B (comando=43, leggi reg 05(dati motore), canale0).
    ''' Serial buffer in byte: [09, 43, 01 , 05, 07, 03, 00, 00, 00, 02, BC] 
    ''' 
    ''' Risposta tipica del dispositivo per tipo B: (serial buffer in byte:05 43 34 34 37 C5)
    ''' Risposta ok: [0E, 43, 01, 34, 34, 37, B0].
    ''' Risposta NO: [0F, 43, 01, 03, B8]
    ''' 
    ''' Mediante questa sub viene creato il messaggio, quindi memorizzato nel buffer, inviato e quindi attesa la risposta.
    ''' Per una migliore gestione, associata alla sub_Serial_OnreceiveData che scandisce i singoli bytes, conviene
    ''' controllare i dati RX byte per byte, in modo da poter verificare il chk parziale ed if()
    ''' nella sub chiamante sfruttarsi la circostanza che i dati sono salvati nell'array protetto buffrx() a vantaggio
    ''' della compattezza delle routine. Se per qualche motivo non ci siano dati in arrivo (Es. motore non risponde do fare-->com fail)
    ''' deve uscire dopo un certo TimeOut tale da coprire il maggior tempo necessario al dispositivo per rispondere.
    ''' Ad esempio leggi ad alta velocità tutti i registri di configurazione impiega 800ms (da verificare).
    ''' </summary>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks>
    ''' Esempi di descrittore:
    ''' COMxx -> porta seriale
    ''' USB:yyy -> linea USB
    ''' IP:xxx.xxx.xxx.xxx:zzz -> ethenet - protocollo UDP
    ''' </remarks>
    Private Function Invia() As Boolean
        Dim ok As Boolean
        buffRX(0) = 0 'azzera contatore
        PreparaMessaggio() 'crea messaggio in coda (calcolo checksun)
        'se non c'è nessuna connessione, uscita.
        On Error Resume Next
        ' On Error Resume Next leaves ok False if IsOpen raises, so a closed or never opened port
        ' fails without sending anything.
        ok = Comm1.IsOpen
        On Error GoTo 0
        If ok = False Then
            Return False
        End If
        Dim count As Integer
        ' Up to four attempts are made. Every byte must come back as its echo. A missing or
        ' different echo, or no nonzero count byte in the reply, calls ResetPic before the next
        ' attempt, and a failed ResetPic ends the attempts.
        For count = 1 To 4
            Dim lng As Integer
            lng = buffTX(0)
            Dim i As Integer
            For i = 0 To lng
                ok = TxByte(buffTX(i))
                If ok = False Then Exit For
            Next i
            If ok Then
                Dim l As Byte
                ok = RxByte(l)
                If ok = True And l > 0 Then
                    buffRX(0) = l : Exit For
                Else
                    'Se il comando si blocca, effettua un ritardo poi esce dal ciclo
                    ok = False
                    If ResetPic() = False Then Exit For
                End If
            Else
                If ResetPic() = False Then Exit For
            End If
        Next count
        ' buffRX holds 51 bytes, so a count above 50 is refused before any payload is stored.
        If ok Then ok = buffRX(0) <= 50
        If ok = False Then
            ' When the attempts fail, AttivaComunicazionePC is tried. If it returns True, the
            ' reply reading below runs on the count already in buffRX(0), if buffRX can hold it.
            ok = AttivaComunicazionePC() AndAlso buffRX(0) <= 50
        End If
        If ok Then
            Dim Chk As Long
            Chk = buffRX(0)
            Dim l As Byte
            Dim i As Integer
            ' The first reply byte counts itself plus the payload, so buffRX(0) - 1 payload bytes
            ' follow. Then comes a checksum over the count and the payload, where a sum of 0 is
            ' sent as 1. Example: the reply 02 01 03 has count 2, payload 01 and checksum 2 + 1 =
            ' 3.
            For i = 1 To buffRX(0) - 1
                ok = RxByte(l)
                If ok = False Then Exit For
                buffRX(i) = l
                Chk = Chk + l
            Next i
            ok = RxByte(l)
            If ok Then
                Chk = Chk And &HFF
                If Chk = 0 Then Chk = 1
                ok = Chk = l
            End If
            ' From here on buffRX(0) holds the payload count. This is why callers test buffRX(0) =
            ' 1 for a one-byte answer in buffRX(1).
            If ok Then buffRX(0) = buffRX(0) - 1
        End If
        Return ok

    End Function
    ''' <summary>
    ''' Prepara il messaggio calcolandone il checksum e memorizzandolo nel buffer di fondo
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PreparaMessaggio()
        Dim Chk As Long
        Chk = 0
        ' The length byte is raised by one before summing, so the checksum covers the new length,
        ' the command and the parameters, and it is stored right after them. Example: [4, 15, 90,
        ' 0, 0] becomes [5, 15, 90, 0, 0, 110]. Because buffTX(0) is changed here, every request
        ' must set buffTX(0) again before calling Invia.
        buffTX(0) = buffTX(0) + 1
        Dim i As Integer
        For i = 0 To buffTX(0) - 1
            Chk = Chk + buffTX(i)
        Next i
        Chk = Chk And &HFF&
        If Chk = 0 Then Chk = 1
        buffTX(buffTX(0)) = Chk
    End Sub

    Public Sub Test1()
        MsgBox("CIAO")
    End Sub
    Public Sub Test2()
        Test1()
    End Sub
    ''' <summary>
    ''' Potrebbe essere privata
    ''' Trasmette un byte, attende il ritorno dell'eco e se presente lo confronta con quello trasmesso
    ''' </summary>
    ''' <param name="Valore">Byte da trasmettere</param>
    ''' <param name="eco">True: verifica dell'eco
    ''' Trasmette un byte, attende il ritorno dell'eco e se presente lo confronta con quello trasmesso
    ''' False: Non attende il ritorno dell'eco</param>
    ''' <returns>True: trasmissione avvenuta
    ''' False: errore di trasmissione (probabile mancata presenza di eco se attiva)</returns>
    ''' <remarks>
    ''' Potrebbe essere privata
    ''' **Attenzione** Se l'eco di ritorno gestisce un indicatore numerico tipo LED
    ''' il valore ricevuto sarà diverso da quello atteso ma non è un errore.
    ''' Utilizzare solo se i totali devono corrispondere
    ''' </remarks>
    Private Function TxByte(ByVal Valore As Byte, Optional ByVal eco As Boolean = True) As Boolean
        ' With eco True the device must echo the byte. A different echo, a read timeout or any
        ' exception from the port returns False.
        Dim bit As Byte
        Try
            Comm1.WriteByte(Valore)
            If eco Then
                If RxByte(bit) Then
                    Return bit = Valore
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Legge un byte dal buffer di ricezione con un tempo di attesa determinato
    ''' </summary>
    ''' <param name="Valore">Variabile dov verrà memorizzato il dato letto</param>
    ''' <returns>True: dato letto
    ''' False: nessun dato da leggere nel tempo di attesa</returns>
    ''' <remarks></remarks>
    Private Function RxByte(ByRef Valore As Byte) As Boolean
        Try
            Valore = Comm1.ReadByte()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reset del PIC "incantato"
    ''' </summary>
    ''' <returns>True: reset avvenuto
    ''' False: errore di reset</returns>
    ''' <remarks>
    ''' Se il PIC è impegnato in elaborazioni non viene gestito il buffer di ricezione
    ''' Inviando una serie di zeri si satura il suo buffer bloccandone l'attività
    ''' A questo punto si effettua un delay, si svuota il buffer di ricezione e si invia uno zero.
    ''' </remarks>
    Private Function ResetPic() As Boolean
        Dim i As Integer
        ' 255 zeros go out without waiting for echoes. A busy wait then holds the calling thread
        ' for about 500 ms, stale input is discarded, and one zero must come back as its echo.
        For i = 1 To 255
            TxByte(0, False)
        Next i
        Dim t As DateTime
        t = Now.AddMilliseconds(500) 'Potrebbe non coprire il tempo richiesto per le CPU lente (controllare!)
        Do While Now <= t
        Loop
        Comm1.DiscardInBuffer()
        Return TxByte(0)
    End Function
    ''' <summary>
    ''' Apre la comunicazione verso la flash
    ''' </summary>
    ''' <param name="Indirizzo">Indirizzo del primo byte nella memoria flash</param>
    ''' <param name="Dimensione">Numero di bytes per il trasferimento</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function OpenFlash(ByVal Indirizzo As UInt32, ByVal Dimensione As UInt32) As Boolean
        ' Banks are 1024 bytes, and FlashInfo.Buffer spans whole banks from BaseBanchi, with one
        ' Cambiato flag per 64-byte segment. Example: Indirizzo &H1234 and Dimensione &H100 give
        ' BaseBanchi &H1000, Offset1 &H234, Offset2 &HCC and an end of &H1400. That is one bank, a
        ' 1024-byte buffer and 16 flags.
        Dim temp As Byte
        Dim Result As Boolean = True
        'Imposta i valori
        FlashInfo.Indirizzo = Indirizzo
        FlashInfo.Dimensione = Dimensione
        'Calcola dimensioni
        'Prima cancella gli ultimi 10 bit
        FlashInfo.BaseBanchi = FlashInfo.Indirizzo And &HFFFC00UL
        'Calcola indirizzo relativo all'inizio del banco
        Dim Offset1 As UInt32
        Offset1 = FlashInfo.Indirizzo - FlashInfo.BaseBanchi
        'Offset2 serve per trovare gli ultimi bytes dell'ultimo banco
        Dim Offset2 As UInt32
        ' Offset2 is the distance from the end of the range up to the next bank boundary, modulo
        ' 1024. It is 0 when the range already ends on a boundary.
        Offset2 = (&H800 - (Offset1 + FlashInfo.Dimensione)) And &H3FF
        'Calcola indirizzo che contiene i limiti dei banchi
        Dim Indirizzo2 As UInt32
        Indirizzo2 = (FlashInfo.Indirizzo + FlashInfo.Dimensione + Offset2) And &HFFFC00UL
        'Calcola dimensione in banchi
        FlashInfo.Banchi = (((Indirizzo2 - FlashInfo.BaseBanchi)) >> 10)
        'Calcola dimensione array buffer
        ReDim FlashInfo.Buffer((FlashInfo.Banchi * 1024) - 1)
        ReDim FlashInfo.Cambiato((FlashInfo.Banchi * 16) - 1)
        'Legge primi bytes (nel banco)
        Dim i As Int32
        ' ReadFlash answers only while Aperta and Chiusa are both True, so both are set for the
        ' copy below; Aperta then takes the result of the reads and of the bank step.
        FlashInfo.Aperta = True
        FlashInfo.Chiusa = True
        For i = 0 To Offset1 - 1
            ' The bytes of the first bank before Indirizzo, and of the last bank after the range,
            ' are copied from flash and XORed with &HB3, so that whole-segment rewrites keep them.
            ' After a failed read the loop goes on but calls ReadFlash no more.
            If Result Then Result = ReadFlash(FlashInfo.BaseBanchi + i, temp)
            FlashInfo.Buffer(i) = temp Xor &HB3
        Next i
        'Legge ultimi bytes (nel banco)
        For i = 0 To Offset2 - 1
            If Result Then Result = ReadFlash(Indirizzo + Dimensione + i, temp)
            FlashInfo.Buffer(Offset1 + Dimensione + i) = temp Xor &HB3
        Next i
        'Resetta i flags
        For i = 0 To FlashInfo.Cambiato.Count - 1
            ' A segment starts flagged when its start lies before Offset1 or at or past the end of
            ' the range, so CloseFlash rewrites it from the copied bytes. In the example, segments
            ' 0 to 8 and 13 to 15 start flagged.
            FlashInfo.Cambiato(i) = ((i * 64) < Offset1) Or ((i * 64) >= (Offset1 + FlashInfo.Dimensione))
        Next i
        'Blocca i bytes di start per il controllo del seriale
        For i = 0 To FlashInfo.Banchi - 1
            If Result Then
                'Blocca i segmenti
                Dim Addr As Long
                ' Each bank start gets a cmd14 frame with a 3-byte address and no data byte, and
                ' the reply must be the single byte 1. The first failure skips the remaining
                ' banks.
                Addr = FlashInfo.BaseBanchi + (i * 1024)
                buffTX(0) = 4
                buffTX(1) = cmd14
                buffTX(2) = CByte(Addr And &HFFL)
                buffTX(3) = CByte(Int((Addr And &HFF00L) / 256))
                buffTX(4) = CByte(Int((Addr And &HFF0000L) / (256 * 256)))
                Result = Invia()
                If Result Then Result = (buffRX(0) = 1) And (buffRX(1) = 1)
            End If
        Next i
        ' Aperta reflects the reads and the bank step. Chiusa is cleared whenever Aperta is True.
        FlashInfo.Aperta = Result
        If FlashInfo.Aperta Then FlashInfo.Chiusa = False
        Return Result
    End Function
    ''' <summary>
    ''' Scrive un byte su flash
    ''' </summary>
    ''' <param name="Indirizzo">Indirizzo del primo byte</param>
    ''' <param name="Value">Valore di scrittura</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function WriteFlash(ByVal Indirizzo As Int64, ByVal Value As Byte) As Boolean
        If FlashInfo.Aperta = False Then Return False
        If FlashInfo.Chiusa Then Return False
        'Controlla limiti
        If Indirizzo < FlashInfo.Indirizzo Then Return False
        If Indirizzo >= (FlashInfo.Indirizzo + FlashInfo.Dimensione) Then Return False
        'Scrive byte e imposta flag
        FlashInfo.Cambiato((Indirizzo - FlashInfo.BaseBanchi) >> 6) = True
        FlashInfo.Buffer(Indirizzo - FlashInfo.BaseBanchi) = Value
        Return True
    End Function
    ''' <summary>
    ''' Chiude la porta con la flash e scrive il valore sulla flash
    ''' </summary>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function CloseFlash() As Boolean
        Dim Result As Boolean = True
        Dim j As UInt32 = 0
        Dim lngSegmenti As UInt32
        Dim i As UInt32
        'Protezione contro doppia attivazione
        If FlashInfo.Aperta = False Then Return False
        If FlashInfo.Chiusa Then Return False
        ' This is Buffer.Count / 64, that is, 16 segments per bank.
        lngSegmenti = FlashInfo.Buffer.Count >> 6
        ' Only flagged segments are sent, as 64 frames of one data byte each, from the segment's
        ' own start. Every frame must be answered by the single byte 1.
        For i = 0 To lngSegmenti - 1
            If FlashInfo.Cambiato(i) Then
                'Scrive segmenti
                Dim j1 As UInt32
                j = i * 64
                For j1 = 0 To 63
                    If Result Then
                        Dim Addr As UInt32
                        Addr = FlashInfo.BaseBanchi + j
                        buffTX(0) = 5
                        buffTX(1) = cmd15
                        buffTX(2) = CByte(Addr And &HFFL)
                        buffTX(3) = CByte((Addr And &HFF00L) >> 8)
                        buffTX(4) = CByte((Addr And &HFF0000L) >> 16)
                        buffTX(5) = FlashInfo.Buffer(j)
                        Result = Invia()
                        If Result Then Result = (buffRX(0) = 1) And (buffRX(1) = 1)
                        j += 1
                    End If
                Next j1
                ' A cmd16 frame with the segment start address follows the segment's bytes. It is
                ' sent only if all 64 bytes were acknowledged.
                If Result Then
                    'Blocca i segmenti
                    Dim Addr As UInt32
                    Addr = FlashInfo.BaseBanchi + (i * 64)
                    buffTX(0) = 4
                    buffTX(1) = cmd16
                    buffTX(2) = CByte(Addr And &HFFL)
                    buffTX(3) = CByte((Addr And &HFF00L) >> 8)
                    buffTX(4) = CByte((Addr And &HFF0000L) >> 16)
                    Result = Invia()
                    If Result Then Result = (buffRX(0) = 1) And (buffRX(1) = 1)
                End If
            End If
            If Result = False Then Exit For
        Next i
        ' After a failed close Chiusa stays False, and WriteFlash and CloseFlash still accept
        ' calls. After a successful close both return False, and ReadFlash and VerifyFlash become
        ' usable.
        FlashInfo.Chiusa = Result
        Return Result
    End Function
    ''' <summary>
    ''' Verifica la memoria chiudendo la porta con la flash
    ''' </summary>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function VerifyFlash() As Boolean
        Dim Result As Boolean = True
        Dim temp As Byte
        ' Only flagged segments are read back. Each byte is XORed with &HB3 as in OpenFlash, and
        ' the loop stops at the first mismatch or failed read. Because ReadFlash needs Chiusa
        ' True, this returns False before a successful CloseFlash.
        For i As UInt32 = 0 To FlashInfo.Buffer.Count - 1
            If FlashInfo.Cambiato(i >> 6) Then
                'Legge valore
                Result = ReadFlash(FlashInfo.BaseBanchi + i, temp)
                'Confronta valore
                If Result Then Result = (FlashInfo.Buffer(i) = (temp Xor &HB3))
            End If
            If Result = False Then Exit For
        Next i
        Return Result
    End Function
    ''' <summary>
    ''' Verifica la memoria chiudendo la porta con la flash
    ''' </summary>
    ''' <param name="Addr">Indirizzo da leggere</param>
    ''' <param name="Dato">Variabile di salvataggio del dato</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Private Function ReadFlash(ByVal Addr As UInt32, ByRef Dato As Byte) As Boolean
        ' Reads are answered only while both Aperta and Chiusa are True, which is the state after
        ' a successful CloseFlash and during OpenFlash's copy. With Chiusa False every call
        ' returns False.
        If FlashInfo.Aperta = False Then Return False
        If FlashInfo.Chiusa = False Then Return False
        buffTX(0) = 4
        buffTX(1) = cmd13
        buffTX(2) = CByte(Addr And &HFFUI)
        buffTX(3) = CByte(Int((Addr And &HFF00&) / 256))
        buffTX(4) = CByte(Int((Addr And &HFF0000&) / (256 * 256)))
        If Invia() Then
            Dato = buffRX(1)
            Return buffRX(0) = 1
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Resetta il dispositivo
    ''' </summary>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function ResetCPU() As Boolean
        Dim Result As Boolean
        'Fa due chiamate in modo da chiudere tutti i processi
        'e poi resetta
        Result = ResetPic()
        If Result Then
            ' Command 19 goes out as the frame 02 13 15 (length, command, checksum 2 + 19 = 21).
            ' It is sent byte by byte about 10 ms apart with no echo check, so the result reflects
            ' only ResetPic and whether the port is open.
            buffTX(0) = 1
            buffTX(1) = 19

            buffRX(0) = 0 'azzera contatore
            PreparaMessaggio() 'crea messaggio in coda (calcolo checksun)
            'se non c'è nessuna connessione, uscita.
            On Error Resume Next
            Result = Comm1.IsOpen
            On Error GoTo 0
            If Result Then
                'Resetta
                Dim F As Integer
                For F = 0 To buffTX(0)
                    TxByte(buffTX(F), False)
                    Dim t As DateTime
                    t = Now.AddMilliseconds(10) 'Potrebbe non coprire il tempo richiesto per le CPU lente (controllare!)
                    Do While Now <= t
                    Loop
                Next F
            End If

        End If
        Return Result
    End Function
    ''' <summary>
    ''' Attiva la comunicazione con il PC
    ''' </summary>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function AttivaComunicazionePC() As Boolean

        Dim Result As Boolean
        ' A zero echoed back means the device already answers. On a network link the text command
        ' ENCOMMPC is tried next.
        Result = TxByte(0)
        If Result = False Then
            'Se non trova il dispositivo
            If TipoComm = tipoporta.tipoETH Then
                Dim Message As String = ""
                Result = True
                Try
                    Comm1.DiscardInBuffer()
                Catch e As Exception
                    Result = False
                End Try

                If Result Then Result = ComandoUDP("ENCOMMPC", Message)
            End If
        End If
        If Result = False Then
            'Se non trova il dispositivo
            Dim bytes() As Byte
            bytes = System.Text.Encoding.ASCII.GetBytes("RST")
            ' When both fail, 4 and the ASCII bytes R, S, T are sent without echo checks, and the
            ' result stays False.
            TxByte(4, False)
            TxByte(bytes(0), False)
            TxByte(bytes(1), False)
            TxByte(bytes(2), False)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Invia e riceve i comandi in modalità testo
    ''' </summary>
    ''' <param name="Comando">Stringa di invio</param>
    ''' <param name="Risposta">Stringa di risposta</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ComandoUDP(ByVal Comando As String, ByRef Risposta As String) As Boolean
        Dim bytes() As Byte
        ' The command ends with a carriage return, and the reply is read until a carriage return
        ' arrives or a read times out. Risposta is appended to, so the caller passes it empty.
        bytes = System.Text.Encoding.ASCII.GetBytes(Comando & Chr(13))
        Dim bit As Byte
        Dim Result As Boolean = True
        Try
            Comm1.WriteBytes(bytes, bytes.Length)
        Catch ex As Exception
            Result = False
        End Try

        Do While Result
            Try
                bit = Comm1.ReadByte()
            Catch ex As Exception
                Result = False
            End Try
            If bit = 13 Then Exit Do
            Risposta = Risposta & Chr(bit)
        Loop
        Return Result
    End Function
    ''' <summary>
    ''' Legge la memoria dell'hardware attivando le routine di servizio
    ''' </summary>
    ''' <param name="Indirizzo">Indirizzo della prima casella da leggere</param>
    ''' <param name="Dimensione">Numero delle caselle da leggere</param>
    ''' <param name="Buffer">Buffer su cui memorizzare i dati</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function ReadMemory(ByVal Indirizzo As UInt32, ByVal Dimensione As UInt32, ByRef Buffer() As Byte) As Boolean
        Dim Counter As UInt32
        Dim Addr As UInt32
        Dim Addrbit() As Byte
        Dim Result As Boolean
        Result = True
        For Counter = 0 To Dimensione - 1
            Addr = Indirizzo + Counter
            Addrbit = BitConverter.GetBytes(Addr)
            ' This uses subcommand 1 with a 16-bit address, low byte first, so bits above 15 are
            ' not sent. Each cell is a full exchange and must return exactly one payload byte.
            ' Buffer must hold at least Dimensione bytes.
            buffTX(0) = 4
            buffTX(1) = cmd44
            buffTX(2) = &H1
            buffTX(3) = Addrbit(0)
            buffTX(4) = Addrbit(1)
            Result = Invia()
            If Result Then Buffer(Counter) = buffRX(1)
            If Result Then Result = (buffRX(0) = 1)
            If Result = False Then Exit For
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Scrive la memoria dell'hardware attivando le routine di servizio
    ''' </summary>
    ''' <param name="Indirizzo">Indirizzo della prima casella da scrivere</param>
    ''' <param name="Dimensione">Numero delle caselle da scrivere</param>
    ''' <param name="Buffer">Buffer da cui prendere i dati</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    Public Function WriteMemory(ByVal Indirizzo As UInt32, ByVal Dimensione As UInt32, ByVal Buffer() As Byte) As Boolean
        Dim Counter As UInt32
        Dim Addr As UInt32
        Dim Addrbit() As Byte
        Dim Result As Boolean
        Result = True
        For Counter = 0 To Dimensione - 1
            Addr = Indirizzo + Counter
            Addrbit = BitConverter.GetBytes(Addr)
            ' This uses subcommand 2 with the full 32-bit address low byte first, the constant
            ' &HA1 and the data byte. Each cell must be acknowledged by the single byte 1.
            buffTX(0) = 8
            buffTX(1) = cmd44
            buffTX(2) = &H2
            buffTX(3) = Addrbit(0)
            buffTX(4) = Addrbit(1)
            buffTX(5) = Addrbit(2)
            buffTX(6) = Addrbit(3)
            buffTX(7) = &HA1
            buffTX(8) = Buffer(Counter)
            Result = Invia()
            If Result Then Result = (buffRX(0) = 1) And (buffRX(1) = 1)
            If Result = False Then Exit For
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Legge un registro di 4 byte dal solo servodriver (verifichi ulteriormente)
    ''' </summary>
    ''' <param name="Indirizzo">Indirizzo della prima casella da leggere</param>
    ''' <param name="Valore">Contiene dopo la lettura il valore letto contando che il BigEndiand viene corratto lato server</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    ''' Ricordiamo che l'indirizzo di tipo uint32 è così distribuito e come verificato dal progr. assy servodriver
    ''' 0x4462_0102 = xxxx.xxxx.xxdd.hhmm     (32bit)
    ''' dove
    ''' hh =menu adrress       (mm_addr)   hex
    ''' mm =item address       (it_addr)   hex
    ''' dd =menu address       (fc_addr)   hex
    ''' Esempio leggendo un dato si capisce meglio l'indirizzamente:
    ''' Lettura firmware main        = ReadServodriver4bytes(&H5A010007, var)
    ''' Lettura firmware drive       = ReadServodriver4bytes(&H5A010107, var)

    Public Function ReadServodriver4bytes(ByVal Indirizzo As UInt32, ByRef Valore As UInt32) As Boolean
        Dim Counter As UInt32
        Dim Result As Boolean
        Result = True
        Dim BitAddr() As Byte
        BitAddr = BitConverter.GetBytes(Indirizzo)
        ' Only the two low bytes of Indirizzo are sent, high byte first, after the fixed bytes 07
        ' and 03. Example: &H5A010107 goes out as 01 07.
        buffTX(0) = &H9 ' lng msg 1 cmd + 5 ref + 1 chk    
        buffTX(1) = cmd43
        buffTX(2) = &H1     ' comm on ch 1
        buffTX(3) = &H5     'lng par sottomsg disponibili dal 5 al 11 compresi 5+1+6+1=13bytes. Ok
        buffTX(4) = &H7     'fc_addr = ref(menu dec)
        buffTX(5) = 3     'it_addr = itm number(esad) max 255
        buffTX(6) = BitAddr(1)    'mm_addr dec sugg high byte
        buffTX(7) = BitAddr(0)    'mm_addr dec sugg low byte
        buffTX(8) = &H0
        buffTX(9) = &H2
        ' //RETURN REQ SERV COMM 4bytes- 6
        '					 31 Feb 04 20:48:40.745: Serial buffer in byte: 09 43 01 05 07 03 00 00 00 02 BC
        '					 31 Feb 04 20:48:40.790: Serial buffer in byte: 03 01 01 05
        Result = Invia()
        If Result Then Result = (buffRX(0) = 1) And (buffRX(1) = 1)
        Dim flerr As Boolean
        Dim fdone As Boolean
        If Result Then
            ' The status register is polled up to 100 times with no pause between reads. The value
            ' is fetched only after the done bit has been seen.
            For Counter = 1 To 100  'verificare TimeOut
                Result = ReadServodriverCommStatus(Nothing, fdone, flerr)
                If Result = False Then Exit For
                If flerr Then Result = False
                If fdone Then Exit For
            Next
            If fdone = False Then
                Result = False
            End If
        End If
        If Result Then
            'do sent bytes on ch 1
            buffTX(0) = &H2
            buffTX(1) = cmd43
            buffTX(2) = &H2
            Result = Invia()
            If Result Then
                '                     31 Aug 04 22:45:10.588: Serial buffer in byte:   0F 43 02 04 16 00 02 05 02 00 7E 03 FF 00 52 01 03 21
                '                                                    |chk              VAL LOW ORD                         FW VER 5.3.3556
                Result = (buffRX(0) = &HF)
                If Result Then
                    ' The value arrives high byte first in buffRX(5) to buffRX(8) and is reversed
                    ' for BitConverter, so 00 00 01 2C gives 300.
                    Dim tmp(3) As Byte
                    tmp(0) = buffRX(8)
                    tmp(1) = buffRX(7)
                    tmp(2) = buffRX(6)
                    tmp(3) = buffRX(5)
                    Valore = BitConverter.ToUInt32(tmp, 0)
                End If
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Scrive un registro di 4 byte al solo servodriver
    ''' </summary>
    ''' <param name="Indirizzo">Indirizzo della prima casella da scrivere</param>
    ''' <param name="Valore">Valore da scrivere</param>
    ''' <returns>True: Comunicazione OK
    ''' False: Errore di comunicazione o di verifica</returns>
    ''' <remarks></remarks>
    ''' Ricordiamo che l'indirizzo di tipo uint32 è così distribuito e come verificato dal progr. assy servodriver
    ''' 0x4462_0102 = xxxx.xxxx.xxdd.hhmm     (32bit)
    ''' dove
    ''' hh =menu adrress       (mm_addr)   hex
    ''' mm =item address       (it_addr)   hex
    ''' dd =menu address       (fc_addr)   hex
    ''' Esempio leggendo un dato si capisce meglio l'indirizzamente:
    ''' Lettura firmware drive       = ReadServodriver4bytes(&H5A010107, var)
    ''' Ricordiamo che il campo par 0x10 sarbbe anche chiamato lunghezza 
    ''' del parametro h= sottomessaggio in quanto composto da due bytes:
    ''' 1=comando + 5 bytes par (dal 5 al 10)
    ''' Es. h10 =4 bytes valore+ 2 azioni
    Public Function WriteServodriver4bytes(ByVal Indirizzo As UInt32, ByVal Valore As UInt32) As Boolean
        Dim Counter As UInt32
        Dim Bitval() As Byte
        Bitval = BitConverter.GetBytes(Valore)
        Dim Result As Boolean
        Result = True
        Dim BitAddr() As Byte
        BitAddr = BitConverter.GetBytes(Indirizzo)
        ' The address bytes are taken as in ReadServodriver4bytes: only the two low bytes of
        ' Indirizzo, high byte first.
        buffTX(0) = &HE ' lng msg 1 cmd + 10 par + 1 chk  
        buffTX(1) = cmd43
        buffTX(2) = &H1     ' comm on ch 1
        buffTX(3) = &HA     '10 valore=1+(lung sottomsg dal 5(&h5)+1+4=&ha hex=10 dec)
        buffTX(4) = &H0     'INPUT DATA
        buffTX(5) = &H10    '.16h
        buffTX(6) = BitAddr(1)    'mm_addr dec sugg high byte = ref(menu dec)
        buffTX(7) = BitAddr(0)    'mm_addr dec sugg low byte = itm number(esad) max 255
        buffTX(8) = &H0     'INDEX=0
        buffTX(9) = &H2     'action
        buffTX(10) = &H4    '4bit valore
        ' The value goes out high byte first, so 300 is sent as 00 00 01 2C.
        buffTX(11) = Bitval(3)    'byte alto
        buffTX(12) = Bitval(2)    'byte medio-alto
        buffTX(13) = Bitval(1)    'byte medio-basso
        buffTX(14) = Bitval(0)    'byte basso
        'vedere commenti sopra + Serial buffer in byte: 0E 43 01 0A 00 10 5B 01 00 02 04 16 00 02 05
        'leggi
        Result = Invia()
        If Result Then Result = (buffRX(0) = 1) And (buffRX(1) = 1)
        Dim flerr As Boolean
        Dim fdone As Boolean
        If Result Then
            ' This waits for the done bit exactly as the read does. No reply payload is fetched
            ' afterwards.
            For Counter = 1 To 100      'verificare TimeOut
                Result = ReadServodriverCommStatus(Nothing, fdone, flerr)
                If Result = False Then Exit For
                If flerr Then Result = False
                If fdone Then Exit For
            Next
            If fdone = False Then
                Result = False
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' legge lo stato della status register 0x55 del SERVODRIVER
    ''' </summary>
    ''' <param name="bitTX">bit occupato lettura/scrittura</param>
    ''' <param name="bitRX">bit risposta servodriver attivo</param>
    ''' <param name="bitERROR">bit servodriver in stato errore (es. overflow)</param>
    ''' <returns></returns>
    Public Function ReadServodriverCommStatus(ByRef bitTX As Boolean, ByRef bitRX As Boolean, ByRef bitERROR As Boolean) As Boolean
        Dim Result As Boolean
        '  >>SEND REQ SERV COMM STATUS REG# 55 - 4 cmd + 5 par + 6 addr
        '					 31 Feb 04 20:48:34.758: Serial buffer in byte: 02 43 00 BF
        '					 31 Feb 04 20:48:34.803: Serial buffer in byte: 04 02 02 08
        buffTX(0) = &H2      'lng 1cmd + 1 byte + chk
        buffTX(1) = cmd43
        buffTX(2) = &H0     'read serv sta reg
        Result = Invia()
        'buffRX(0)=lng 115
        'buffRX(1)=check
        If Result Then Result = (buffRX(0) = &H1)  'rx 1
        If Result Then
            ' Status bits are 1 for transfer busy, 2 for reply received and 4 for error. Callers
            ' pass Nothing for bitTX and wait on bitRX.
            bitTX = (buffRX(1) And &H1) <> 0 ' ser comm 0x55 tx busy
            bitRX = (buffRX(1) And &H2) <> 0 ' got servo comm resp
            bitERROR = (buffRX(1) And &H4) <> 0 ' error
        End If

        Return Result
    End Function

    ''' <summary>
    ''' This holds the state of one OpenFlash/CloseFlash cycle. Aperta is set after the reads in
    ''' OpenFlash, and Chiusa after a successful CloseFlash. Buffer spans Banchi whole banks of 1024
    ''' bytes from BaseBanchi, and Cambiato has one flag per 64 bytes.
    ''' </summary>
    Private Class FlashData
        Public Aperta As Boolean = False
        Public Chiusa As Boolean = False
        Public BaseBanchi As UInt32
        Public Indirizzo As UInt32
        Public Dimensione As UInt32
        Public Banchi As UInt32
        Public Buffer() As Byte
        Public Cambiato() As Boolean
    End Class
    Private Enum tipoporta
        tipoNONE = 0
        tipoRS = 1
        tipoUSB = 2
        tipoETH = 3
    End Enum
End Class
