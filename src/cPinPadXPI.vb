Option Explicit On
Imports System.IO.Ports
Imports Thread = System.Threading.Thread
''' <summary>
''' Drives a PIN pad attached to a serial port. Each public operation frames commands as STX, body,
''' ETX and a check character, and reports its outcome through the Boolean result plus CodError and
''' MsgError rather than by throwing. All methods share SPort, nError and sError, so the result
''' fields always describe the most recent call.
''' </summary>
Public Class cPinPadXPI

    ''' <summary>
    ''' Supplies, through its LRC method, the check character appended to every framed command;
    ''' RespuestaComando also uses it to test the last character of each reply.
    ''' </summary>
    Private objPPEst As New PinPad.cPPEstandar
    ''' <summary>
    ''' Converts between hex-digit text, raw characters and byte arrays. Every TLV payload and every
    ''' serial read and write passes through it.
    ''' </summary>
    Private objCadena As New PinPad.cCadena
    ''' <summary>
    ''' Provides the configuration command bodies used for the terminal currency update and for the
    ''' frames built in PruebaComando.
    ''' </summary>
    Private objXPIConfig As New PinPad.cXPIConfig
    ''' <summary>
    ''' One port object serves every call. AbrirPuerto reconfigures and reopens it each time, so
    ''' settings applied anywhere else are lost on the next open.
    ''' </summary>
    Private SPort As New System.IO.Ports.SerialPort

    ''' <summary>
    ''' Outcome codes exposed through CodError. Most operations start at ppNOAprobado, and their
    ''' failure exits turn any leftover ppAprobado back into ppNOAprobado.
    ''' </summary>
    Public Enum PinPadError
        ppError
        ppAprobado
        ppNOAprobado
        ppCancel
        ppTimeOut
    End Enum

    Private Enum PinPadResp
        prNAK
        prACK
        prSI
        prNO
    End Enum

    ''' <summary>
    ''' Tells RespuestaComando how to find the payload length in a reply. tlNo means there is no
    ''' length field. tlDecx2 reads decimal digits that count bytes and doubles them into hex
    ''' characters. tlCarToHD reads a binary length through CarToHexDec.
    ''' </summary>
    Private Enum TipoLenData
        tlNo
        tlDecx2
        tlCarToHD
    End Enum

    ''' <summary>
    ''' Seconds allowed for writes, acknowledgements and ordinary replies. It is compared against
    ''' differences of the VB Timer, which counts seconds.
    ''' </summary>
    Private Const TimeOut As Integer = 15
    ''' <summary>
    ''' Longer reply window, in seconds, used for the chip commands C31, C33 and C34, whose replies
    ''' arrive only after card interaction.
    ''' </summary>
    Private Const TimeOutEMv As Integer = 45

    ''' <summary>
    ''' Polled by every wait loop; once it is set, sends and reads stop at their next check and
    ''' report ppCancel. Most operations clear it on entry, so only a request made while a call is
    ''' running takes effect.
    ''' </summary>
    Private bCancelar As Boolean
    ''' <summary>
    ''' Appended to "COM" when the port opens, so the default targets COM1.
    ''' </summary>
    Private nPuerto As Integer = 1
    Private sError As String
    Private nError As PinPadError
    ''' <summary>
    ''' Stage marker that callers can poll through CodProceso while a card or PIN operation runs.
    ''' Each of those operations resets it to ppInactivo in its cleanup.
    ''' </summary>
    Private nProceso As PinPadProceso = PinPadProceso.ppInactivo
    ''' <summary>
    ''' When True, the low-level send and receive helpers copy their timeout or cancel errors into
    ''' sError and nError. Cleanup blocks set it to False around CancelarSESION and LiberarTARJETA,
    ''' so those follow-up commands cannot overwrite the error of the main operation.
    ''' </summary>
    Private bHeredarError As Boolean


    ''' <summary>
    ''' True while LeerCHIP, LeerCHIPARQC, RespuestaCHIP or LeerCADENA holds the port. While it is
    ''' set, helpers such as MostrarMsg, LeerBANDA, LeerEMVTag and LiberarTARJETA reuse the open
    ''' port instead of opening and closing their own.
    ''' </summary>
    Private bConectado As Boolean
    ''' <summary>
    ''' Set by callers. After a successful IngresarPINV2 it makes the pad show a fixed removal
    ''' message instead of ending the session.
    ''' </summary>
    Private bLecturaCHIP As Boolean
    Private bModoPrueba As Boolean
    ''' <summary>
    ''' When True, stripe status 01 is rejected and the three-track parse is always used. When
    ''' False, status 01 is accepted and short data gets the single-track parse.
    ''' </summary>
    Private bBandaControl As Boolean
    ''' <summary>
    ''' LeerCHIP, LeerCHIPARQC and IngresarPINV2 compare it with one fixed identifier on entry. Any
    ''' other value makes them return False with "ERROR en Comando" before the port is touched.
    ''' </summary>
    Private sProductoID As String

    Public WriteOnly Property ProductoID() As String
        Set(ByVal value As String)
            sProductoID = value
        End Set
    End Property

    Public WriteOnly Property Puerto() As Integer
        Set(ByVal value As Integer)
            nPuerto = value
        End Set
    End Property

    ''' <summary>
    ''' Returns nError as a number. After LeerCHIP stores a raw C31 status, this is the pad's
    ''' numeric code rather than a PinPadError member.
    ''' </summary>
    Public ReadOnly Property CodError() As Integer
        Get
            Return nError
        End Get
    End Property

    Public ReadOnly Property MsgError() As String

        Get
            Return sError
        End Get
    End Property

    Public WriteOnly Property Cancelar() As Boolean
        Set(ByVal value As Boolean)
            bCancelar = value
        End Set
    End Property

    Public WriteOnly Property LecturaCHIP() As Boolean
        Set(ByVal value As Boolean)
            bLecturaCHIP = value
        End Set
    End Property

    Public WriteOnly Property BandaControl() As Boolean
        Set(ByVal value As Boolean)
            bBandaControl = value
        End Set
    End Property

    Public Enum PinPadProceso
        ppInactivo
        ppAbrirPuerto
        ppComandoCHIP
        ppComandoBANDA
        ppComandoPIN
    End Enum

    Public ReadOnly Property CodProceso() As PinPadProceso
        Get
            Return nProceso
        End Get
    End Property

    ''' <summary>
    ''' Closes the port if it is open, then reopens COMn at 9600 baud, 8 data bits, no parity, one
    ''' stop bit and no handshake. A port that cannot be opened makes Open throw, so callers rely on
    ''' their On Error handlers; the False branch covers only an Open that returns without opening.
    ''' </summary>
    Private Function AbrirPuerto() As Boolean
        Dim bResp As Boolean = False
        With SPort
            If .IsOpen Then
                Call .Close()
            End If

            .PortName = "COM" & nPuerto
            .DataBits = 8
            .BaudRate = 9600
            .Parity = System.IO.Ports.Parity.None
            .StopBits = System.IO.Ports.StopBits.One
            .ReadBufferSize = 1024
            .WriteBufferSize = 1024
            .Handshake = System.IO.Ports.Handshake.None
            .Open()
            If .IsOpen Then
                bResp = True
            Else
                nError = PinPadError.ppError
                sError = "ERROR al Abrir Puerto " & nPuerto
            End If
        End With
        Return bResp
    End Function

    ''' <summary>
    ''' Pauses 200 ms before closing and 100 ms after. Any exception is swallowed, so it can be
    ''' called on a port that is already closed without raising.
    ''' </summary>
    Public Sub CerrarPuerto()
        Try
            Thread.Sleep(200)
            If SPort.IsOpen Then SPort.Close()
            Thread.Sleep(100)
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes the Z8 frame directly instead of going through ProcesarComando, so there is no
    ''' resend. A single wait of up to TimeOut seconds for ACK decides success; NAK, EOT or silence
    ''' leave ppNOAprobado.
    ''' </summary>
    Public Function CargarPROMPT() As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String

        sError = ""
        nError = PinPadError.ppNOAprobado
        On Error GoTo L1
        If AbrirPuerto() = False Then Exit Function

        Datos = "Z8NEW AGE DATA" & Chr(ETX)
        ' This framing pattern is used throughout. The check character covers the body including
        ' ETX but not the leading STX, which is exactly the span RespuestaComando tests on
        ' replies.
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        Call EscribirTextoPuerto(Datos)
        ' Spins until the driver has sent every byte. Unlike the other drain loops, it neither
        ' sleeps nor times out.
        Do Until SPort.BytesToWrite = 0

        Loop

        Datos = ""
        Dim TiempoPP As Single = Timer
        Do
            Datos = Datos & LeerTextoPuerto()
            If InStr(1, Datos, Chr(ACK)) > 0 Then
                nError = PinPadError.ppAprobado
                Exit Do
            ElseIf InStr(1, Datos, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Datos, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop Until Timer - TiempoPP > TimeOut

        If nError = PinPadError.ppAprobado Then
            bResp = True
        Else
            sError = "Comando Cargar PROMPT No Procesado"
        End If

L0:
        Call CerrarPuerto()
        Return bResp
L1:
        nError = PinPadError.ppError
        sError = "ERROR al Cargar PROMPT - " & Err().Number & " " & Err().Description
        GoTo L0
    End Function

    ''' <summary>
    ''' Shows four display lines with S11, each cut to its first 16 characters and separated by FS.
    ''' The reply is a fixed 8-character frame with its status in characters 5-6: 00, 01 and 04
    ''' count as shown, 02 as a user cancel, and anything else as a failure.
    ''' </summary>
    Public Function MostrarMsg(ByVal Msg1 As String, ByVal Msg2 As String, ByVal Msg3 As String, ByVal Msg4 As String) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String

        sError = ""
        nError = PinPadError.ppNOAprobado
        On Error GoTo L3
        If bConectado = False Then
            If AbrirPuerto() = False Then Exit Function
        End If

        Datos = "S11" & Mid(Msg1, 1, 16) & Chr(FS) & Mid(Msg2, 1, 16) & Chr(FS) & Mid(Msg3, 1, 16) & Chr(FS) & Mid(Msg4, 1, 16) & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        If ProcesarComando(Datos) = False Then GoTo L2

        Datos = ""
        Dim CmdResp As String = Chr(STX) & "000"
        CodResp = ""
        ' StrCodResp is empty, so RespuestaComando skips its early status comparison. It collects
        ' all 8 characters and tests the last one as the check character.
        Dim Resp As Boolean = RespuestaComando(CmdResp, 0, 0, TipoLenData.tlNo, 8, 0, 0, TimeOut, CodResp, Datos)
        If Resp = False Then GoTo L2

        CodResp = Mid(Datos, 5, 2)
        Select Case CodResp
            Case "00", "01", "04"
                nError = PinPadError.ppAprobado
            Case "02"
                ' Operacion Cancelada - Usuario
                nError = PinPadError.ppCancel
                sError = "Operacion Cancelada"
            Case Else
                Resp = False
                ' ERROR al Procesar Comando PinPad - MSG
                nError = PinPadError.ppNOAprobado
                sError = "ERROR al Procesar Comando PinPad - MSG"
        End Select

        bResp = Resp
L1:
        ' Closes the port only when this call opened it; inside a chip session the port stays open
        ' for the rest of the sequence.
        If bConectado = False Then Call CerrarPuerto()
        Return bResp
L2:
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - MSG"
        GoTo L1
L3:
        nError = PinPadError.ppError
        sError = "ERROR al Mostrar Msg - " & Err().Number & " " & Err().Description
        GoTo L1
    End Function

    ''' <summary>
    ''' Sends S14 with four 20-character lines and a fixed trailing field. It succeeds as soon as
    ''' the pad accepts the frame; no status reply is read.
    ''' </summary>
    Private Function MostrarMsgFijo(ByVal Msg1 As String, ByVal Msg2 As String, ByVal Msg3 As String, ByVal Msg4 As String) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String

        sError = ""
        nError = PinPadError.ppNOAprobado
        On Error GoTo L2
        If bConectado = False Then
            If AbrirPuerto() = False Then Exit Function
        End If

        Datos = "S14" & Mid(Msg1, 1, 20) & Chr(FS) & Mid(Msg2, 1, 20) & Chr(FS) & Mid(Msg3, 1, 20) & Chr(FS) & Mid(Msg4, 1, 20) & Chr(FS) & "99999" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        If ProcesarComando(Datos) = False Then GoTo L1
        bResp = True
L0:
        If bConectado = False Then Call CerrarPuerto()
        Return bResp
L1:
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - MSG"

        GoTo L0
L2:
        nError = PinPadError.ppError
        sError = "ERROR al Mostrar Msg - " & Err().Number & " " & Err().Description
        GoTo L0

    End Function

    ''' <summary>
    ''' Asks the pad for a card swipe with S20000 and parses the tracks into TagID. With no session
    ''' holding the port, it opens one and replaces TagID with a fresh initialised instance. Inside
    ''' LeerCHIP, the TagID the caller prepared is filled instead.
    ''' </summary>
    Public Function LeerBANDA(ByRef TagID As cTagID) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim bRes As Boolean = False

        Dim i As Integer
        Dim DT As String

        sError = ""
        nError = PinPadError.ppNOAprobado
        bHeredarError = True

        ' Discards any cancel request made before the call.
        Cancelar = False
        On Error GoTo L2

        bResp = False
        If bConectado = False Then
            nProceso = PinPadProceso.ppInactivo
            nProceso = PinPadProceso.ppAbrirPuerto
            If AbrirPuerto() = False Then Exit Function
            TagID = New cTagID
            TagID.Iniciar()
        End If

        nProceso = PinPadProceso.ppComandoBANDA
        Datos = "S20000" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        Dim CmdResp As String = Chr(STX)
        CodResp = ""
        ' PosLen and LenStr are both 0, so the reply ends one character after its first ETX. The
        ' status sits in characters 2-3, right after STX.
        bRes = RespuestaComando(CmdResp, 0, 0, TipoLenData.tlNo, 0, 0, 0, TimeOut, CodResp, Datos)
        If bRes = False Then GoTo L1

        ' Status mapping: 00 means read; 01 is accepted only when BandaControl is off; 02 is a
        ' timeout; 03 is a user cancel. Any other code fails with a stripe error.
        CodResp = Mid(Datos, 2, 2)
        Select Case CodResp
            Case "00"
                ' Banda Leida
                nError = PinPadError.ppAprobado
            Case "01"
                If bBandaControl = False Then
                    nError = PinPadError.ppAprobado
                Else
                    bRes = False
                    ' ERROR al Procesar Comando PinPad - BANDA
                    nError = PinPadError.ppNOAprobado
                    sError = "ERROR al Procesar Comando PinPad - BANDA"
                End If
            Case "02"
                bRes = False
                ' TimeOut
                nError = PinPadError.ppTimeOut
                sError = "ERROR de Comunicacion con PinPad (TimeOut )"
            Case "03"
                bRes = False
                ' Operacion Cancelada por Usuario
                nError = PinPadError.ppCancel
                sError = "Operacion Cancelada"
            Case Else
                bRes = False
                nError = PinPadError.ppNOAprobado
                sError = "ERROR al Procesar Comando PinPad - BANDA"
        End Select

        If bRes = False Then GoTo L1

        ' Drops STX and the two status characters, leaving FS-separated track fields.
        Datos = Mid(Datos, 4)
        '      Banda Leida
        '      Lee tres tracks ( 1 , 2 y 3)-    si bBandaControl = true  (Habilitado)
        '      Lee al menos los Track 1      -  si bBandaControl = false (Deshabilitado)

        If bBandaControl Or (Not bBandaControl And Len(Trim(Datos)) > 25) Then
            ' Banda con Validacion
            i = InStr(1, Datos, Chr(FS))
            ' The validated parse runs when BandaControl is on or the data is longer than 25
            ' characters. Fields arrive as track II, track I, track III, but Banda is assembled as
            ' track I, CR, track II, CR, then track III, CR.
            If i > 1 Then
                DT = Trim(Mid(Datos, 1, i - 1))
                If DT <> "" Then
                    TagID.Banda = DT & Chr(&HD)
                    ' A first character that is not a digit is treated as a start sentinel and the
                    ' last character as an end sentinel, so ";1234=5678?" becomes "1234=5678". A
                    ' field that starts with a digit is kept whole.
                    If Not IsNumeric(Mid(DT, 1, 1)) Then DT = Mid(DT, 2, Len(DT) - 2)
                    TagID.TrackII = DT
                End If
                If i > 0 Then
                    ' The cut happens whenever an FS was found. An empty field, with FS at
                    ' position 1, therefore still advances to the next field while leaving Banda
                    ' unchanged.
                    Datos = Mid(Datos, i + 1)
                End If
                i = InStr(1, Datos, Chr(FS))
                If i > 1 Then
                    DT = Trim(Mid(Datos, 1, i - 1))
                    If DT <> "" Then
                        TagID.Banda = DT & Chr(&HD) & TagID.Banda
                        TagID.TrackI = Mid(DT, 2, Len(DT) - 2)
                    End If
                End If
                If i > 0 Then
                    Datos = Mid(Datos, i + 1)
                End If
                ' Track III is taken only when another FS follows it.
                i = InStr(1, Datos, Chr(FS))
                If i > 1 Then
                    DT = Trim(Mid(Datos, 1, i - 1))
                    If DT <> "" Then
                        TagID.Banda = TagID.Banda & DT & Chr(&HD)
                        TagID.TrackIII = DT
                    End If
                End If
            End If
        Else
            ' Banda Sin Validacion
            i = InStr(1, Datos, Chr(FS))
            If i > 0 Then
                i = InStr(1, Datos, "?")
                If i > 3 Then
                    ' No se procesa TRACK 2
                    DT = Mid(Datos, 3, i - 3)
                    If DT <> "" Then
                        TagID.TrackI = DT
                        TagID.Banda = DT & Chr(&HD)
                    End If

                End If
            End If
        End If

        ' Whichever branch ran, an empty Banda counts as a failed read.
        If TagID.Banda = "" Then
            nError = PinPadError.ppNOAprobado
            sError = "ERROR al Leer Banda"
            GoTo L1
        End If

        bResp = bRes

' Success clears any message left by the parse. When this call owns the port, it ends the pad
' session and closes the port with error inheritance off, so those cleanup commands cannot replace
' the outcome.
L0:
        If bRes Then
            sError = ""
            nError = PinPadError.ppAprobado
        End If
        nProceso = PinPadProceso.ppInactivo
        bHeredarError = False
        If bConectado = False Then
            Call CancelarSESION()
            Call CerrarPuerto()
        End If
        bHeredarError = True
        Return bResp

' Failure exit: keeps a specific message if one was set and never leaves ppAprobado behind.
L1:
        bRes = False
        If nError = PinPadError.ppAprobado Then
            ' ERROR al Procesar Comando PinPad - MSG
            nError = PinPadError.ppNOAprobado
        End If
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - BANDA"
        GoTo L0

L2:
        bRes = False
        nError = PinPadError.ppError
        sError = "ERROR al Leer Banda - " & Err().Number & " " & Err().Description
        GoTo L0
    End Function

    ''' <summary>
    ''' Runs the chip read. It opens the port as a session, sends C30 with terminal data, waits for
    ''' C31, and then keeps the chip result or switches to a stripe read with a fresh TagID. Every
    ''' path after the port opens ends in the shared cleanup, which releases the card or cancels
    ''' according to how far the exchange got, then closes the port and clears bConectado.
    ''' </summary>
    Public Function LeerCHIP(ByRef TagID As cTagID, ByVal Monto As Double, ByVal Moneda As Integer) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CmdC30 As String
        Dim CodRespEMV As String
        Dim bRes As Boolean = False
        Dim RespEMV As String
        Dim AID As String
        Dim bLectura As Boolean
        Dim bEMV As Boolean = False
        Dim bTarjetaPresente As Boolean = False

        sError = ""
        nError = PinPadError.ppNOAprobado
        nProceso = PinPadProceso.ppInactivo
        bHeredarError = True

        Cancelar = False
        bLectura = False


        ' Checked before the port is opened, so on a mismatch nothing is sent and nError stays
        ' ppNOAprobado.
        If sProductoID <> "951DD7B1-072B-4496-845B-22B03D6CA25C" Then
            sError = "ERROR en Comando"
            Exit Function
        End If

        On Error GoTo L6

        bResp = False
        ' Always starts from a new TagID, so whatever the caller passed in is discarded.
        TagID = New cTagID

        ' Leer Parametros del Tag ID y CHIPID
        TagID.Iniciar()

        TagID.TransactionAmountAutorized = Monto
        ' Trim on an Integer yields its decimal text; for example, 123 becomes "123".
        TagID.TransactionCurrencyCode = Trim(Moneda)

        ' Comando C30
        nProceso = PinPadProceso.ppAbrirPuerto
        If AbrirPuerto() = False Then Exit Function
        ' Marks the port as held, so the nested MostrarMsg, LeerEMVTag(s), LeerBANDA and
        ' LiberarTARJETA calls reuse it without closing it.
        bConectado = True

        Datos = "C30"
        ' The C30 payload is a run of C1 elements, each made of a C1 byte, a one-byte length and
        ' that many value bytes. In order: a one-character field, a one-byte field, the date and
        ' the time packed as three bytes each, two more one-byte fields, and a final C1 with
        ' length 0.
        Dim Com As String = Chr(&HC1) & Chr(1) & "%"
        Com = Com & Chr(&HC1) & Chr(&H1) & Chr(&H1)
        Com = Com & Chr(&HC1) & Chr(3) & objCadena.HEXtoASCII(Format(Now(), "yyMMdd"))
        ' The six time digits are packed two per byte. For example, "143005" gives three
        ' characters, matching the length byte 3.
        Com = Com & Chr(&HC1) & Chr(3) & objCadena.HEXtoASCII(Format(Now(), "HHmmss"))
        Com = Com & Chr(&HC1) & Chr(1) & Chr(0)
        Com = Com & Chr(&HC1) & Chr(1) & objCadena.HEXtoASCII(33)
        Com = Com & Chr(&HC1) & Chr(0)
        ' Prefixes a two-byte length built from four hex digits. The payload is 3+3+5+5+3+3+2 = 24
        ' bytes, which gives 00 18.
        Datos = Datos & objCadena.HEXtoASCII(objCadena.DECToHEX(Len(Com), 4)) & Com & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        CmdC30 = Datos

        ' Cancelar Antes de Procesar el Comando
        If bCancelar Then
            ' A cancel arriving after the flag was cleared on entry stops here, before C30 is
            ' sent. bTarjetaPresente is still False, so the cleanup sends no release or cancel
            ' commands.
            sError = "Operacion Cancelada por el Usuario"
            nError = PinPadError.ppCancel
            GoTo L5
        End If
        ' From here on, Intento caps the C30 attempts at two, and bTarjetaPresente lets the
        ' cleanup send release and cancel commands.
        nProceso = PinPadProceso.ppComandoCHIP
        AID = ""
        Dim Intento As Integer = 1
        bTarjetaPresente = True

        Do
            bRes = ProcesarComando(CmdC30)
            If bRes = False Then GoTo L5

            Datos = ""
            Dim CmdResp As String = Chr(STX) & "C31"
            CodRespEMV = ""
            ' The C31 reply carries its status in characters 5-6 and a two-byte binary length in
            ' 7-8. With a length of 20, the frame is 4+2+2+20+2 = 30 characters, including ETX and
            ' the check character.
            bRes = RespuestaComando(CmdResp, 7, 2, TipoLenData.tlCarToHD, 0, 5, 2, TimeOutEMv, CodRespEMV, Datos)
            If bRes = False Then GoTo L5
            bEMV = True
            CodRespEMV = Mid(Datos, 5, 2)
            RespEMV = ""
            ' Only 00 and 21 return True; RespEMV receives the text for the code either way.
            bRes = XPIEMvRespuesta(CodRespEMV, RespEMV)
            TagID.ApplicationIdentifier = ""
            Dim DatosTag As String
            Select Case CodRespEMV
                ' After a 00, the AID and currency tags are read together with C36. After 42 or
                ' 99, only the AID is tried, with C20. AID keeps the last non-empty identifier
                ' across attempts.
                Case "00"
                    ' Lectura de CHIP en Proceso EMV
                    DatosTag = ""
                    LeerEMVTags("4F 5F2A", DatosTag)
                    TagID.CargarTAGPAR(DatosTag)
                    If TagID.ApplicationIdentifier <> "" Then AID = TagID.ApplicationIdentifier
                Case "42", "99" 'lista de parametros vacia o Error en CHIP
                    DatosTag = ""
                    LeerEMVTag("4F00", DatosTag)
                    TagID.ApplicationIdentifier = DatosTag
                    If TagID.ApplicationIdentifier <> "" Then AID = TagID.ApplicationIdentifier
            End Select

            ' Cards with ApplicationIdCard 1, 3 or 4 are read by stripe instead. A fresh TagID
            ' gets the amount and currency again, LeerBANDA runs on the open port after a 500 ms
            ' pause, and its result becomes the final result.
            Select Case TagID.ApplicationIdCard
                Case 1, 3, 4 ' Master - Maestro - Visa - Mas
                    bLectura = True
                    bEMV = False
                    TagID = New cTagID

                    ' Leer Parametros del Tag ID y CHIPID
                    TagID.Iniciar()

                    TagID.TransactionAmountAutorized = Monto
                    TagID.TransactionCurrencyCode = Trim(Moneda)

                    Thread.Sleep(500)
                    bRes = LeerBANDA(TagID)
                    GoTo L2
                Case Else
                    If bRes Then
                        Exit Do
                    End If
                    ' For 42 or 99, the pad shows a removal message and the loop resends C30 once
                    ' more. Any other failing code ends the read, with the numeric code itself
                    ' stored in nError.
                    Select Case CodRespEMV
                        Case "42", "99" 'Lista de Parametros Vacia ' Error en CHIP
                            Thread.Sleep(100)
                            If MostrarMsg("ERROR en Lectura", "CHIP", "Retire TARJETA", "") = False Then GoTo L5
                            nError = PinPadError.ppNOAprobado
                            sError = RespEMV
                        Case Else
                            nError = CInt(CodRespEMV)
                            sError = RespEMV
                            GoTo L5
                    End Select
                    Intento = Intento + 1
                    If Intento > 2 Then Exit Do
            End Select

        Loop

        ' Reached after a successful C31, or after two failed 42/99 attempts.
        If bRes = False Then GoTo L5

        TagID.ApplicationIdentifier = AID
        ' The AID gathered in the loop is set first; then the raw C31 frame is parsed into TagID.
        TagID.CargarTAGC30(Datos)

        ' When the card was not read as chip, the stripe data parsed from C31 must be present.
        If TagID.LecturaCHIP = False Then
            If TagID.Banda = "" Then
                nError = PinPadError.ppNOAprobado
                sError = "ERROR al Leer Banda"
                bRes = False
            Else
                bRes = True
            End If
        Else

            ' Chip reads with ApplicationIdCard 0, 1, 3 or 4 fall through to a stripe read with a
            ' fresh TagID. All other card types keep the chip result and go straight to cleanup.
            Select Case TagID.ApplicationIdCard
                Case 0, 1, 3, 4
                Case Else
                    GoTo L3
            End Select
            bLectura = True
            bEMV = False
            TagID = New cTagID

            ' Leer Parametros del Tag ID y CHIPID
            TagID.Iniciar()

            TagID.TransactionAmountAutorized = Monto
            TagID.TransactionCurrencyCode = Trim(Moneda)

            Thread.Sleep(500)
            bRes = LeerBANDA(TagID)

        End If

L2:
L3:
L4:
        bResp = bRes
        If bRes Then
            sError = ""
            nError = PinPadError.ppAprobado
        End If

        nProceso = PinPadProceso.ppInactivo
        bHeredarError = False
        ' On success, only a non-chip read ends the session; a chip read leaves the pad session
        ' open. On failure after C30: if a C31 reply was received and no stripe read started, the
        ' card is released. Otherwise the session is cancelled, and the card is also released
        ' unless a stripe read was attempted.
        If nError = PinPadError.ppAprobado Then
            If TagID.LecturaCHIP = False Then Call CancelarSESION()
        Else
            If bTarjetaPresente Then
                If bEMV = False Then
                    Call CancelarSESION()
                    If bLectura = False Then Call LiberarTARJETA()
                Else
                    Call LiberarTARJETA()
                End If
            End If
        End If
        Call CerrarPuerto()
        bHeredarError = True
        bConectado = False
        Return bResp

' Failure exit for protocol errors: downgrades any ppAprobado, keeps an existing message, and
' joins the cleanup.
L5:
        bRes = False
        If nError = PinPadError.ppAprobado Then
            ' ERROR al Procesar Comando PinPad - MSG
            nError = PinPadError.ppNOAprobado
        End If
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - CHIP"
        GoTo L4

L6:
        bRes = False
        nError = PinPadError.ppError
        sError = "ERROR al Leer Chip - " & Err().Number & " " & Err().Description
        GoTo L4

    End Function

    ''' <summary>
    ''' Second chip step, working on the TagID the caller passes in. It can first switch the
    ''' terminal currency with a D14 exchange, then sends C32 with the amount and a list of tags to
    ''' return, and loads the C33 reply into TagID. The card is released only on failure.
    ''' </summary>
    Public Function LeerCHIPARQC(ByRef TagID As cTagID, ByVal Monto As Double, ByVal Moneda As Integer) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim bRes As Boolean = False
        Dim RespEMV As String

        sError = ""
        nError = PinPadError.ppNOAprobado
        nProceso = PinPadProceso.ppInactivo
        bHeredarError = True

        Cancelar = False

        If sProductoID <> "951DD7B1-072B-4496-845B-22B03D6CA25C" Then
            sError = "ERROR en Comando"
            Exit Function
        End If

        On Error GoTo L2

        bResp = False
        TagID.TransactionAmountAutorized = Monto
        TagID.TransactionCurrencyCode = Trim(Moneda)


        nProceso = PinPadProceso.ppAbrirPuerto
        If AbrirPuerto() = False Then Exit Function
        bConectado = True

        ' The currency update runs only when the terminal currency differs from the transaction
        ' currency.
        If TagID.TerminalCurrencyCode <> TagID.TransactionCurrencyCode Then
            Datos = objXPIConfig.MVTUpDateVISAMoneda(TagID.TransactionCurrencyCode) & Chr(ETX)
            Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
            bRes = ProcesarComando(Datos)
            If bRes = False Then GoTo L1

            Datos = ""
            Dim CmdResp As String = Chr(STX) & "D14"
            CodResp = "00"
            ' This reply is delimited by ETX, so RespuestaComando does not compare the expected
            ' status; the check that follows the call does.
            bRes = RespuestaComando(CmdResp, 0, 0, TipoLenData.tlNo, 0, 5, 2, TimeOut, CodResp, Datos)
            If bRes = False Then GoTo L1

            CodResp = Mid(Datos, 5, 2)
            If CodResp <> "00" Then
                sError = "Comando D14 NO Procesado"
                GoTo L1
            End If
        End If

        ' Comando C32
        Datos = "C32"
        ' Builds C1 elements: the amount as four binary bytes from eight hex digits, a zero
        ' four-byte second amount, and three one-byte zero fields.
        Dim Com As String = Chr(&HC1) & Chr(4) & objCadena.HEXtoASCII(objCadena.DECToHEX(TagID.TransactionAmount, 8))
        Com = Com & Chr(&HC1) & Chr(4) & objCadena.HEXtoASCII("00000000")
        Com = Com & Chr(&HC1) & Chr(1) & objCadena.HEXtoASCII("00")
        Com = Com & Chr(&HC1) & Chr(1) & objCadena.HEXtoASCII("00")
        Com = Com & Chr(&HC1) & Chr(1) & objCadena.HEXtoASCII("00")
        ' E1 list of requested tags. Its length byte 0A is 10, the byte count of 82, 9C, 9F10,
        ' 9F33, 9F1A and 9F37 (1+1+2+2+2+2).
        Com = Com & objCadena.HEXtoASCII(Replace("E1 0A 82 9C 9F10 9F33 9F1A 9F37", " ", ""))

        Datos = Datos & objCadena.HEXtoASCII(objCadena.DECToHEX(Len(Com), 4)) & Com & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        Dim CmdResp2 As String = Chr(STX) & "C33"
        CodResp = ""
        ' C33 uses the same layout as C31: status in characters 5-6, binary length in 7-8, and the
        ' 45-second window.
        bRes = RespuestaComando(CmdResp2, 7, 2, TipoLenData.tlCarToHD, 0, 5, 2, TimeOutEMv, CodResp, Datos)
        If bRes = False Then GoTo L1

        If bRes Then
            CodResp = Mid(Datos, 5, 2)
            bRes = XPIEMvRespuesta(CodResp, RespEMV)
            If bRes = False Then
                ' XPI - ERROR al Leer Chip - 89 - No hay Parametros 
                sError = RespEMV
                GoTo L1
            End If
        End If
        ' Reached only when XPIEMvRespuesta maps the status to success.
        TagID.CargarTAGC32(Datos)


        ' Reads individual tags back over the open port with C20 and copies several of them into
        ' TagID.
        If bModoPrueba Then
            Datos = ""
            LeerEMVTag("9C00", Datos)
            TagID.TransactionType = Datos
            Datos = ""
            LeerEMVTag("5F2A", Datos)
            TagID.TransactionCurrencyCode = Datos
            Datos = ""
            LeerEMVTag("9F1A", Datos)
            TagID.TerminalCountryCode = Datos
            Datos = ""
            LeerEMVTag("9F02", Datos)
            Datos = ""
            LeerEMVTag("9F03", Datos)
            Datos = ""
            Datos = ""
            LeerEMVTag("9F40", Datos)
            TagID.AdditionalTerminalCapabilities = Datos
            Datos = ""
            LeerEMVTag("9F0F", Datos)
            TagID.IssuerActionCode = Datos
        End If


L0:
        bResp = bRes

        Debug.Print(TagID.ToTexto)

        If bRes Then
            sError = ""
            nError = PinPadError.ppAprobado
        End If

        ' XPI - ERROR al Leer Chip - 42 - Lista de Parametros Vacia 
        ' XPI - ERROR al Leer Chip - 99 - No hay AID o Error al Inicializar Lectura de CHIP 
        ' XPI - ERROR al Leer Chip - 89 - No hay Parametros 
        'Terminal Rejection Response : To be processed online if possible; if 4F not present use default AID 
        'C31 response code 42: The library must be Inicializated

        nProceso = PinPadProceso.ppInactivo
        bHeredarError = False
        ' Only a failed request releases the card; the port is closed either way.
        If nError <> PinPadError.ppAprobado Then
            Call LiberarTARJETA()
        End If

        Call CerrarPuerto()
        bHeredarError = True
        bConectado = False
        Return bResp

L1:
        bRes = False
        If nError = PinPadError.ppAprobado Then
            ' ERROR al Procesar Comando PinPad - MSG
            nError = PinPadError.ppNOAprobado
        End If
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - CHIP"
        GoTo L0

L2:
        bRes = False
        nError = PinPadError.ppError
        sError = "ERROR al Leer Chip - " & Err().Number & " " & Err().Description
        GoTo L0

    End Function

    ''' <summary>
    ''' Reads one tag with C20, sending "01" followed by the tag id. The reply has its status in
    ''' characters 5-6 and a three-digit decimal byte count in 7-9, and the value starts at
    ''' character 10 as hex text. A count of "007" yields 14 characters.
    ''' </summary>
    Public Function LeerEMVTag(ByVal TagStrID As String, ByRef TagCadena As String) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim LenDato As Long
        Dim bRes As Boolean = False

        TagCadena = ""
        sError = ""
        nError = PinPadError.ppNOAprobado

        Cancelar = False
        On Error GoTo L2

        bResp = False
        ' Uses the session port when one is held; otherwise it opens and closes its own.
        If bConectado = False Then
            If AbrirPuerto() = False Then Exit Function
        End If

        Datos = "C2001" & TagStrID & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        ' With "00" expected and a length field present, a different status makes RespuestaComando
        ' return the short frame early. The code check below then reports "Comando Invalido".
        bRes = RespuestaComando(Chr(STX) & "C20", 7, 3, TipoLenData.tlDecx2, 0, 5, 2, TimeOut, "00", Datos)
        If bRes Then
            CodResp = Mid(Datos, 5, 2)
            If CodResp = "00" Then
                LenDato = Val(Mid(Datos, 7, 3)) * 2
                TagCadena = Mid(Datos, 10, LenDato)
            Else
                sError = "ERROR XPI - Comando Invalido"
                bRes = False
            End If

        End If

        bResp = bRes
L0:
        ' A cancel seen during the exchange also ends the pad session.
        If nError = PinPadError.ppCancel Then
            Call CancelarSESION()
            sError = "Operacion Leer CHIP Cancelada"
        End If

        If bConectado = False Then
            Call CerrarPuerto()
        End If
        Return bResp

L1:
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - CHIP"
        GoTo L0

L2:
        nError = PinPadError.ppError
        sError = "ERROR al Leer Chip - " & Err().Number & " " & Err().Description
        GoTo L0

    End Function


    ''' <summary>
    ''' Reads several tags in one C36 request. The space-separated ids are packed into bytes,
    ''' wrapped as E1 plus a one-byte length, and prefixed with a two-byte total. For "4F 5F2A" that
    ''' is 3 tag bytes, a 5-byte E1 block, and the prefix 00 05.
    ''' </summary>
    Public Function LeerEMVTags(ByVal TagStrID As String, ByRef TagCadena As String) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim LenDato As Long
        Dim bRes As Boolean = False

        TagCadena = ""
        sError = ""
        nError = PinPadError.ppNOAprobado

        Cancelar = False
        On Error GoTo L2

        bResp = False
        If bConectado = False Then
            If AbrirPuerto() = False Then Exit Function
        End If


        Datos = "C36"

        Dim LenTag As String = objCadena.HEXtoASCII(Replace(TagStrID, " ", ""))
        LenTag = objCadena.HEXtoASCII("E1") & objCadena.HEXtoASCII(objCadena.DECToHEX(Len(LenTag), 2)) & LenTag

        Datos = Datos & objCadena.HEXtoASCII(objCadena.DECToHEX(Len(LenTag), 4)) & LenTag & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        bRes = RespuestaComando(Chr(STX) & "C36", 7, 2, TipoLenData.tlCarToHD, 0, 5, 2, TimeOut, "00", Datos)
        If bRes Then
            CodResp = Mid(Datos, 5, 2)
            If CodResp = "00" Then
                ' The binary length in characters 7-8 is used directly as a character count from
                ' position 9, unlike LeerEMVTag, which doubles a decimal count.
                LenDato = objCadena.CarToHexDec(Mid(Datos, 7, 2))

                TagCadena = Mid(Datos, 9, LenDato)
            Else
                sError = "ERROR XPI - Comando Invalido"
                bRes = False
            End If

        End If

        bResp = bRes
L0:
        If nError = PinPadError.ppCancel Then
            Call CancelarSESION()
            sError = "Operacion Leer CHIP Cancelada"
        End If

        If bConectado = False Then
            Call CerrarPuerto()
        End If
        Return bResp

L1:
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - CHIP"
        GoTo L0

L2:
        nError = PinPadError.ppError
        sError = "ERROR al Leer Chip - " & Err().Number & " " & Err().Description
        GoTo L0

    End Function

    ''' <summary>
    ''' Writes a tag value with C19: the tag id, the value's byte count as three hex digits, then
    ''' the value as hex text. "0102" is 2 bytes, sent as 002. Success needs status 00 in a fixed
    ''' 8-character reply.
    ''' </summary>
    Public Function GrabarTAG(ByVal TagStrID As String, ByVal TagStr As String) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim LenDato As Integer
        Dim bRes As Boolean = False

        sError = ""
        nError = PinPadError.ppNOAprobado

        Cancelar = False
        On Error GoTo L2

        bResp = False
        If bConectado = False Then
            If AbrirPuerto() = False Then Exit Function
        End If

        Datos = "C19" & TagStrID & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(TagStr)), 3) & TagStr & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        bRes = RespuestaComando(Chr(STX) & "C19", 0, 0, 0, 8, 0, 0, TimeOut, "", Datos)
        If bRes Then
            CodResp = Mid(Datos, 5, 2)
            If CodResp = "00" Then
                LenDato = Val(Mid(Datos, 7, 3)) * 2
                TagStr = Mid(Datos, 10, LenDato)
            Else
                sError = "ERROR XPI - Comando Invalido"
                bRes = False
            End If

        End If

        bResp = bRes
L0:

        If bConectado = False Then
            Call CerrarPuerto()
        End If
        Return bResp

L1:
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - CHIP"
        GoTo L0

L2:
        nError = PinPadError.ppError
        sError = "ERROR al Grabar Chip - " & Err().Number & " " & Err().Description
        GoTo L0
    End Function

    ''' <summary>
    ''' Uses the same frame as GrabarTAG, under C21 with a leading "01". Only status 00 counts as
    ''' success.
    ''' </summary>
    Public Function ActualizarTAG(ByVal TagStrID As String, ByVal TagStr As String) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim LenDato As Integer
        Dim bRes As Boolean = False

        sError = ""
        nError = PinPadError.ppNOAprobado

        Cancelar = False
        On Error GoTo L2

        bResp = False
        If bConectado = False Then
            If AbrirPuerto() = False Then Exit Function
        End If

        Datos = "C2101" & TagStrID & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(TagStr)), 3) & TagStr & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        bRes = RespuestaComando(Chr(STX) & "C21", 0, 0, 0, 8, 0, 0, TimeOut, "", Datos)
        If bRes Then
            CodResp = Mid(Datos, 5, 2)
            If CodResp = "00" Then
                LenDato = Val(Mid(Datos, 7, 3)) * 2
                TagStr = Mid(Datos, 10, LenDato)
            Else
                sError = "ERROR XPI - Comando Invalido"
                bRes = False
            End If

        End If

        bResp = bRes
L0:

        If bConectado = False Then
            Call CerrarPuerto()
        End If
        Return bResp

L1:
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - ACT. TAG"
        GoTo L0

L2:
        nError = PinPadError.ppError
        sError = "ERROR al Grabar Chip - " & Err().Number & " " & Err().Description
        GoTo L0
    End Function


    ''' <summary>
    ''' Sends an issuer script with C25: the script id, a fixed "1", the hex length of ScriptData,
    ''' and the data. Success is status 00 in an 8-character reply. A cancel ends the pad session
    ''' only when this call owns the port.
    ''' </summary>
    Public Function GrabarSCRIPT(ByVal ScriptID As String, ByVal ScriptData As String) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim bRes As Boolean = False

        sError = ""
        nError = PinPadError.ppNOAprobado

        Cancelar = False
        On Error GoTo L2

        bResp = False
        If bConectado = False Then
            If AbrirPuerto() = False Then Exit Function
        End If

        Datos = "C25" & ScriptID & "1" & objCadena.DECToHEX(Len(ScriptData), 0) & ScriptData & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        bRes = RespuestaComando(Chr(STX) & "C25", 0, 0, 0, 8, 0, 0, TimeOut, "", Datos)
        If bRes Then
            CodResp = Mid(Datos, 5, 2)
            If CodResp <> "00" Then
                sError = "ERROR XPI - Comando Invalido"
                bRes = False
            End If

        End If

        bResp = bRes
L0:

        If bConectado = False Then
            If nError = PinPadError.ppCancel Then
                Call CancelarSESION()
                sError = "Operacion Leer CHIP Cancelada"
            End If
            Call CerrarPuerto()
        End If
        Return bResp

L1:
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - CHIP"
        GoTo L0

L2:
        nError = PinPadError.ppError
        sError = "ERROR al Grabar Chip - " & Err().Number & " " & Err().Description
        GoTo L0
    End Function


    ''' <summary>
    ''' Returns the host decision to the card. It builds C34 from TagID's response code,
    ''' authorisation code and optional issuer authentication data, then checks the reply. On
    ''' success it also writes issuer script 72 when present. Every path after the port opens
    ''' releases the card and closes the port.
    ''' </summary>
    Public Function RespuestaCHIP(ByVal TagID As cTagID) As Boolean

        Dim bResp As Boolean = False
        Dim Datos, Com, ComPar As String
        Dim CodResp As String
        Dim CodRes As String
        Dim CodRespEMV As String
        Dim RespEMV As String
        Dim bRes As Boolean = False
        Dim nErrorPrevio As Integer
        Dim sErrorPrevio As String
        sError = ""
        nError = PinPadError.ppNOAprobado
        bHeredarError = True

        ' Comando C34
        On Error GoTo L2
        bResp = False

        If AbrirPuerto() = False Then Exit Function
        bConectado = True

        ' Control prefix as hex text: C1 01 with the host-process value as two digits, then C1 01
        ' 01.
        ComPar = "C101" & Format(Val(TagID.HostProcess), "00") & "C10101"
        ' Empty host fields are replaced by fixed defaults of the expected size, 2 bytes for 8A
        ' and 6 for 89, so both tags are always sent.
        If TagID.AuthorizationResponseCode = "" Then
            CodRes = "3030"
        Else
            CodRes = objCadena.ASCIItoHEX(TagID.AuthorizationResponseCode, "")
        End If

        ' Each tag is encoded as its id, a one-byte length and the value. The length counts bytes,
        ' which is half the hex digits, so "3030" gives 02.
        Com = "8A" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(CodRes)), 2) & CodRes

        If TagID.AuthorizationCode = "" Then
            CodRes = "303030303030"
        Else
            CodRes = objCadena.ASCIItoHEX(TagID.AuthorizationCode, "")
        End If

        Com = Com & "89" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(CodRes)), 2) & CodRes

        If TagID.IssuerAuthenticationData <> "" Then
            CodRes = TagID.IssuerAuthenticationData
            Com = Com & "91" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(CodRes)), 2) & CodRes
        End If

        ' E1 wraps the tag list with its byte length. With both defaults the list is 4+8 = 12
        ' bytes (E1 0C), and adding the 6-byte prefix gives a frame length of 20.
        Com = "E1" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(Com)), 2) & Com
        Datos = objCadena.HEXtoASCII(ComPar) & objCadena.HEXtoASCII(Com)
        Datos = "C34" & objCadena.HEXtoASCII(objCadena.DECToHEX(Len(Datos), 4)) & Datos & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        Dim CmdResp As String = Chr(STX) & "C34"
        CodRespEMV = ""
        bRes = RespuestaComando(CmdResp, 7, 2, TipoLenData.tlCarToHD, 0, 5, 2, TimeOutEMv, CodRespEMV, Datos)
        If bRes Then
            CodRespEMV = Mid(Datos, 5, 2)
            bRes = XPIEMvRespuesta(CodRespEMV, RespEMV)
            ' For status 22, 24 and 99, the four characters at 9-12 are a sub-code appended to the
            ' message. 24 and 99 force failure here; 22 already fails in XPIEMvRespuesta.
            Select Case CodRespEMV
                Case "22"
                    CodResp = Mid(Datos, 9, 4)
                    Select Case UCase(CodResp)
                        Case "0091"
                            RespEMV = RespEMV & " - BAD_ICC_RESPONSE"
                        Case "006B"
                            RespEMV = RespEMV & " - CHIP_ERROR"
                        Case "009D"
                            RespEMV = RespEMV & " - NO_ATR"
                        Case "009E"
                            RespEMV = RespEMV & " - INVALID_ATR"
                        Case "006D"
                            RespEMV = RespEMV & " - APPL_NOT_AVAILABLE"
                        Case "0095"
                            RespEMV = RespEMV & " - USE_MAG_CARD"
                        Case "9999"
                            RespEMV = RespEMV & " - EMV_FAILURE"
                    End Select
                Case "24"
                    CodResp = Mid(Datos, 9, 4)
                    Select Case UCase(CodResp)
                        Case "0068"
                            RespEMV = RespEMV & " - CARD_BLOCKED"
                        Case "0069"
                            RespEMV = RespEMV & " - APPL_BLOCKED"
                        Case "6283"
                            RespEMV = RespEMV & " - E_APP_BLOCKED"
                    End Select
                    bRes = False
                Case "99"
                    CodResp = Mid(Datos, 9, 4)
                    Select Case UCase(CodResp)
                        Case "006C"
                            RespEMV = RespEMV & " - BAD_DATA_FORMAT"
                        Case "0070"
                            RespEMV = RespEMV & " - ICC_DATA_MISSING"
                        Case "009C"
                            RespEMV = RespEMV & " - TAG_NOT_SUPPORTED"
                        Case "910E"
                            RespEMV = RespEMV & " - E_WRONG_FUNCTION_CODE"
                    End Select
                    bRes = False
            End Select
            sError = RespEMV
        End If

        Thread.Sleep(50)
        If bRes Then
            ' The error state is saved and restored around GrabarSCRIPT, so the script write
            ' cannot change this method's result or message.
            If TagID.IssuerScript72 <> "" Then
                ' Actualizar TAG 
                nErrorPrevio = nError
                sErrorPrevio = sError
                Call GrabarSCRIPT("72", TagID.IssuerScript72)
                Thread.Sleep(50)
                nError = nErrorPrevio
                sError = sErrorPrevio
            End If
        End If

        bResp = bRes

L0:
        If bRes Then
            nError = PinPadError.ppAprobado
            sError = ""
        End If
        ' Release and close run with error inheritance off, so they cannot overwrite the outcome.
        bHeredarError = False
        Call LiberarTARJETA()
        Call CerrarPuerto()
        bHeredarError = True
        bConectado = False
        Return bResp

L1:
        bRes = False
        If nError = PinPadError.ppAprobado Then
            ' ERROR al Procesar Comando PinPad - MSG
            nError = PinPadError.ppNOAprobado
        End If
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - CHIP"
        GoTo L0

L2:
        bRes = False
        nError = PinPadError.ppError
        sError = "ERROR al Actualizar Respuesta Chip - " & Err().Number & " " & Err().Description
        GoTo L0

    End Function

    ''' <summary>
    ''' Sends I02; success is "0" at character 5 of a 7-character reply. Once the port is available,
    ''' the session is cancelled afterwards in every case. sError is not reset on entry.
    ''' </summary>
    Public Function LiberarTARJETA() As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim bRes As Boolean

        On Error GoTo L1

        If bConectado = False Then
            If AbrirPuerto() = False Then Exit Function
        End If

        Datos = "I02" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        Cancelar = False
        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L0

        Datos = ""
        bRes = RespuestaComando(Chr(STX) & "I02", 0, 0, 0, 7, 0, 0, TimeOut, "", Datos)
        If bRes Then
            CodResp = Mid(Datos, 5, 1)
            bRes = CodResp = "0"
        End If

        bResp = bRes
L0:

        CancelarSESION()
        If bConectado = False Then
            Call CerrarPuerto()
        End If

        Return bResp

L1:
        nError = PinPadError.ppError
        sError = "ERROR al Liberar Tarjeta - " & Err().Number & " " & Err().Description
        GoTo L0

    End Function

    ''' <summary>
    ''' Sends I050 and returns True only when the 7-character I05 reply has "1" at character 5. Any
    ''' failure just returns False.
    ''' </summary>
    Public Function TarjetaPRESENTE() As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim bRes As Boolean

        On Error GoTo L1

        If bConectado = False Then
            If AbrirPuerto() = False Then Exit Function
        End If


        Datos = "I050" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L0

        Datos = ""
        bRes = RespuestaComando(Chr(STX) & "I05", 0, 0, 0, 7, 0, 0, TimeOut, "", Datos)
        If bRes Then
            CodResp = Mid(Datos, 5, 1)
            bRes = CodResp = "1"
        End If

        bResp = bRes
L0:

        If bConectado = False Then
            Call CerrarPuerto()
        End If

        Return bResp

L1:
        nError = PinPadError.ppError
        sError = "ERROR al Liberar Tarjeta - " & Err().Number & " " & Err().Description
        GoTo L0

    End Function

    ''' <summary>
    ''' Opens the port as a session and sends S6801, reading the reply up to ETX. The status in
    ''' characters 2-3 is mapped the same way as in MostrarMsg. Every path after opening closes the
    ''' port and clears bConectado.
    ''' </summary>
    Public Function LeerCADENA() As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim bRes As Boolean = False

        sError = ""
        nError = PinPadError.ppNOAprobado

        Cancelar = False
        On Error GoTo L2

        bResp = False
        If AbrirPuerto() = False Then Exit Function
        bConectado = True

        Datos = "18" & Chr(SO)
        Datos = Chr(SI) & Datos & Chr(objPPEst.LRC(Datos))

        Datos = "90123456789101112101234567891011121314" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        Datos = "S67014580552701005852" & Chr(FS) & "0" & Chr(FS) & "120" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        ' Each earlier assignment replaces Datos, so the frame passed to ProcesarComando is this
        ' S6801 one.
        Datos = "S6801" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        Dim CmdResp As String = Chr(STX)
        CodResp = ""
        bRes = RespuestaComando(CmdResp, 0, 0, TipoLenData.tlNo, 0, 0, 0, TimeOut, CodResp, Datos)
        If bRes = False Then GoTo L1

        CodResp = Mid(Datos, 2, 2)
        Select Case CodResp
            Case "00", "01", "04"
                nError = PinPadError.ppAprobado
            Case "02"
                nError = PinPadError.ppCancel
                sError = "Operacion Cancelada"
            Case Else
                bRes = False
                nError = PinPadError.ppNOAprobado
                sError = "ERROR al Procesar Comando PinPad - MSG"
        End Select

        bResp = bRes

L1:
        If nError = PinPadError.ppCancel Then
            sError = "Operacion Leer BANDA Cancelada"
        End If

        Call CerrarPuerto()
        bConectado = False
        Return bResp

L2:
        nError = PinPadError.ppError
        sError = "ERROR al Leer Banda - " & Err().Number & " " & Err().Description
        GoTo L1
    End Function

    ''' <summary>
    ''' Captures a PIN entry with Z62. Without a working key, it first reads the pad serial with
    ''' S95, and the PIN reply carries a key serial number ahead of the PIN field. With a working
    ''' key, the PIN field comes first. Outputs are cleared on entry, so a failure leaves them
    ''' empty.
    ''' </summary>
    Public Function IngresarPINV2(ByVal NroTarjeta As String, ByVal ClaveTrabajo As String, ByVal Mensaje1 As String, ByVal Mensaje2 As String, _
        ByRef NroPIN As String, ByRef KeySerialNumber As String, ByRef PPSerialNumber As String) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim CodResp As String
        Dim bRes As Boolean = False

        sError = ""
        nError = PinPadError.ppNOAprobado
        nProceso = PinPadProceso.ppInactivo
        If sProductoID <> "951DD7B1-072B-4496-845B-22B03D6CA25C" Then
            sError = "ERROR en Comando"
            Exit Function
        End If

        On Error GoTo L2

        bResp = False

        NroPIN = "" : KeySerialNumber = "" : PPSerialNumber = ""

        If AbrirPuerto() = False Then Exit Function

        If Trim(ClaveTrabajo) = "" Then
            Datos = "S95" & Chr(ETX)
            Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
            bRes = ProcesarComando(Datos)
            If bRes = False Then GoTo L1

            Datos = ""
            Dim CmdResp As String = Chr(STX)
            CodResp = "00"
            ' The S95 reply is a fixed 95-character frame with its status in characters 2-3. With
            ' 00, the pad serial is the 16 characters from position 48, trimmed.
            bRes = RespuestaComando(CmdResp, 0, 0, TipoLenData.tlNo, 95, 2, 2, TimeOut, CodResp, Datos)
            If bRes = False Then GoTo L1
            If CodResp <> "00" Then
                sError = "No hay datos del Numero Serial en el PinPad"
                GoTo L1
            End If
            CodResp = Mid(Datos, 2, 2)
            If CodResp = "00" Then
                PPSerialNumber = Trim(Mid(Datos, 48, 16))
            End If
        End If

        ' Frame body: card number, FS, working key, a fixed option field, first message, FS,
        ' second message, FS, and a fixed processing text.
        Datos = "Z62." & NroTarjeta & Chr(FS) & Trim(ClaveTrabajo) & "0412N" & Mensaje1 & Chr(FS)
        Datos = Datos & Mensaje2 & Chr(FS) & "Procesando" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        nProceso = PinPadProceso.ppComandoPIN
        bRes = ProcesarComando(Datos)
        If bRes = False Then GoTo L1

        Datos = ""
        Dim CmdResp2 As String = Chr(STX) & "71"
        CodResp = ""
        ' The reply starts with STX "71" and is read up to ETX; its fourth character is the pad's
        ' result code.
        bRes = RespuestaComando(CmdResp2, 0, 0, TipoLenData.tlNo, 0, 0, 0, TimeOut, CodResp, Datos)
        If bRes Then
            ' The result text goes straight into sError; code 0 is the only success.
            bRes = XPIPINRespuesta(Mid(Datos, 4, 1), sError)
            If bRes Then

                bRes = False
                If Asc(Mid(Datos, 1, 1)) = STX And Mid(Datos, 2, 2) = "71" Then
                    ' Without a working key, the reply holds "F" plus 15 key-serial characters
                    ' from position 5 and 16 PIN characters from position 20. With a key, the 16
                    ' PIN characters start at position 5. A blank PIN field counts as failure.
                    If Trim(ClaveTrabajo) = "" Then
                        KeySerialNumber = "F" & Mid(Datos, 5, 15)
                        NroPIN = Mid(Datos, 20, 16)
                    Else
                        KeySerialNumber = ""
                        NroPIN = Mid(Datos, 5, 16)
                    End If
                    If Trim(NroPIN) <> "" Then
                        bRes = True
                        nError = PinPadError.ppAprobado
                        sError = ""
                    Else
                        nError = PinPadError.ppNOAprobado
                        sError = "ERROR en Ingreso de PIN"
                    End If
                Else
                    nError = PinPadError.ppNOAprobado
                    sError = "ERROR en Ingreso de PIN"
                End If
            Else
                nError = PinPadError.ppNOAprobado
            End If
        Else
            If nError = PinPadError.ppCancel Then
                sError = "Operacion Ingreso PIN Cancelada"
            Else
                sError = "ERROR en Ingreso de PIN"
            End If
        End If

        bResp = bRes
L0:
        If bRes Then
            sError = ""
            nError = PinPadError.ppAprobado
        End If

        nProceso = PinPadProceso.ppInactivo
        bHeredarError = False
        ' In chip mode, a successful PIN leaves the session open and shows the removal message.
        ' MostrarMsgFijo opens and closes the port itself because this method never sets
        ' bConectado. Outside chip mode, the session is cancelled.
        If bLecturaCHIP Then
            If bRes Then
                Call MostrarMsgFijo("", "No", "Retire Tarjeta", "")
            End If
        Else
            Call CancelarSESION()
        End If

        Call CerrarPuerto()
        bHeredarError = True
        bConectado = False
        Return bResp

L1:
        bRes = False
        If nError = PinPadError.ppAprobado Then
            ' ERROR al Procesar Comando PinPad - MSG
            nError = PinPadError.ppNOAprobado
        End If
        If Trim(sError) = "" Then sError = "ERROR de Comunicacion con PinPad - PIN"
        GoTo L0

L2:
        bRes = False
        nError = PinPadError.ppError
        sError = "ERROR al Ingresar PIN - " & Err().Number & " " & Err().Description
        GoTo L0

    End Function


    ''' <summary>
    ''' Same as IngresarPINV2, with the pad serial discarded.
    ''' </summary>
    Public Function IngresarPIN(ByVal NroTarjeta As String, ByVal ClaveTrabajo As String, ByVal Mensaje1 As String, ByVal Mensaje2 As String, _
          ByRef NroPIN As String, ByRef KeySerialNumber As String) As Boolean
        Dim PPSerialNumber As String = ""
        Return IngresarPINV2(NroTarjeta, ClaveTrabajo, Mensaje1, Mensaje2, NroPIN, KeySerialNumber, PPSerialNumber)
    End Function


    ''' <summary>
    ''' Builds configuration and key-block frames from objXPIConfig and objCadena with the usual
    ''' STX, ETX and check-character framing; runtime errors set ppError and run the session
    ''' cleanup.
    ''' </summary>
    Public Sub PruebaComando()
        Dim Com As String
        Dim bRes As Boolean
        On Error GoTo L1

        Com = objXPIConfig.ESTUpDate & Chr(ETX)
        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))

        Com = objXPIConfig.MVTUpDate & Chr(ETX)
        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))

        Com = objXPIConfig.EESTCreate & Chr(ETX)
        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))

        Com = objXPIConfig.EESTUpDate & Chr(ETX)
        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))

        Com = objXPIConfig.EMVTCreate & Chr(ETX)
        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))

        Com = objXPIConfig.EMVTUpDate & Chr(ETX)
        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))

        Com = objXPIConfig.CardReaderInitialize & Chr(ETX)
        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))

        Com = objXPIConfig.EMVAdditionalInfo & Chr(ETX)
        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))

        Com = objCadena.HEXtoASCII(Replace("KEY_BLOCK_1_HEX_PLACEHOLDER", " ", ""))
        Com = Com & Chr(ETX)
        Com = objCadena.HEXtoASCII(Replace("KEY_BLOCK_2_HEX_PLACEHOLDER", " ", ""))
        Com = Com & Chr(ETX)

        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))
        Exit Sub
L0:
        If bRes Then
            sError = ""
            nError = PinPadError.ppAprobado
        End If
        bHeredarError = False

        Call CancelarSESION()
        Call CerrarPuerto()
        bHeredarError = True
        bConectado = False
        Exit Sub
L1:
        bRes = False
        nError = PinPadError.ppError
        sError = "ERROR en Prueba Comando - " & Err().Number & " " & Err().Description
        GoTo L0

    End Sub

    ''' <summary>
    ''' Writes a single control character (ACK, NAK or EOT) and waits for it to drain, stopping on a
    ''' cancel or after TimeOut seconds. On Error Resume Next skips any runtime error.
    ''' </summary>
    Private Sub NotificarComando(ByVal CarComando As String)
        'Sub que Notifica el PinPad de las Acciones
        On Error Resume Next

        Call EscribirTextoPuerto(CarComando)
        Dim ETmp As Single = Timer
        Do Until SPort.BytesToWrite = 0
            System.Threading.Thread.Sleep(50)
            If bCancelar Then
                sError = "Operacion Cancelada por el Usuario"
                nError = PinPadError.ppCancel
                Exit Do
            ElseIf Timer - ETmp > TimeOut Then
                sError = "ERROR de Comunicacion con PinPad (TimeOut )"
                nError = PinPadError.ppTimeOut
                Exit Do
            End If
        Loop
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Sends a frame and waits for the pad to accept it, resending up to three times. ACK or SI
    ''' counts as accepted. EOT also ends the wait as accepted but records ppCancel. NAK, or TimeOut
    ''' seconds of silence, triggers a resend. A cancel request or a failed send returns False at
    ''' once.
    ''' </summary>
    Private Function ProcesarComando(ByVal StrComando As String) As Boolean
        Dim bResp As Boolean = False
        Dim StrResp As String
        Dim i As Integer
        Dim bEnvio As Boolean

        Dim Intento1 As Integer = 1

        Dim pError As Integer = 2
        Dim sErrorEnvio As String = ""
        Dim bMsg As Boolean
        Dim ETmp As Single


        For i = 1 To 3
            bEnvio = EnviarComando(StrComando)
            If bEnvio = False Then Exit Function

            StrResp = ""
            ETmp = Timer
            bMsg = False

            Do
                StrResp = StrResp & LeerTextoPuerto()

                If InStr(1, StrResp, Chr(ACK)) > 0 Then
                    bMsg = True
                    Exit Do

                ElseIf InStr(1, StrResp, Chr(SI)) > 0 Then
                    bMsg = True
                    Exit Do

                ElseIf InStr(1, StrResp, Chr(NAK)) > 0 Then
                    ' NAK and timeout only record a pending error. It reaches sError after the
                    ' last attempt, and only when error inheritance is on.
                    sErrorEnvio = "ERROR en Formato Mensaje"
                    pError = PinPadError.ppError
                    Exit Do

                ElseIf InStr(1, StrResp, Chr(EOT)) > 0 Then
                    sError = "Operacion Cancelada por el Usuario"
                    nError = PinPadError.ppCancel
                    bMsg = True
                    Exit Do

                ElseIf bCancelar Then
                    sError = "Operacion Cancelada por el Usuario"
                    nError = PinPadError.ppCancel
                    Exit Function
                End If

                Thread.Sleep(50)

                If Timer - ETmp > TimeOut Then
                    sErrorEnvio = "ERROR de Comunicacion con PinPad (TimeOut )"
                    pError = PinPadError.ppTimeOut
                    Exit Do
                End If
            Loop

            ' Intento1 counts failed attempts; the third failure leaves the loop, so the frame
            ' goes out at most three times.
            If bMsg Then Exit For

            ' ERROR de PinPad 
            Intento1 = Intento1 + 1
            If Intento1 > 3 Then Exit For

            Debug.Print("ERROR Enviar Comando - Se envio mensaje mas de 1 Vez")
            Debug.Print("CADENA " & objCadena.ASCIItoHEX(StrResp, " "))
            Thread.Sleep(50)
        Next

        If bMsg = False Then
            If bHeredarError Then
                sError = sErrorEnvio
                nError = pError
            End If
        End If
        bResp = bMsg
        Return bResp
    End Function

    ''' <summary>
    ''' Writes the frame in 51-character chunks and waits for each one to leave the driver buffer; a
    ''' 120-character frame goes out as 51, 51 and 18. The TimeOut window starts once for the whole
    ''' frame, not per chunk.
    ''' </summary>
    Private Function EnviarComando(ByVal StrComando As String) As Boolean
        Dim ETmp As Single
        Dim bResp As Boolean = False
        Dim StrRes As String = ""
        Dim CmdSend As String

        ETmp = Timer

        ' The read only empties the receive buffer, so leftover bytes cannot be taken as this
        ' command's reply.
        StrRes = LeerTextoPuerto
        Do While Len(StrComando) > 0
            CmdSend = Mid(StrComando, 1, 51)
            EscribirTextoPuerto(CmdSend)
            StrComando = Mid(StrComando, 52)
            Do Until SPort.BytesToWrite = 0
                System.Threading.Thread.Sleep(50)
                If bCancelar Then
                    If bHeredarError Then
                        sError = "Operacion Cancelada por el Usuario"
                        nError = PinPadError.ppCancel
                    End If
                    Exit Function
                ElseIf Timer - ETmp > TimeOut Then
                    If bHeredarError Then
                        sError = "ERROR de Comunicacion con PinPad (TimeOut)"
                        nError = PinPadError.ppTimeOut
                    End If
                    Exit Function
                End If
            Loop
        Loop
        bResp = True
        Return bResp
    End Function

    ''' <summary>
    ''' Collects one reply frame. StrIni is the expected start (STX plus command letters). PosLen
    ''' and LenCarLen locate a length field decoded according to TipLen, and LenStr is a fixed total
    ''' length. PosCodResp and LenCodResp locate the status, TimeCmd is the window in seconds, and
    ''' StrCodResp is an expected status. A valid frame is ACKed and returned in StrRespuesta.
    ''' </summary>
    Private Function RespuestaComando(ByVal StrIni As String, ByVal PosLen As Long, ByVal LenCarLen As Integer, ByVal TipLen As TipoLenData, ByVal LenStr As Long, _
        ByVal PosCodResp As Long, ByVal LenCodResp As Integer, ByVal TimeCmd As String, _
        ByRef StrCodResp As String, ByRef StrRespuesta As String) As Boolean
        Dim bResp As Boolean = False
        Dim Respuesta As String
        Dim LRC As String
        Dim CodResp As String
        Dim bCabeza As Boolean
        Dim bLen As Boolean
        Dim bFin As Boolean
        Dim i As Integer
        Dim j As Long, K As Long
        Dim LenDato As Long
        Dim bEnvLRC As Boolean
        Dim Intento As Integer

        StrRespuesta = ""
        bEnvLRC = True

        ' With neither a length field nor a fixed length, the frame is delimited by its first ETX
        ' instead; the check character is still tested.
        If PosLen = 0 And LenStr = 0 Then bEnvLRC = False
        Intento = 1

        ' The outer loop repeats the read after a NAK for a bad check character. Each pass
        ' restarts the timer and discards partial data.
        Do
            ' Limpia todas las Variables
            bCabeza = False
            bLen = False
            bFin = False
            Respuesta = ""
            Dim ETmp As Single = Timer

            Do

                i = SPort.BytesToRead
                ' Reads only when bytes are waiting.
                If i > 0 Then Respuesta = Respuesta & LeerTextoPuerto()
                If bLen Then
                    ' Once the total length is known, surplus bytes are cut off and the frame goes
                    ' on to the check-character test.
                    If Len(Respuesta) >= LenStr Then
                        ' Completo el Largo del Mensaje
                        Respuesta = Mid(Respuesta, 1, LenStr)
                        ' Calcula LRC del Mensaje
                        bFin = True
                        bCabeza = True
                        Exit Do
                    End If
                Else
                    ' The header search waits until at least two characters beyond StrIni have
                    ' arrived.
                    If Len(Respuesta) >= Len(StrIni) + 2 Then
                        j = InStr(1, Respuesta, StrIni)
                        If j > 0 Then
                            ' Respuesta = Nueva Cadena
                            Respuesta = Mid(Respuesta, j)
                            ' Collapses repeated leading STX characters. For STX STX "C31...", the
                            ' run count is 2 and the text restarts at the second STX, so positions
                            ' inside the frame stay fixed.
                            j = 1
                            For i = 2 To Len(Respuesta)
                                If Mid(Respuesta, i, 1) = Chr(STX) Then
                                    j = j + 1
                                Else
                                    Exit For
                                End If
                            Next
                            Respuesta = Mid(Respuesta, j)
                            If Len(Respuesta) >= Len(StrIni) + 2 Then

                                If bEnvLRC Then
                                    bLen = True
                                    If PosLen > 0 Then
                                        If TipLen = TipoLenData.tlCarToHD Then
                                            LenDato = objCadena.CarToHexDec(Mid(Respuesta, PosLen, LenCarLen))
                                        ElseIf TipLen = TipoLenData.tlDecx2 Then
                                            LenDato = Val(Mid(Respuesta, PosLen, LenCarLen)) * 2
                                        Else
                                            LenDato = 0
                                        End If
                                        ' Total length = header + status + length field + data +
                                        ' ETX + check character. For C20 with a count of "005",
                                        ' that is 4+2+3+10+2 = 21.
                                        LenStr = Len(StrIni) + LenCodResp + LenCarLen + LenDato + 2
                                    End If
                                    ' When an expected status is given and a different one
                                    ' arrives, the short frame is ACKed and returned at once, with
                                    ' no check-character test. The caller then reads the status
                                    ' itself.
                                    If PosCodResp > 0 And StrCodResp <> "" Then
                                        CodResp = Mid(Respuesta, PosCodResp, LenCodResp)
                                        If CodResp <> StrCodResp Then
                                            Call NotificarComando(Chr(ACK))
                                            bCabeza = True
                                            Exit Do
                                        End If
                                    End If
                                Else
                                    ' ETX-delimited replies end one character after ETX, at the
                                    ' check character.
                                    K = InStr(1, Respuesta, Chr(ETX))
                                    If K > 0 Then
                                        LenStr = K + 1
                                        bLen = True
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' While fewer than header-plus-two characters have arrived, an EOT from
                        ' the pad ends the wait as a user cancel. This is recorded even when error
                        ' inheritance is off.
                        If InStr(1, Respuesta, Chr(EOT)) > 0 Then
                            sError = "Operacion Cancelada por le Usuario"
                            nError = PinPadError.ppCancel
                            Exit Do
                        End If
                    End If
                End If
                If bCancelar Then
                    If bHeredarError Then
                        sError = "Operacion Cancelada por le Usuario"
                        nError = PinPadError.ppCancel
                    End If
                    Exit Do
                End If

                ' TimeCmd is a string converted with CDbl; callers pass TimeOut or TimeOutEMv,
                ' which convert implicitly.
                If Timer - ETmp > CDbl(TimeCmd) Then
                    Debug.Print("RC TimeOut : " & Respuesta & " Hx " & objCadena.ASCIItoHEX(Respuesta, " "))
                    If bHeredarError Then
                        sError = "ERROR de Comunicacion con PinPad (TimeOut )"
                        nError = PinPadError.ppTimeOut
                    End If
                    Exit Do
                Else
                    System.Threading.Thread.Sleep(50)
                End If

            Loop

            ' Cabeza del Mensaje Recibido OK

            ' Rec. el Largo del Mensaje
            If bCabeza Then
                If bFin Then
                    ' The check character covers everything between the leading STX and the final
                    ' character, the same span used when building commands.
                    LRC = Mid(Respuesta, 2, Len(Respuesta) - 2)
                    LRC = Chr(objPPEst.LRC(LRC))
                    If LRC = Mid(Respuesta, Len(Respuesta), 1) Then
                        Call NotificarComando(Chr(ACK))

                        StrRespuesta = Respuesta
                        bResp = bCabeza
                        Exit Do
                    End If
                    ' A mismatch sends NAK and reads again. The third mismatch sends EOT and fails
                    ' with ppNOAprobado regardless of error inheritance.
                    Intento = Intento + 1
                    Debug.Print("ERROR Respuesta Comando (LRC) - Se espera mensaje mas de 1 Vez")
                    If Intento > 3 Then
                        sError = "ERROR al Recuperar Datos de PinPad - ReIntente"
                        nError = PinPadError.ppNOAprobado
                        Call NotificarComando(Chr(EOT))
                        Exit Do
                    Else
                        Call NotificarComando(Chr(NAK))
                    End If
                Else
                    ' Reached only through the early-status return, which skips the
                    ' check-character test.
                    StrRespuesta = Respuesta
                    bResp = bCabeza
                    Exit Do
                End If
            Else
                ' Timeout, cancel or EOT: returns False with StrRespuesta empty.
                Exit Do
            End If
        Loop
        Return bResp
    End Function


    ''' <summary>
    ''' Ends the pad session with S0020 after a 100 ms pause. It clears any cancel request first,
    ''' because ProcesarComando stops on that flag. Returns whether the pad accepted the frame; a
    ''' runtime error yields False.
    ''' </summary>
    Private Function CancelarSESION() As Boolean
        Dim Com As String
        Dim bRes As Boolean = False
        On Error GoTo L1

        System.Threading.Thread.Sleep(100)

        Com = "S0020" & Chr(ETX)
        Com = Chr(STX) & Com & Chr(objPPEst.LRC(Com))
        Cancelar = False
        CancelarSESION = ProcesarComando(Com)

        Exit Function
L0:
        Return bRes
L1:
        GoTo L0
    End Function

    Private Function CancelarLeerBANDA() As Boolean
        Dim Datos As String
        On Error GoTo L1

        Call EscribirTextoPuerto(Datos)

        Do Until SPort.BytesToWrite = 0
            Datos = LeerTextoPuerto()
            System.Threading.Thread.Sleep(50)
        Loop

        ' Sends Q3 and waits up to TimeOut seconds. ACK or EOT returns True, NAK returns False,
        ' and silence falls through to a False result.
        Datos = "Q3" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))

        Call EscribirTextoPuerto(Datos)

        Do Until SPort.BytesToWrite = 0
            System.Threading.Thread.Sleep(50)
        Loop
        Datos = ""
        Dim TiempoPP As Single = Timer

        Do
            Datos = Datos & LeerTextoPuerto()
            If InStr(1, Datos, Chr(ACK)) > 0 Then
                ' acceso Confirmado OK
                Return True
            ElseIf InStr(1, Datos, Chr(NAK)) > 0 Then
                Return False
            ElseIf InStr(1, Datos, Chr(EOT)) > 0 Then
                Return True
            End If
            System.Threading.Thread.Sleep(50)
        Loop Until Timer - TiempoPP > TimeOut

L0:

        Exit Function
L1:

        GoTo L0

    End Function

    ''' <summary>
    ''' Prepares the pad in three steps that must each succeed: cancel any session, send Z8 and wait
    ''' for ACK, then send the SI-framed 122 command and wait for ACK. The frames are written
    ''' directly, so nothing is resent. Every path after opening closes the port.
    ''' </summary>
    Public Function InicializarPINPAD() As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String

        sError = ""
        nError = PinPadError.ppNOAprobado
        On Error GoTo L1

        If AbrirPuerto() = False Then Exit Function

        If CancelarSESION() = False Then
            sError = "Comando Inicializar PinPad No Procesado"
            GoTo L0
        End If

        ' Reset between steps, so only a fresh ACK marks each step approved.
        nError = PinPadError.ppNOAprobado

        Datos = "Z8NEW AGE DATA" & Chr(ETX)
        Datos = Chr(STX) & Datos & Chr(objPPEst.LRC(Datos))
        Call EscribirTextoPuerto(Datos)
        Do Until SPort.BytesToWrite = 0
            System.Threading.Thread.Sleep(50)
        Loop

        Datos = ""
        Dim TiempoPP As Single = Timer
        Do
            Datos = Datos & LeerTextoPuerto()
            If InStr(1, Datos, Chr(ACK)) > 0 Then
                nError = PinPadError.ppAprobado
                Exit Do
            ElseIf InStr(1, Datos, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Datos, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop Until Timer - TiempoPP > TimeOut

        If nError <> PinPadError.ppAprobado Then
            sError = "Comando Inicializar PinPad No Procesado"
            GoTo L0
        End If

        nError = PinPadError.ppNOAprobado

        ' SI-framed commands are SI, body, SO, then a check character computed over the body and
        ' SO.
        Datos = "122" & Chr(SO)
        Datos = Chr(SI) & Datos & Chr(objPPEst.LRC(Datos))
        Call EscribirTextoPuerto(Datos)
        Do Until SPort.BytesToWrite = 0
            System.Threading.Thread.Sleep(50)
        Loop

        Datos = ""
        TiempoPP = Timer
        Do
            Datos = Datos & LeerTextoPuerto()
            If InStr(1, Datos, Chr(ACK)) > 0 Then
                nError = PinPadError.ppAprobado
                Exit Do
            ElseIf InStr(1, Datos, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Datos, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop Until Timer - TiempoPP > TimeOut

        If nError = PinPadError.ppAprobado Then
            bResp = True
        Else
            sError = "Comando Inicializar PinPad No Procesado"
        End If

L0:
        Call CerrarPuerto()
        Return bResp
L1:
        nError = PinPadError.ppError
        sError = "ERROR al Inicializar PinPad - " & Err().Number & " " & Err().Description
        GoTo L0
    End Function

    ''' <summary>
    ''' Loads a master key in a two-stage handshake: the pad answers with ACK and echoes the sent
    ''' frame. An exact echo is ACKed, and the EOT that follows marks success; a different echo is
    ''' refused with EOT. NAK, an EOT before the echo, or TimeOut seconds of silence all fail.
    ''' </summary>
    Public Function TransferirClaveMaestra(ByVal ClaveMaestra As String) As Boolean
        Dim bResp As Boolean = False
        Dim Datos, CadenaEliminar As String

        sError = ""
        nError = PinPadError.ppNOAprobado
        On Error GoTo L1

        If AbrirPuerto() = False Then Exit Function

        Datos = "020" & ClaveMaestra & Chr(SO)
        Datos = Chr(SI) & Datos & Chr(objPPEst.LRC(Datos))
        CadenaEliminar = Datos
        Call EscribirTextoPuerto(Datos)
        Do Until SPort.BytesToWrite = 0
            System.Threading.Thread.Sleep(50)
        Loop

        Datos = ""
        Dim TiempoPP As Single = Timer
        Dim NroAtenciones, PosEt As Integer
        NroAtenciones = 1
        Do
            Datos = Datos & LeerTextoPuerto()
            ' The echo counts as complete once an SO is present with at least one character, the
            ' check character, after it.
            If InStr(1, Datos, Chr(ACK)) > 0 And InStr(1, Datos, Chr(SO)) > 0 And InStr(1, Datos, Chr(SO)) < Len(Datos) Then
                ' se Elimina Chra PrACK y el Comando del Buffer
                PosEt = InStr(1, Datos, Chr(ACK))
                Datos = Mid(Datos, PosEt + 1)
                ' Everything after the ACK must equal the frame that was sent.
                If Datos = CadenaEliminar Then
                    Datos = ""
                    NroAtenciones = 2
                    Call NotificarComando(Chr(ACK))
                Else
                    Call NotificarComando(Chr(EOT))
                    Exit Do
                End If

            ElseIf InStr(1, Datos, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Datos, Chr(EOT)) > 0 Then
                If NroAtenciones = 1 Then Exit Do
                ' Comando se Ejecuto Correctamente 
                nError = PinPadError.ppAprobado
                Exit Do
            End If
            Thread.Sleep(50)
        Loop Until Timer - TiempoPP > TimeOut

        If nError = PinPadError.ppAprobado Then
            bResp = True
        Else
            sError = "Comando Transferir Clave Maestra No Procesado"
        End If

L0:
        Call CerrarPuerto()
        Return bResp
L1:
        nError = PinPadError.ppError
        sError = "ERROR TransferirClaveMaestra - " & Err().Number & " " & Err().Description
        GoTo L0
    End Function

    ''' <summary>
    ''' Checks a key slot. PosClave is appended as decimal text, so slot 3 sends "043". It starts at
    ''' ppError, so silence or NAK report "No Procesado". Any reply containing SO is ACKed and
    ''' becomes ppNOAprobado unless its body after SI begins with "04F".
    ''' </summary>
    Public Function VerificarClaveMaestra(ByVal PosClave As Integer) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String
        Dim PosEt As Integer
        sError = ""
        nError = PinPadError.ppError
        On Error GoTo L1

        If AbrirPuerto() = False Then Exit Function
        Datos = "04" & PosClave & Chr(SO)
        Datos = Chr(SI) & Datos & Chr(objPPEst.LRC(Datos))
        Call EscribirTextoPuerto(Datos)
        Do Until SPort.BytesToWrite = 0
            System.Threading.Thread.Sleep(50)
        Loop

        Datos = ""
        Dim TiempoPP As Single = Timer
        Do
            Datos = Datos & LeerTextoPuerto()
            If InStr(1, Datos, Chr(SO)) > 0 Then
                Call NotificarComando(Chr(ACK))
                nError = PinPadError.ppNOAprobado
                PosEt = InStr(1, Datos, Chr(SI))
                If PosEt > 0 Then
                    If Mid(Datos, PosEt + 1, 3) = "04F" Then
                        ' Existe Clave Maestra
                        nError = PinPadError.ppAprobado
                    End If
                End If
                Exit Do
            ElseIf InStr(1, Datos, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Datos, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop Until Timer - TiempoPP > TimeOut

        If nError = PinPadError.ppAprobado Then
            bResp = True
        ElseIf nError = PinPadError.ppNOAprobado Then
            sError = "Falta Cargar Clave Maestra"
        ElseIf nError = PinPadError.ppError Then
            sError = "Comando Verificar Clave Maestra No Procesado"
        End If
L0:
        Call CerrarPuerto()
        Return bResp
L1:
        sError = "ERROR VerificarClaveMaestra - " & Err().Number & " " & Err().Description
        GoTo L0
    End Function


    ''' <summary>
    ''' Selects a key slot by sending "08" plus PosClave; a single ACK within TimeOut seconds is
    ''' success.
    ''' </summary>
    Public Function SelClaveMaestra(ByVal PosClave As Integer) As Boolean
        Dim bResp As Boolean = False
        Dim Datos As String

        sError = ""
        nError = PinPadError.ppNOAprobado
        On Error GoTo L1

        If AbrirPuerto() = False Then Exit Function

        Datos = "08" & PosClave & Chr(SO)
        Datos = Chr(SI) & Datos & Chr(objPPEst.LRC(Datos))
        Call EscribirTextoPuerto(Datos)
        Do Until SPort.BytesToWrite = 0
            System.Threading.Thread.Sleep(50)
        Loop

        Datos = ""
        Dim TiempoPP As Single = Timer
        Do
            Datos = Datos & LeerTextoPuerto()
            If InStr(1, Datos, Chr(ACK)) > 0 Then
                nError = PinPadError.ppAprobado
                Exit Do
            ElseIf InStr(1, Datos, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Datos, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop Until Timer - TiempoPP > TimeOut

        If nError = PinPadError.ppAprobado Then
            bResp = True
        Else
            sError = "Comando Sel. Clave Maestra No Procesado"
        End If
L0:
        Call CerrarPuerto()
        Return bResp
L1:
        nError = PinPadError.ppError
        sError = "ERROR Comando SelClaveMaestra - " & Err().Number & " " & Err().Description
        GoTo L0
    End Function

    ''' <summary>
    ''' Maps an EMV status to text and returns True only for 00 and 21. The code is normalised
    ''' through Val and two-digit formatting, so "7" becomes "07" and text that Val reads as 0
    ''' becomes "00". Failing codes get the "XPI - ERROR al Leer Chip - " prefix, and unknown codes
    ''' map to an invalid-code message.
    ''' </summary>
    Private Function XPIEMvRespuesta(ByVal CodResp As String, ByRef Respuesta As String) As Boolean
        Dim bResp As Boolean = False
        Dim bTieneCard As Boolean = False

        Respuesta = ""
        CodResp = Format(Val(CodResp), "00")
        Select Case CodResp
            Case "00"
                Respuesta = "Comando Correcto"
                bTieneCard = True
            Case "01"
                Respuesta = "Codigo de Comando Invalido"
            Case "02"
                Respuesta = "Formato de Datos Invalido"
            Case "03"
                Respuesta = "Respuesta tiene mas Paquetes"
            Case "04"
                Respuesta = "Falta pasos Previos"
            Case "05"
                Respuesta = "Configuracion Invalida"
            Case "06"
                Respuesta = "Timed Out"
            Case "07"
                Respuesta = "Timer Error"
            Case "08"
                Respuesta = "Operacion Cancelada"
            Case "09"
                Respuesta = "Error de Comunicacion"
            Case "10"
                Respuesta = "Falla al Leer CHIP"
            Case "21"
                Respuesta = "Lectura por Banda"
                bTieneCard = True
            Case "22"
                Respuesta = "Error en CHIP"
            Case "23"
                Respuesta = "La Tarjeta ha sido Removida"
            Case "24"
                Respuesta = "Tarjeta Bloqueada"
            Case "25"
                Respuesta = "Tarjeta NO Soportada"
            Case "26"
                Respuesta = "Lectura de Tarjeta durante el Proceso"
            Case "42"
                Respuesta = "Lista de Parametros Vacia"
            Case "99"
                Respuesta = "Falla al Leer CHIP"
            Case Else
                Respuesta = "Codigo de Respuesta Invalido"
        End Select

        If Respuesta <> "" Then
            If bTieneCard Then

            Else
                Respuesta = "XPI - ERROR al Leer Chip - " & Respuesta
            End If
        End If
        bResp = bTieneCard

        Return bResp
    End Function

    ''' <summary>
    ''' Maps the PIN result digit: 0 succeeds, 1 to 7 set a message, and other values fail and leave
    ''' Respuesta as passed in. Any non-empty text, including text passed in, gets the "XPI - "
    ''' prefix.
    ''' </summary>
    Private Function XPIPINRespuesta(ByVal CodResp As String, ByRef Respuesta As String) As Boolean
        Dim bResp As Boolean = False

        Select Case Val(CodResp)
            Case 0
                bResp = True
            Case 1
                Respuesta = "Falta Cargar Clave Maestra (Master Key)"
            Case 2
                Respuesta = "Error en Clave de Trabajo (Working Key)"
            Case 3, 4
                Respuesta = "PIN demasiado Largo o Incorrecto"
            Case 5
                Respuesta = "PINPad Utilizado para DUKPT"
            Case 6
                Respuesta = "Error de atributos en Master Key"
            Case 7
                Respuesta = "Error de atributos en Master KOF/GISKE"
        End Select

        If Respuesta <> "" Then
            Respuesta = "XPI - " & Respuesta
        End If

        Return bResp
    End Function


    ''' <summary>
    ''' Defaults: no session held, error inheritance on, test readback off, chip mode off, and
    ''' strict stripe validation on.
    ''' </summary>
    Public Sub New()
        bConectado = False
        bHeredarError = True
        bModoPrueba = False

        bLecturaCHIP = False
        bBandaControl = True
    End Sub

    ''' <summary>
    ''' Returns whatever is in the receive buffer without waiting. With nothing buffered, the array
    ''' is empty (upper bound -1) and the result is an empty string.
    ''' </summary>
    Private Function LeerTextoPuerto() As String
        Dim nBytesBuffer As Integer
        Dim Serial() As Byte

        nBytesBuffer = SPort.BytesToRead
        ReDim Serial(nBytesBuffer - 1)
        Call SPort.Read(Serial, 0, nBytesBuffer)
        Return objCadena.GetStringFromBytes(Serial)
    End Function

    ''' <summary>
    ''' Converts through objCadena and writes every byte; a write failure throws to the caller's
    ''' error handler.
    ''' </summary>
    Private Function EscribirTextoPuerto(ByVal Cadena As String) As Boolean
        Dim Bytes() As Byte
        Dim Resp As Boolean = False

        Bytes = objCadena.GetBytesFromString(Cadena)
        SPort.Write(Bytes, 0, Bytes.Length)
        Resp = True

        Return Resp
    End Function

End Class
