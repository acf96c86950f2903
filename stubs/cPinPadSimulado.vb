''' <summary>
''' Stand-in for the PIN pad, the host that the PinPad library drives over a serial port; no pad
''' can be had here. It opens a pseudo-terminal through libc, links COM&lt;n&gt; in the working
''' directory to it, and answers the pad's standard protocol or, when started with XPI, the XPI
''' protocol, from the commands it gets, the card it was given and what it was told before: master
''' keys by slot, tags written with C19 or C21, the currency that D14 sets.
''' Not rebuilt: the pad's encryption and the chip's own work. The PIN block is the clear ISO 9564
''' format 0 block of the typed PIN and the card number the command carried, master keys are only
''' kept, and the card's EMV data (TVR, cryptogram and the rest) is what the tags give.
''' </summary>
Public Class cPinPadSimulado
    Implements IDisposable

    <DllImport("libc.so.6", SetLastError:=True)> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc.so.6")> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc.so.6")> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc.so.6")> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc.so.6")> Private Shared Function tcgetattr(ByVal fd As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc.so.6")> Private Shared Sub cfmakeraw(ByVal termios As Byte())
    End Sub
    <DllImport("libc.so.6")> Private Shared Function cfsetspeed(ByVal termios As Byte(), ByVal speed As UInteger) As Integer
    End Function
    <DllImport("libc.so.6")> Private Shared Function tcsetattr(ByVal fd As Integer, ByVal accion As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc.so.6")> Private Shared Function read(ByVal fd As Integer, ByVal buf As Byte(), ByVal n As IntPtr) As IntPtr
    End Function
    <DllImport("libc.so.6")> Private Shared Function write(ByVal fd As Integer, ByVal buf As Byte(), ByVal n As IntPtr) As IntPtr
    End Function
    <DllImport("libc.so.6")> Private Shared Function close(ByVal fd As Integer) As Integer
    End Function

    Private Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100, O_NONBLOCK As Integer = &H800
    Private Const B38400 As UInteger = 15
    Private Const STX As Char = ChrW(2), ETX As Char = ChrW(3), EOT As Char = ChrW(4), ACK As Char = ChrW(6)
    Private Const SO As Char = ChrW(14), SI As Char = ChrW(15), NAK As Char = ChrW(&H15), FS As Char = ChrW(&H1C)
    ' "A moment later": the library reads the ACK and the reply in two steps.
    Private Const Pausa As Integer = 300

    ''' <summary>The card swiped when a stripe read starts; with no track the pad waits for a card.</summary>
    Public Pista1, Pista2, Pista3 As String
    ''' <summary>The PIN typed; Nothing makes the pad wait.</summary>
    Public PIN As String
    ''' <summary>The text typed for S6801; Nothing makes the pad wait.</summary>
    Public Cadena As String
    Public Serie As String = ""
    ''' <summary>The pad's cancel key: EOT, or the cancel code, where the card, PIN or text would come.</summary>
    Public TeclaCancelar As Boolean
    ''' <summary>How many of the next frames go out with a wrong check character, as on a noisy line.</summary>
    Public ChecksErrados As Integer
    ''' <summary>How many of the next ACKs to a command arrive garbled, as on a noisy line.</summary>
    Public AcksErrados As Integer
    ''' <summary>Milliseconds between the bytes the pad writes, as on a slow line; 0 writes at once.</summary>
    Public PausaPorByte As Integer
    ''' <summary>Writes every frame that comes and goes to the console.</summary>
    Public Eco As Boolean

    Private ReadOnly nPuerto As Integer, bXPI As Boolean
    Private ReadOnly oTags As New Dictionary(Of String, String)
    Private ReadOnly oClaves As New Dictionary(Of String, String)
    Private nFd As Integer = -1, sEnlace As String, oHilo As Thread, bActivo As Boolean
    Private aTermios(255) As Byte
    Private sEntrada As String = "", sUltima As String, sClavePendiente As String
    Private bRetirada, bARQC, bBloqueada As Boolean
    Private nContadorDUKPT As Integer

    Public Sub New(ByVal Puerto As Integer, ByVal XPI As Boolean)
        nPuerto = Puerto
        bXPI = XPI
    End Sub

    ''' <summary>
    ''' One of the chip card's EMV tags, in hex; 50, 9F12, 5F20 and 8A are given as text. A card with
    ''' 4F sits in the reader.
    ''' </summary>
    Public Sub CargarTag(ByVal sTag As String, ByVal sValor As String)
        sTag = Etiqueta(sTag)
        If Array.IndexOf({"50", "9F12", "5F20", "8A"}, sTag) >= 0 Then sValor = AHex(sValor)
        ' Track 2 data and card numbers of odd length are padded with F to whole bytes.
        If sValor.Length Mod 2 = 1 Then sValor &= "F"
        oTags(sTag) = sValor.ToUpperInvariant()
    End Sub

    Public Sub Iniciar()
        nFd = posix_openpt(O_RDWR Or O_NOCTTY Or O_NONBLOCK)
        If nFd < 0 OrElse grantpt(nFd) <> 0 OrElse unlockpt(nFd) <> 0 Then
            Throw New IOException("No se pudo abrir un pseudo-terminal: " & Marshal.GetLastWin32Error())
        End If
        tcgetattr(nFd, aTermios)
        cfmakeraw(aTermios)
        VelocidadInicial()
        sEnlace = "COM" & nPuerto
        File.Delete(sEnlace)
        File.CreateSymbolicLink(sEnlace, Marshal.PtrToStringAnsi(ptsname(nFd)))
        bActivo = True
        oHilo = New Thread(AddressOf Escuchar) With {.IsBackground = True}
        oHilo.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        bActivo = False
        oHilo?.Join()
        If nFd >= 0 Then close(nFd)
        nFd = -1
        If sEnlace IsNot Nothing Then File.Delete(sEnlace)
    End Sub

    ' glibc refuses a change of parity or character size alone on a pseudo-terminal, so the line
    ' speed goes back to 38400 after each write: the library's next open then changes it first.
    Private Sub VelocidadInicial()
        cfsetspeed(aTermios, B38400)
        tcsetattr(nFd, 0, aTermios)
    End Sub

    Private Sub Escuchar()
        Dim aBuf(1023) As Byte
        Do While bActivo
            Dim n As Integer = read(nFd, aBuf, CType(aBuf.Length, IntPtr)).ToInt32()
            If n > 0 Then
                sEntrada &= Encoding.Latin1.GetString(aBuf, 0, n)
            Else
                ' Nothing waiting, or no program holds the port open.
                Thread.Sleep(10)
            End If
            Dim sTrama As String = SacarTrama()
            Do While sTrama IsNot Nothing
                If Eco Then Console.WriteLine("<- " & Legible(sTrama))
                Atender(sTrama)
                sTrama = SacarTrama()
            Loop
        Loop
    End Sub

    ' Takes the next control character, or frame from STX or SI through its check character, off
    ' the input; Nothing while it is incomplete. C30, C32, C34 and C36 carry their body's length,
    ' and their body may hold ETX.
    Private Function SacarTrama() As String
        Do While sEntrada <> ""
            Dim c As Char = sEntrada(0)
            If c = ACK OrElse c = NAK OrElse c = EOT Then Return Tomar(1)
            If c = STX OrElse c = SI Then
                Dim nFin As Integer
                If c = STX AndAlso sEntrada.Length >= 4 AndAlso Array.IndexOf({"C30", "C32", "C34", "C36"}, sEntrada.Substring(1, 3)) >= 0 Then
                    If sEntrada.Length < 6 Then Return Nothing
                    nFin = 6 + AscW(sEntrada(4)) * 256 + AscW(sEntrada(5))
                    If sEntrada.Length <= nFin Then Return Nothing
                Else
                    nFin = sEntrada.IndexOf(If(c = STX, ETX, SO), 1)
                    If nFin < 0 Then Return Nothing
                End If
                If sEntrada.Length > nFin + 1 Then Return Tomar(nFin + 2)
                Return Nothing
            End If
            sEntrada = sEntrada.Substring(1)
        Loop
        Return Nothing
    End Function

    Private Function Tomar(ByVal n As Integer) As String
        Tomar = sEntrada.Substring(0, n)
        sEntrada = sEntrada.Substring(n)
    End Function

    Private Shared Function LRC(ByVal s As String) As Char
        Dim n As Integer = 0
        For Each c As Char In s
            n = n Xor AscW(c)
        Next
        Return ChrW(n)
    End Function

    Private Shared Function Trama(ByVal sTexto As String, Optional ByVal bSI As Boolean = False) As String
        sTexto &= If(bSI, SO, ETX)
        Return If(bSI, SI, STX) & sTexto & LRC(sTexto)
    End Function

    Private Sub Escribir(ByVal s As String)
        If Eco Then Console.WriteLine("-> " & Legible(s))
        Dim a As Byte() = Encoding.Latin1.GetBytes(s)
        If PausaPorByte > 0 Then
            For Each b As Byte In a
                write(nFd, {b}, CType(1, IntPtr))
                Thread.Sleep(PausaPorByte)
            Next
        Else
            write(nFd, a, CType(a.Length, IntPtr))
        End If
        VelocidadInicial()
    End Sub

    ' Sends a frame, kept for a resend on NAK; while ChecksErrados lasts, with a wrong check.
    Private Sub EnviarTrama(ByVal sTrama As String, Optional ByVal sAntes As String = "")
        sUltima = sTrama
        If ChecksErrados > 0 Then
            ChecksErrados -= 1
            sTrama = sTrama.Substring(0, sTrama.Length - 1) & ChrW(AscW(sTrama(sTrama.Length - 1)) Xor 1)
        End If
        Escribir(sAntes & sTrama)
    End Sub

    ' ACK at once, then a moment later the reply frame, EOT for the cancel key, or nothing while the
    ' pad waits for what was asked.
    Private Sub Responder(ByVal sTexto As String)
        If AcksErrados > 0 Then AcksErrados -= 1 : Escribir(ChrW(AscW(ACK) Xor 1)) Else Escribir(ACK)
        If sTexto Is Nothing Then Return
        Thread.Sleep(Pausa)
        If sTexto = EOT Then Escribir(EOT) Else EnviarTrama(Trama(sTexto))
    End Sub

    Private Sub Atender(ByVal sTrama As String)
        Select Case sTrama
            Case NAK
                If sUltima IsNot Nothing Then EnviarTrama(sUltima)
                Return
            Case ACK
                If sClavePendiente IsNot Nothing Then
                    oClaves(sClavePendiente.Substring(0, 1)) = sClavePendiente.Substring(1)
                    Escribir(EOT)
                End If
                sClavePendiente = Nothing : sUltima = Nothing
                Return
            Case EOT
                sClavePendiente = Nothing : sUltima = Nothing
                Return
        End Select
        Dim sTexto As String = sTrama.Substring(1, sTrama.Length - 3)
        If LRC(sTrama.Substring(1, sTrama.Length - 2)) <> sTrama(sTrama.Length - 1) Then
            Escribir(NAK)
            Return
        End If
        If sTrama(0) = SI Then
            AtenderClave(sTexto)
        ElseIf bXPI Then
            AtenderXPI(sTexto)
        Else
            AtenderEstandar(sTexto)
        End If
    End Sub

    ' Master keys, the same in both protocols: 02 loads slot and key, 04 checks a slot, 08 selects
    ' one; 122 resets.
    Private Sub AtenderClave(ByVal sTexto As String)
        Dim sComando As String = Left(sTexto, 2), sRanura As String = Mid(sTexto, 3)
        Select Case sComando
            Case "02"
                ' ACK and an echo of the whole frame; the library's ACK then loads the key.
                sClavePendiente = Mid(sTexto, 3)
                EnviarTrama(Trama(sTexto, True), ACK)
            Case "04"
                EnviarTrama(Trama("04" & If(oClaves.ContainsKey(sRanura), "F", "E"), True))
            Case "08"
                Escribir(If(oClaves.ContainsKey(sRanura), ACK, NAK))
            Case Else
                Escribir(ACK)
        End Select
    End Sub

    Private Sub AtenderEstandar(ByVal sTexto As String)
        If sTexto = "Q1" Then
            Responder(If(TeclaCancelar, EOT, If(HayBanda(), "81." & Pista1 & FS & Pista2 & FS, Nothing)))
        ElseIf sTexto.StartsWith("Z62.") Then
            Responder(If(TeclaCancelar, EOT, If(PIN Is Nothing, Nothing, "71.00000" & BloquePIN(sTexto))))
        ElseIf Not sTexto.StartsWith("I04") Then
            ' Z8, 72, Q40, Q3 and the chip read's I00 and I01 are only acknowledged; the I04 frame
            ' that the library sends right behind I01 gets no answer.
            Escribir(ACK)
        End If
    End Sub

    Private Sub AtenderXPI(ByVal sTexto As String)
        Dim sComando As String = Left(sTexto, 3)
        Select Case sComando
            Case "S11"
                Responder("000" & If(TeclaCancelar, "02", "00"))
            Case "S20"
                Responder(If(TeclaCancelar, "03", If(HayBanda(), "00" & Pista2 & FS & Pista1 & FS & Pista3 & FS, Nothing)))
            Case "S68"
                Responder(If(TeclaCancelar, "02", If(Cadena Is Nothing, Nothing, "00" & Cadena)))
            Case "S95"
                ' Status 00 and the serial at 48 to 63; the other status fields are not rebuilt.
                Responder("00" & Space(44) & Left(Serie, 16).PadRight(16) & Space(30))
            Case "Z62"
                Dim sClave As String = Mid(sTexto, sTexto.IndexOf(FS) + 2)
                Dim sKSN As String = ""
                If sClave.StartsWith("0412N") AndAlso PIN IsNot Nothing AndAlso Not TeclaCancelar Then
                    ' No working key: DUKPT, and the key serial number goes before the PIN block.
                    nContadorDUKPT += 1
                    sKSN = Right(New String("0"c, 10) & Serie, 10) & nContadorDUKPT.ToString("X5")
                End If
                Responder(If(TeclaCancelar, EOT, If(PIN Is Nothing, Nothing, "710" & sKSN & BloquePIN(sTexto))))
            Case "D14"
                oTags("5F2A") = Mid(sTexto, 4).PadLeft(4, "0"c)
                Responder("D1400")
            Case "I05"
                Responder("I05" & If(ChipEnLector(), "1", "0"))
            Case "I02"
                bRetirada = True
                Responder("I020")
            Case "C20"
                Dim sTag As String = Etiqueta(Mid(sTexto, 6))
                ' C20 and C21 carry the function code 01 before the tag.
                Responder("C20" & If(Mid(sTexto, 4, 2) = "01" AndAlso oTags.ContainsKey(sTag), "00" & (oTags(sTag).Length \ 2).ToString("000") & oTags(sTag), "02000"))
            Case "C19", "C21"
                Dim bGrabado As Boolean = If(sComando = "C19", GrabarTag(Mid(sTexto, 4)), Mid(sTexto, 4, 2) = "01" AndAlso GrabarTag(Mid(sTexto, 6)))
                Responder(sComando & If(bGrabado, "00", "02"))
            Case "C25"
                ' An APPLICATION BLOCK command (84 1E) in the issuer's script blocks the card.
                If Text.RegularExpressions.Regex.IsMatch(sTexto.ToUpperInvariant(), "86[0-9A-F]{2}841E") Then bBloqueada = True
                Responder("C2500")
            Case "C30"
                ' A new transaction: the card is presented again.
                bRetirada = False
                If TeclaCancelar Then
                    Responder(EOT)
                ElseIf ChipEnLector() Then
                    Responder(RespuestaEMV("C31", "00", Tlvs({"4F", "9F12", "50", "5F30", "5F20", "57", "5A", "5F24", "5F34", "5F25"})))
                ElseIf HayBanda() Then
                    ' No chip: the card is read by its stripe.
                    Responder(RespuestaEMV("C31", "21", Tlv("C2", AHex(Pista2)) & Tlv("C2", AHex(Pista1))))
                Else
                    Responder(Nothing)
                End If
            Case "C32"
                If Not ChipEnLector() Then
                    Responder(RespuestaEMV("C33", "22", "009D"))
                    Return
                End If
                bARQC = True
                ' The pad's signature flag and authentication status (the two C2) are not rebuilt.
                Responder(RespuestaEMV("C33", "00", Tlv("C2", "00") & Tlv("C2", "00") & Tlvs({"95", "9B", "9F27", "8A", "9F26", "9F36"}) & PlantillaPedida(sTexto)))
            Case "C34"
                ' The host's answer completes the transaction the chip started with C32.
                If Not ChipEnLector() Then
                    Responder(RespuestaEMV("C34", "22", "009D"))
                ElseIf bBloqueada Then
                    Responder(RespuestaEMV("C34", "24", "6283"))
                ElseIf Not bARQC Then
                    Responder(RespuestaEMV("C34", "99", "0070"))
                Else
                    bARQC = False
                    Responder(RespuestaEMV("C34", "00", ""))
                End If
            Case "C36"
                Responder(RespuestaEMV("C36", "00", PlantillaPedida(sTexto)))
            Case Else
                ' S0020, S14 and the other commands without a reply frame.
                Escribir(ACK)
        End Select
    End Sub

    Private Function HayBanda() As Boolean
        Return Pista1 & Pista2 & Pista3 <> ""
    End Function

    Private Function ChipEnLector() As Boolean
        Return oTags.ContainsKey("4F") AndAlso Not bRetirada
    End Function

    ' C19 and C21: tag, value length in three hex digits, value in hex.
    Private Function GrabarTag(ByVal sDatos As String) As Boolean
        For Each nAncho As Integer In {4, 2}
            If sDatos.Length >= nAncho + 3 Then
                Dim nLargo As Integer
                If Integer.TryParse(sDatos.Substring(nAncho, 3), Globalization.NumberStyles.HexNumber, Nothing, nLargo) AndAlso sDatos.Length = nAncho + 3 + 2 * nLargo Then
                    oTags(Etiqueta(sDatos.Substring(0, nAncho))) = sDatos.Substring(nAncho + 3).ToUpperInvariant()
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ' A PIN block for the card number that follows "Z62." in the command.
    Private Function BloquePIN(ByVal sTexto As String) As String
        Dim sTarjeta As String = Text.RegularExpressions.Regex.Replace(Mid(sTexto, 5, sTexto.IndexOf(FS) - 4), "[^0-9]", "")
        Dim sCampoPIN As String = ("0" & Hex(PIN.Length) & PIN).PadRight(16, "F"c)
        Dim sCampoTarjeta As String = "0000" & Right(New String("0"c, 12) & Left(sTarjeta, Math.Max(sTarjeta.Length - 1, 0)), 12)
        BloquePIN = ""
        For i As Integer = 0 To 15
            BloquePIN &= Hex(Convert.ToInt32(sCampoPIN(i), 16) Xor Convert.ToInt32(sCampoTarjeta(i), 16))
        Next
    End Function

    Private Shared Function RespuestaEMV(ByVal sComando As String, ByVal sCodigo As String, ByVal sCuerpo As String) As String
        Return sComando & sCodigo & ChrW(sCuerpo.Length \ 256) & ChrW(sCuerpo.Length Mod 256) & sCuerpo
    End Function

    ' The card's tags that are present, in the order given, as BER-TLV bytes.
    Private Function Tlvs(ByVal aTags As IEnumerable(Of String)) As String
        Tlvs = ""
        For Each sTag As String In aTags
            If oTags.ContainsKey(sTag) Then Tlvs &= Tlv(sTag, oTags(sTag))
        Next
    End Function

    ' C32 and C36 list the tags they want in an E1 template; they come back in an E2 template.
    Private Function PlantillaPedida(ByVal sTexto As String) As String
        Return Tlv("E2", AHex(Tlvs(Etiquetas(Valor(Mid(sTexto, 6), "E1")))))
    End Function

    Private Shared Function Tlv(ByVal sTag As String, ByVal sValorHex As String) As String
        Dim n As Integer = sValorHex.Length \ 2
        Dim sLargo As String = If(n < 128, n.ToString("X2"), If(n < 256, "81" & n.ToString("X2"), "82" & n.ToString("X4")))
        Return DeHex(sTag & sLargo & sValorHex)
    End Function

    ' The value of the first TLV with the tag sTag in sDatos (bytes), in hex.
    Private Shared Function Valor(ByVal sDatos As String, ByVal sTag As String) As String
        Dim i As Integer = 0
        Do While i < sDatos.Length - 1
            Dim sEste As String = Etiqueta(AHex(sDatos.Substring(i, 2)))
            i += sEste.Length \ 2
            Dim n As Integer = AscW(sDatos(i))
            i += 1
            If n = &H81 Then n = AscW(sDatos(i)) : i += 1
            If n = &H82 Then n = AscW(sDatos(i)) * 256 + AscW(sDatos(i + 1)) : i += 2
            If sEste = sTag Then Return AHex(Mid(sDatos, i + 1, n))
            i += n
        Loop
        Return ""
    End Function

    ' Splits a list of tags in hex.
    Private Shared Function Etiquetas(ByVal sLista As String) As List(Of String)
        Etiquetas = New List(Of String)
        Do While sLista.Length >= 2
            Dim sTag As String = Etiqueta(sLista)
            Etiquetas.Add(sTag)
            sLista = sLista.Substring(sTag.Length)
        Loop
    End Function

    ' A tag in hex, as BER reads it from the head of sHex: two bytes when the first byte's low five
    ' bits are all set, else one, so "4F00" is 4F and "5F2A" is 5F2A.
    Private Shared Function Etiqueta(ByVal sHex As String) As String
        sHex = sHex.ToUpperInvariant()
        Return Left(sHex, If((Convert.ToInt32(Left(sHex, 2), 16) And &H1F) = &H1F, 4, 2))
    End Function

    Private Shared Function AHex(ByVal s As String) As String
        Return Convert.ToHexString(Encoding.Latin1.GetBytes(If(s, "")))
    End Function

    Private Shared Function DeHex(ByVal sHex As String) As String
        Return Encoding.Latin1.GetString(Convert.FromHexString(sHex))
    End Function

    Private Shared Function Legible(ByVal s As String) As String
        Dim r As New StringBuilder
        For Each c As Char In s
            If AscW(c) >= 32 AndAlso AscW(c) < 127 Then r.Append(c) Else r.Append("<" & AscW(c).ToString("X2") & ">")
        Next
        Return r.ToString()
    End Function

End Class
