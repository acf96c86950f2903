''' <summary>
''' Checks how cTagID turns pad replies into EMV fields and what it derives from them. Replies are
''' built with RespuestaEMV, Bytes, Tlv and Trama: a C31 reply goes to CargarTAGC30, a C33 reply to
''' CargarTAGC32, an E2 list to CargarTAGPAR and an S95 frame to CargarTAGS95. ChipLeido feeds the
''' C31 chip reply and then a C33 reply to one cTagID, giving a fully read VISA chip. The
''' action-code, host text, issuer-response and condition-code tests start from that chip. The
''' remaining tests set properties directly and check derived values: card id from AID, display
''' name, amount in cents, currency shortcuts, transaction type and the reset done by Iniciar.
''' </summary>
Public Class cTagIDTests

    ''' <summary>
    ''' Status 00 reply for the VISA chip; 5F30 gives service code 0201, and 57 holds the track 2
    ''' data with a 'D' separator that TrackII turns into '='.
    ''' </summary>
    Private Shared ReadOnly C31Chip As String = RespuestaEMV("C31", "00",
        Bytes("4F 07 A0000000031010") & Tlv("9F12", "VISA CREDITO") & Tlv("50", "VISA") &
        Bytes("5F30 02 0201") & Tlv("5F20", "PEREZ/JUAN") & Bytes("57 0E 4111111111111111D25122010000") &
        Bytes("5A 08 4111111111111111 5F24 03 251231 5F34 01 01 5F25 03 200101"))

    ''' <summary>
    ''' Status 21 reply carrying the stripe in two C2 entries, track 2 before track 1; CargarTAGC30
    ''' still puts track 1 first in Banda.
    ''' </summary>
    Private Shared ReadOnly C31Banda As String = RespuestaEMV("C31", "21",
        Tlv("C2", ";4111111111111111=25121010000?") & Tlv("C2", "%B4111111111111111^PEREZ/JUAN^2512101?"))

    ''' <summary>
    ''' The template content is 35 bytes: 4 for 82, 3 for 9C, 10 for 9F10, 6 for 9F33, 5 for 9F1A
    ''' and 7 for 9F37, which is 23 in hex, C33's default E2 length.
    ''' </summary>
    Private Const E2Contenido As String = "82 02 3C00 9C 01 00 9F10 07 06010A03A00000 9F33 03 E0F8C8 9F1A 02 0858 9F37 04 12345678"

    ''' <summary>
    ''' Builds a status 00 C33 reply with sTVR in tag 95 and sCID in 9F27; sLargoE2 lets a test
    ''' write the E2 length in another form.
    ''' </summary>
    Private Shared Function C33(ByVal sTVR As String, ByVal sCID As String, Optional ByVal sLargoE2 As String = "23") As String
        Return RespuestaEMV("C33", "00", Bytes("C2 01 01 C2 01 02 95 05" & sTVR & "9B 02 E800 9F27 01" & sCID) & Tlv("8A", "Z3") &
            Bytes("9F26 08 1122334455667788 9F36 02 0001 E2" & sLargoE2 & E2Contenido & "9F03 06 000000000000"))
    End Function

    Private Shared Function ChipLeido(Optional ByVal sTVR As String = "0000000000", Optional ByVal sCID As String = "80") As cTagID
        ChipLeido = New cTagID
        ChipLeido.CargarTAGC30(C31Chip)
        ChipLeido.CargarTAGC32(C33(sTVR, sCID))
    End Function

    <Fact>
    Public Sub CargarTAGC30_LeeLosTagsDelChip()
        Dim oTag As New cTagID
        oTag.CargarTAGC30(C31Chip)
        ' LecturaCHIP is set and CardId is 2 from the VISA AID; Banda holds only the TrackII built
        ' from 57, followed by vbCr.
        Assert.True(oTag.LecturaCHIP)
        Assert.Equal(2, oTag.CardId)
        Assert.Equal("A0000000031010", oTag.ApplicationIdentifier)
        Assert.Equal("VISA CREDITO", oTag.ApplicationPreferredName)
        Assert.Equal("VISA", oTag.ApplicationLabel)
        Assert.Equal("0201", oTag.ServiceCode)
        Assert.Equal("PEREZ/JUAN", oTag.CardHolderName)
        Assert.Equal("4111111111111111=25122010000", oTag.TrackII)
        Assert.Equal("4111111111111111=25122010000" & vbCr, oTag.Banda)
        Assert.Equal("4111111111111111", oTag.PrimaryAccountNumber)
        Assert.Equal("251231", oTag.ApplicationExpiryDate)
        Assert.Equal("01", oTag.ApplicationSequenceNumber)
        Assert.Equal("200101", oTag.ApplicationEffectiveDate)
    End Sub

    <Fact>
    Public Sub CargarTAGC30_LeeLaBandaCuandoElChipFalla()
        Dim oTag As New cTagID
        oTag.CargarTAGC30(C31Banda)
        ' With status 21 and no AID, no chip read is recorded and CardId stays 0, while the tracks
        ' lose their sentinels.
        Assert.False(oTag.LecturaCHIP)
        Assert.Equal(0, oTag.CardId)
        Assert.Equal("4111111111111111=25121010000", oTag.TrackII)
        Assert.Equal("B4111111111111111^PEREZ/JUAN^2512101", oTag.TrackI)
        Assert.Equal(oTag.TrackI & vbCr & oTag.TrackII & vbCr, oTag.Banda)
    End Sub

    <Theory>
    <InlineData("23")>
    <InlineData("81 23")>
    <InlineData("82 0023")>
    Public Sub CargarTAGC32_LeeLaPlantillaE2EnSusTresFormasDeLargo(ByVal sLargo As String)
        Dim oTag As New cTagID
        oTag.CargarTAGC30(C31Chip)
        ' 23, 81 23 and 82 0023 all give 35 bytes, in the short form and the one-byte and two-byte
        ' long forms.
        oTag.CargarTAGC32(C33("8000000000", "80", sLargo))
        ' The two C2 entries at the start of the C33 reply, 01 and 02, become SignatureFlag and
        ' AuthenticationStatus in that order.
        Assert.Equal("01", oTag.SignatureFlag)
        Assert.Equal("02", oTag.AuthenticationStatus)
        Assert.Equal("8000000000", oTag.TerminalVerificationResults)
        Assert.Equal("E800", oTag.TransactionStatusInformation)
        Assert.Equal("80", oTag.CryptogramInformationData)
        Assert.Equal("Z3", oTag.AuthorizationResponseCode)
        Assert.Equal("1122334455667788", oTag.ApplicationCryptogram)
        Assert.Equal("0001", oTag.ApplicationTransactionCounter)
        Assert.Equal("3C00", oTag.ApplicationInterchangeProfile)
        Assert.Equal("00", oTag.TransactionType)
        Assert.Equal("06010A03A00000", oTag.IssuerApplicationData)
        Assert.Equal("E0F8C8", oTag.TerminalCapabilities)
        Assert.Equal("0858", oTag.TerminalCountryCode)
        Assert.Equal("12345678", oTag.UnpredictableNumber)
    End Sub

    <Fact>
    Public Sub CargarTAGPAR_TomaAIDYMonedaYLosBorraSinPlantilla()
        Dim oTag As New cTagID
        ' E2 0E wraps 14 bytes: 9 for 4F with its 7-byte AID and 5 for 5F2A.
        oTag.CargarTAGPAR(Bytes("E2 0E 4F 07 A0000000031010 5F2A 02 0858"))
        Assert.Equal("A0000000031010", oTag.ApplicationIdentifier)
        Assert.Equal("0858", oTag.TerminalCurrencyCode)
        ' The same 4F without the E2 template clears both values instead of keeping the earlier
        ' ones.
        oTag.CargarTAGPAR(Bytes("4F 07 A0000000031010"))
        Assert.Equal("", oTag.ApplicationIdentifier)
        Assert.Equal("", oTag.TerminalCurrencyCode)
    End Sub

    <Theory>
    <InlineData("00", "PP123456")>
    <InlineData("01", "")>
    Public Sub CargarTAGS95_TomaElSerialSoloConEstado00(ByVal sEstado As String, ByVal sSerial As String)
        Dim oTag As New cTagID
        ' The serial follows the two-character status and 44 filler characters, padded to 16; the
        ' expected PP123456 shows the padding is trimmed, and status 01 leaves the serial empty.
        oTag.CargarTAGS95(Trama(sEstado & New String("0"c, 44) & "PP123456".PadRight(16) & New String("0"c, 30)))
        Assert.Equal(sSerial, oTag.IFDSerialNumber)
    End Sub

    <Theory>
    <InlineData("0000000000", "80", 1, "")>
    <InlineData("8000000000", "80", 2, "ICC - Proceso de Datos OffLine No pudo ser Ejecutado")>
    <InlineData("0030000000", "80", 0, "ICC - DENEGADA - Servicio Solicitado No esta Permitido en esta Tarjeta")>
    <InlineData("8020000000", "80", 2, "ICC - Proceso de Datos OffLine No pudo ser Ejecutado")>
    <InlineData("0000040000", "80", 3, "ICC - PIN OnLine Requerido")>
    <InlineData("0000000800", "80", 2, "ICC - Transaccion a Procesar OnLine")>
    <InlineData("8000000000", "00", 0, "ICC - DENEGADA - Proceso de Datos OffLine No pudo ser Ejecutado")>
    <InlineData("0000000000", "03", 0, "ICC - Transaccion DENEGADA")>
    Public Sub TerminalActionCode_SigueElOrdenDelTVRYElCIDDeniega(ByVal sTVR As String, ByVal sCID As String, ByVal nCodigo As Integer, ByVal sResp As String)
        Dim sDato As String = ""
        ' Each row starts from a fresh ChipLeido. A zero TVR with CID 80 gives 1. 8020000000 gives
        ' the same 2 and message as 8000000000, so the earlier TVR check wins, and CID 00 turns
        ' that 2 into 0 with DENEGADA in the message.
        Assert.Equal(nCodigo, ChipLeido(sTVR, sCID).TerminalActionCode(sDato))
        Assert.Equal(sResp, sDato)
    End Sub

    <Fact>
    Public Sub TextosParaHostYLog_SaleLaLecturaDelChip()
        Dim oTag As cTagID = ChipLeido()
        ' Space(44) and Space(30) fill the S95 frame here; only the status and the serial matter.
        oTag.CargarTAGS95(Trama("00" & Space(44) & "PP123456".PadRight(16) & Space(30)))
        ' One-byte tags 82, 95 and 9A are written as 0082, 0095 and 009A; 9F1E carries the serial
        ' PP123456 as the hex of its characters, and 9F5B and 9A come with zero length.
        Dim sEI As String = "30" & "9F2608" & "1122334455667788" & "0082023C00" & "9F36020001" & "9F1E08" & "5050313233343536" &
            "9F100706010A03A00000" & "9F3303E0F8C8" & "9F1A020858" & "0095050000000000" & "9F370412345678" & "9F5B00" & "5F340101" & "009A00"
        Assert.Equal(sEI, oTag.ToTagEI())
        ' ToTagEIHEX is ToTagEI with each character written as its hex code.
        Assert.Equal(String.Concat(sEI.Select(Function(c) Hex(AscW(c)))), oTag.ToTagEIHEX())
        Assert.Equal("A0000000031010|VISA CREDITO|VISA|01|200101|01|02|0000000000|E800|Z3|0001|3C00|00|0|0|1 - ", oTag.ToLogEI())
        Assert.Contains("ChipConditionCode: 0" & vbCrLf & "TerminalActionCode: 1-" & vbCrLf, oTag.ToTexto())
    End Sub

    <Fact>
    Public Sub ToTagEI_SoloParaCardId2()
        Dim oTag As New cTagID
        oTag.CargarTAGC30(RespuestaEMV("C31", "00", Bytes("4F 07 A0000000041010")))
        Assert.Equal(1, oTag.CardId)
        ' ToTagEI is empty for CardId 1, which comes here from the AID A0000000041010.
        Assert.Equal("", oTag.ToTagEI())
        ' A swiped chip card sends only its condition code; here no AID is known, so 2.
        oTag = New cTagID
        oTag.CargarTAGC30(RespuestaEMV("C31", "21", Tlv("C2", ";4111111111111111=25122010000?")))
        oTag.CardId = 2
        ' The lone pair is 32 for condition code 2, against the leading 30 for code 0 in the chip
        ' read of TextosParaHostYLog_SaleLaLecturaDelChip.
        Assert.Equal("32", oTag.ToTagEI())
    End Sub

    <Fact>
    Public Sub TagRI_TomaLaRespuestaDelEmisorSoloTrasUnaLecturaDeChip()
        ' Each issuer part is 00, the tag, a length and the value: 91 with 8 bytes, 71 with 3 and
        ' 72 with 2.
        Dim sRI As String = "0091081122334455667788" & "007103AABBCC" & "007202DDEE"
        Dim oTag As cTagID = ChipLeido()
        oTag.TagRI = sRI
        Assert.Equal("1122334455667788", oTag.IssuerAuthenticationData)
        Assert.Equal("AABBCC", oTag.IssuerScript71)
        Assert.Equal("DDEE", oTag.IssuerScript72)
        oTag = New cTagID
        oTag.CargarTAGC30(C31Banda)
        ' After a stripe read the same TagRI leaves the issuer fields empty.
        oTag.TagRI = sRI
        Assert.Equal("", oTag.IssuerAuthenticationData)
        Assert.Equal("", oTag.IssuerScript72)
    End Sub

    <Fact>
    Public Sub ChipConditionCode_SegunComoSeLeyoLaTarjetaChip()
        Assert.Equal("0", ChipLeido().ChipConditionCode)
        Dim oTag As New cTagID
        ' This swipe's track 2 has 2512201 where C31Banda has 2512101; with CardId 2 the first
        ' counts as a chip card for CardCHIP and the second does not, which empties the code.
        oTag.CargarTAGC30(RespuestaEMV("C31", "21", Tlv("C2", ";4111111111111111=25122010000?")))
        Assert.Equal("", oTag.ChipConditionCode)
        oTag.CardId = 2
        Assert.True(oTag.CardCHIP())
        Assert.Equal("2", oTag.ChipConditionCode)
        ' With no AID known the code is 2; once an AID is set it becomes 1.
        oTag.ApplicationIdentifier = "A0000000031010"
        Assert.Equal("1", oTag.ChipConditionCode)
        oTag.CargarTAGC30(C31Banda)
        oTag.CardId = 2
        Assert.False(oTag.CardCHIP())
        Assert.Equal("", oTag.ChipConditionCode)
    End Sub

    <Theory>
    <InlineData("A0000000031010", 2)>
    <InlineData("A0000000041010", 1)>
    <InlineData("A0000001523010", 3)>
    <InlineData("A0000000251010", 4)>
    <InlineData("A0000009991010", 0)>
    Public Sub ApplicationIdCard_SegunElAID(ByVal sAID As String, ByVal nCard As Integer)
        Dim oTag As New cTagID With {.ApplicationIdentifier = sAID}
        ' The first four AIDs give 2, 1, 3 and 4; an AID not listed gives 0.
        Assert.Equal(nCard, oTag.ApplicationIdCard())
    End Sub

    <Theory>
    <InlineData("VISA CREDITO", "VISA", "VISA CREDITO")>
    <InlineData("VISA-CREDITO", "VISA", "VISA")>
    <InlineData("Débito", "BANCO DE CREDITO", "BANCO CREDITO")>
    <InlineData("A.B", "C.D", "")>
    Public Sub ApplicationDisplay_RechazaNombresConOtrosCaracteres(ByVal sNombre As String, ByVal sEtiqueta As String, ByVal sMuestra As String)
        Dim oTag As New cTagID
        ' A 9F12 name with a '-', an accent or a '.' is not shown and the label is used instead; a
        ' label with a '.' leaves nothing, and BANCO DE CREDITO is shown as BANCO CREDITO.
        oTag.CargarTAGC30(RespuestaEMV("C31", "00", Tlv("9F12", sNombre) & Tlv("50", sEtiqueta)))
        Assert.Equal(sMuestra, oTag.ApplicationDisplay())
    End Sub

    <Fact>
    Public Sub TransactionAmountAutorized_GuardaCentavos()
        ' 12.34 is kept as 1234 cents and read back as 12.34; a negative amount stores 0.
        Dim oTag As New cTagID With {.TransactionAmountAutorized = 12.34}
        Assert.Equal(1234L, oTag.TransactionAmount)
        Assert.Equal(12.34, oTag.TransactionAmountAutorized)
        oTag.TransactionAmountAutorized = -5
        Assert.Equal(0L, oTag.TransactionAmount)
    End Sub

    <Theory>
    <InlineData("0", "0858")>
    <InlineData("1", "0840")>
    <InlineData("0978", "0978")>
    Public Sub TransactionCurrencyCode_Atajos0y1(ByVal sValor As String, ByVal sMoneda As String)
        ' 0 stands for 0858 and 1 for 0840; any other value, here 0978, is kept as given.
        Dim oTag As New cTagID With {.TransactionCurrencyCode = sValor}
        Assert.Equal(sMoneda, oTag.TransactionCurrencyCode)
    End Sub

    <Theory>
    <InlineData(2, "02")>
    <InlineData(0, "00")>
    Public Sub TransactionTypeOp_DaElTipoDeTransaccion(ByVal nOperacion As Integer, ByVal sTipo As String)
        ' TransactionTypeOp is set after the 09 in the initializer and overwrites it: 2 gives 02
        ' and 0 gives 00.
        Dim oTag As New cTagID With {.TransactionType = "09", .TransactionTypeOp = nOperacion}
        Assert.Equal(sTipo, oTag.TransactionType)
    End Sub

    <Fact>
    Public Sub Iniciar_DejaLaTransaccionAnteriorAtras()
        ' CID 00 makes the action code 0 before Iniciar. Afterwards the code is 1, the chip read
        ' and TrackII are gone, the currency is 0858 again and HostProcess is HOST_DECLINED.
        Dim oTag As cTagID = ChipLeido(sCID:="00")
        oTag.TransactionCurrencyCode = "1"
        Assert.Equal(0, oTag.TerminalActionCode(""))
        oTag.Iniciar()
        Assert.Equal(1, oTag.TerminalActionCode(""))
        Assert.False(oTag.LecturaCHIP)
        Assert.Equal("0858", oTag.TransactionCurrencyCode)
        Assert.Equal(cTagID.TIPO_HOSTPROCESS.HOST_DECLINED, oTag.HostProcess)
        Assert.Equal("", oTag.TrackII)
    End Sub

End Class
