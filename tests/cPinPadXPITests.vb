' The XPI protocol's jobs, each against the pad stand-in on a port of its own.
Public Class cPinPadXPITests

    ''' <summary>
    ''' Product identifier given to cPinPadXPI.ProductoID by the chip and PIN tests; without it
    ''' LeerCHIP, LeerCHIPARQC and IngresarPINV2 fail with "ERROR en Comando", as
    ''' SinProductoID_SeRechazanChipYPIN shows.
    ''' </summary>
    Private Const ProductoID As String = "951DD7B1-072B-4496-845B-22B03D6CA25C"
    ''' <summary>
    ''' Raw stripe tracks with their sentinels. The chip's tag 57 in PadConChip carries 25122010000
    ''' where Pista2 has 25121010000, so the digits in TrackII tell whether the stripe or the chip
    ''' was read.
    ''' </summary>
    Private Const Pista1 As String = "%B4111111111111111^PEREZ/JUAN^2512101?"
    Private Const Pista2 As String = ";4111111111111111=25121010000?"

    ' A VISA chip card, with the data its chip gives for the cryptogram.
    Private Shared Function PadConChip(ByVal nPuerto As Integer, Optional ByVal sAID As String = "A0000000031010") As cPinPadSimulado
        ' The pad on nPuerto also gets both stripe tracks, so a card whose chip is not taken can
        ' still be read by its stripe.
        PadConChip = New cPinPadSimulado(nPuerto, True) With {.Pista1 = Pista1, .Pista2 = Pista2}
        For Each sTag As String In {"4F=" & sAID, "9F12=VISA CREDITO", "50=VISA", "5F20=PEREZ/JUAN", "57=4111111111111111D25122010000",
                                    "5A=4111111111111111", "5F24=251231", "5F2A=0858", "95=0000008000", "9B=E800", "9F27=80", "8A=Z3",
                                    "9F26=1122334455667788", "9F36=0001", "82=3C00", "9C=00", "9F10=06010A03A00000", "9F33=E0F8C8",
                                    "9F1A=0858", "9F37=12345678"}
            ' Each entry is split at '=' into tag and value; only the first two pieces are used,
            ' so no value here holds an '='.
            PadConChip.CargarTag(sTag.Split("="c)(0), sTag.Split("="c)(1))
        Next
        ' The pad is started once all tags are loaded, so callers of PadConChip do not call
        ' Iniciar again; LeerCHIP_LeeLaBandaDeOtrasTarjetas starts only the pad it builds itself.
        PadConChip.Iniciar()
    End Function

    <Fact>
    Public Sub CargarPROMPT_ElPadAcepta()
        ' Each test has a port of its own, so no two pads in this class share one.
        Using oPad As New cPinPadSimulado(201, True)
            oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = 201}
            Assert.True(pp.CargarPROMPT())
            Assert.Equal(cPinPadXPI.PinPadError.ppAprobado, CType(pp.CodError, cPinPadXPI.PinPadError))
        End Using
    End Sub

    <Fact>
    Public Sub InicializarPINPAD_CancelaSesionYBorraPantalla()
        Using oPad As New cPinPadSimulado(202, True)
            oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = 202}
            ' MsgError is passed as the assert's message, so a failure shows the pad's error text.
            Assert.True(pp.InicializarPINPAD(), pp.MsgError)
        End Using
    End Sub

    ' A bad check character is NAKed and the resend taken; after the third, the reply is given up.
    <Theory>
    <InlineData(0, True)>
    <InlineData(1, True)>
    <InlineData(3, False)>
    Public Sub MostrarMsg_MuestraLasCuatroLineas(ByVal nChecksErrados As Integer, ByVal bMuestra As Boolean)
        ' Ports 203, 204 and 206 for 0, 1 and 3 bad check characters, so each case gets its own
        ' pad.
        Using oPad As New cPinPadSimulado(203 + nChecksErrados, True) With {.ChecksErrados = nChecksErrados}
            oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = 203 + nChecksErrados}
            Assert.Equal(bMuestra, pp.MostrarMsg("Monto", "150.75", "Inserte", "Tarjeta"))
            ' MsgError is checked only when the reply is given up; on success its text is not
            ' asserted.
            If Not bMuestra Then Assert.Equal("ERROR al Recuperar Datos de PinPad - ReIntente", pp.MsgError)
        End Using
    End Sub

    <Fact>
    Public Sub LeerBANDA_DevuelveLasTresPistas()
        Using oPad As New cPinPadSimulado(207, True) With {.Pista1 = Pista1, .Pista2 = Pista2, .Pista3 = "0123456789"}
            oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = 207}, oTag As cTagID = Nothing
            Assert.True(pp.LeerBANDA(oTag), pp.MsgError)
            ' TrackII and TrackI lose their sentinels (';', '%' and '?'), while Banda keeps each
            ' raw track as sent, each followed by vbCr, in the order track 1, 2, 3.
            Assert.Equal("4111111111111111=25121010000", oTag.TrackII)
            Assert.Equal("B4111111111111111^PEREZ/JUAN^2512101", oTag.TrackI)
            Assert.Equal("0123456789", oTag.TrackIII)
            Assert.Equal(Pista1 & vbCr & Pista2 & vbCr & "0123456789" & vbCr, oTag.Banda)
        End Using
    End Sub

    <Fact>
    Public Sub LeerBANDA_SinControlTomaUnaPista1Corta()
        Using oPad As New cPinPadSimulado(208, True) With {.Pista1 = "%B4111^X?"}
            oPad.Iniciar()
            ' With BandaControl False the short track "%B4111^X?" is taken; Banda then holds only
            ' the stripped track plus vbCr, since no other track is set.
            Dim pp As New cPinPadXPI With {.Puerto = 208, .BandaControl = False}, oTag As cTagID = Nothing
            Assert.True(pp.LeerBANDA(oTag), pp.MsgError)
            Assert.Equal("B4111^X", oTag.TrackI)
            Assert.Equal("B4111^X" & vbCr, oTag.Banda)
        End Using
    End Sub

    <Fact>
    Public Sub LeerCHIP_LeeLosDatosDelChipVISA()
        Using oPad As cPinPadSimulado = PadConChip(209)
            Dim pp As New cPinPadXPI With {.Puerto = 209, .ProductoID = ProductoID}, oTag As cTagID = Nothing
            ' 150.75 is kept as 15075 cents in TransactionAmount, and CardId 2 follows the VISA
            ' AID A0000000031010 loaded as tag 4F.
            Assert.True(pp.LeerCHIP(oTag, 150.75, 0), pp.MsgError)
            Assert.True(oTag.LecturaCHIP)
            Assert.Equal(2, oTag.CardId)
            Assert.Equal("A0000000031010", oTag.ApplicationIdentifier)
            Assert.Equal("0858", oTag.TerminalCurrencyCode)
            Assert.Equal("4111111111111111", oTag.PrimaryAccountNumber)
            ' TrackII comes from tag 57 with its 'D' turned into '='; its 2512201 digits show that
            ' the chip was read, not the stripe.
            Assert.Equal("4111111111111111=25122010000", oTag.TrackII)
            ' ApplicationDisplay gives the 9F12 name "VISA CREDITO", not the 50 label "VISA".
            Assert.Equal("VISA CREDITO", oTag.ApplicationDisplay())
            Assert.Equal(15075L, oTag.TransactionAmount)
        End Using
    End Sub

    ' Without a chip the card is read by its stripe in the C31 reply; a chip that is not VISA's is
    ' read by its stripe with S20.
    <Theory>
    <InlineData(Nothing)>
    <InlineData("A0000000041010")>
    Public Sub LeerCHIP_LeeLaBandaDeOtrasTarjetas(ByVal sAID As String)
        ' Nothing gives a pad on 210 with stripe tracks only; another brand's AID gives a chip pad
        ' on 211, already started by PadConChip.
        Using oPad As cPinPadSimulado = If(sAID Is Nothing, New cPinPadSimulado(210, True) With {.Pista1 = Pista1, .Pista2 = Pista2}, PadConChip(211, sAID))
            If sAID Is Nothing Then oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = If(sAID Is Nothing, 210, 211), .ProductoID = ProductoID}, oTag As cTagID = Nothing
            Assert.True(pp.LeerCHIP(oTag, 10, 0), pp.MsgError)
            Assert.False(oTag.LecturaCHIP)
            ' The 2512101 digits come from Pista2, so the stripe was read in both cases and
            ' LecturaCHIP stays False even where a chip answered.
            Assert.Equal("4111111111111111=25121010000", oTag.TrackII)
            Assert.Equal("B4111111111111111^PEREZ/JUAN^2512101", oTag.TrackI)
        End Using
    End Sub

    ' The transaction's currency differs from the pad's, so D14 sets it first.
    <Fact>
    Public Sub LeerCHIPARQC_DevuelveElCriptograma()
        Using oPad As cPinPadSimulado = PadConChip(212)
            Dim pp As New cPinPadXPI With {.Puerto = 212, .ProductoID = ProductoID}, oTag As cTagID = Nothing, sMoneda As String = ""
            ' LeerCHIP runs before LeerCHIPARQC, both with the same amount and last argument, here
            ' 25.5 and 1.
            Assert.True(pp.LeerCHIP(oTag, 25.5, 1), pp.MsgError)
            Assert.True(pp.LeerCHIPARQC(oTag, 25.5, 1), pp.MsgError)
            Assert.Equal("0000008000", oTag.TerminalVerificationResults)
            Assert.Equal("80", oTag.CryptogramInformationData)
            Assert.Equal("Z3", oTag.AuthorizationResponseCode)
            Assert.Equal("1122334455667788", oTag.ApplicationCryptogram)
            Assert.Equal("0001", oTag.ApplicationTransactionCounter)
            Assert.Equal("12345678", oTag.UnpredictableNumber)
            ' For this TVR of 0000008000 and CID 80 the expected action code is 2; the message
            ' argument is not checked.
            Assert.Equal(2, oTag.TerminalActionCode(""))
            ' PadConChip loaded 5F2A as 0858, so reading 0840 back shows the currency was written
            ' to the pad during the read.
            Assert.True(pp.LeerEMVTag("5F2A", sMoneda))
            Assert.Equal("0840", sMoneda)
        End Using
    End Sub

    <Fact>
    Public Sub RespuestaCHIP_DaLaRespuestaDelHostYElScript()
        Using oPad As cPinPadSimulado = PadConChip(213)
            Dim pp As New cPinPadXPI With {.Puerto = 213, .ProductoID = ProductoID}, oTag As cTagID = Nothing
            Assert.True(pp.LeerCHIP(oTag, 10, 0))
            Assert.True(pp.LeerCHIPARQC(oTag, 10, 0))
            ' The host's answer is set on the cTagID before RespuestaCHIP hands it to the chip.
            oTag.AuthorizationResponseCode = "00"
            oTag.AuthorizationCode = "123456"
            oTag.HostProcess = cTagID.TIPO_HOSTPROCESS.HOST_AUTHORISED
            ' The issuer's script blocks the application, which the next answer to the chip shows.
            oTag.TagRI = "0091081122334455667788" & "00720E" & "9F180400000001" & "8605841E000000"
            ' After a successful RespuestaCHIP no card is reported present, yet a new LeerCHIP and
            ' LeerCHIPARQC still succeed; only the second RespuestaCHIP fails, with the blocked
            ' application.
            Assert.True(pp.RespuestaCHIP(oTag), pp.MsgError)
            Assert.False(pp.TarjetaPRESENTE())
            Assert.True(pp.LeerCHIP(oTag, 10, 0))
            Assert.True(pp.LeerCHIPARQC(oTag, 10, 0))
            Assert.False(pp.RespuestaCHIP(oTag))
            Assert.Equal("XPI - ERROR al Leer Chip - Tarjeta Bloqueada - E_APP_BLOCKED", pp.MsgError)
        End Using
    End Sub

    ' 22 with no card in the reader, 99 when the chip made no cryptogram first.
    <Fact>
    Public Sub RespuestaCHIP_InformaElErrorDelChip()
        Using oPad As cPinPadSimulado = PadConChip(214)
            ' No ProductoID and no earlier LeerCHIP or LeerCHIPARQC; the two calls on fresh
            ' cTagIDs fail with different chip errors, so these asserts depend on their order.
            Dim pp As New cPinPadXPI With {.Puerto = 214}
            Assert.False(pp.RespuestaCHIP(New cTagID))
            Assert.Equal("XPI - ERROR al Leer Chip - Falla al Leer CHIP - ICC_DATA_MISSING", pp.MsgError)
            Assert.False(pp.RespuestaCHIP(New cTagID))
            Assert.Equal("XPI - ERROR al Leer Chip - Error en CHIP - NO_ATR", pp.MsgError)
        End Using
    End Sub

    <Fact>
    Public Sub LeerEMVTag_LeeUnoOVariosTags()
        Using oPad As cPinPadSimulado = PadConChip(215)
            Dim pp As New cPinPadXPI With {.Puerto = 215}, sDato As String = ""
            ' A single tag is named with four hex digits; a one-byte tag such as 4F or 9C is
            ' padded with 00.
            Assert.True(pp.LeerEMVTag("4F00", sDato))
            Assert.Equal("A0000000031010", sDato)
            ' LeerEMVTags takes a space-separated list, and its result is read by CargarTAGPAR,
            ' which keeps values only when they come inside an E2 template.
            Assert.True(pp.LeerEMVTags("4F 5F2A", sDato))
            Dim oTag As New cTagID
            oTag.CargarTAGPAR(sDato)
            Assert.Equal("A0000000031010", oTag.ApplicationIdentifier)
            Assert.Equal("0858", oTag.TerminalCurrencyCode)
            ' A list of 16 bytes or more needs both hex digits of the E1 length.
            Assert.True(pp.LeerEMVTags("9F26 9F27 9F10 9F36 9F1A 9F33 95 9B 9F37", sDato))
            ' 9F37, the last tag asked for, closes the reply with the 12345678 loaded by
            ' PadConChip.
            Assert.EndsWith(Bytes("9F370412345678"), sDato)
            ' 9F02 was never loaded by PadConChip, and reading it fails with the pad's
            ' invalid-command message.
            Assert.False(pp.LeerEMVTag("9F02", sDato))
            Assert.Equal("ERROR XPI - Comando Invalido", pp.MsgError)
        End Using
    End Sub

    <Fact>
    Public Sub GrabarTAGYActualizarTAG_SeLeenDeVuelta()
        Using oPad As cPinPadSimulado = PadConChip(216)
            Dim pp As New cPinPadXPI With {.Puerto = 216}, sDato As String = ""
            ' GrabarTAG replaces the 0858 that PadConChip loaded for 9F1A, and reading it back
            ' gives 0170.
            Assert.True(pp.GrabarTAG("9F1A", "0170"))
            Assert.True(pp.LeerEMVTag("9F1A", sDato))
            Assert.Equal("0170", sDato)
            ' ActualizarTAG changes 9C from 00 to 09, read back with the padded name 9C00.
            Assert.True(pp.ActualizarTAG("9C", "09"))
            Assert.True(pp.LeerEMVTag("9C00", sDato))
            Assert.Equal("09", sDato)
        End Using
    End Sub

    <Fact>
    Public Sub GrabarSCRIPT_ElPadLoAcepta()
        Using oPad As cPinPadSimulado = PadConChip(217)
            Dim pp As New cPinPadXPI With {.Puerto = 217}
            ' Script type 72 with the same body that tag 72 carries in the issuer response of
            ' RespuestaCHIP_DaLaRespuestaDelHostYElScript.
            Assert.True(pp.GrabarSCRIPT("72", "9F1804000000018605841E000000"))
        End Using
    End Sub

    <Fact>
    Public Sub TarjetaPRESENTEYLiberarTARJETA()
        Using oPad As cPinPadSimulado = PadConChip(218)
            Dim pp As New cPinPadXPI With {.Puerto = 218}
            ' The card loaded by PadConChip stays present until LiberarTARJETA releases it, so
            ' these three asserts must keep their order.
            Assert.True(pp.TarjetaPRESENTE())
            Assert.True(pp.LiberarTARJETA())
            Assert.False(pp.TarjetaPRESENTE())
        End Using
    End Sub

    <Fact>
    Public Sub LeerCADENA_TomaElTextoTecleado()
        Using oPad As New cPinPadSimulado(219, True) With {.Cadena = "HOLA"}
            oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = 219}
            ' The pad's keypad returns "HOLA"; only the success code is checked, then that the pad
            ' still takes a message afterwards.
            Assert.True(pp.LeerCADENA())
            Assert.Equal(cPinPadXPI.PinPadError.ppAprobado, CType(pp.CodError, cPinPadXPI.PinPadError))
            Assert.True(pp.MostrarMsg("Gracias", "", "", ""), pp.MsgError)
        End Using
    End Sub

    ' With a working key the PIN block comes alone; with none (DUKPT) the pad's serial number and the
    ' key serial number come too.
    <Fact>
    Public Sub IngresarPIN_ConClaveDeTrabajoYDUKPT()
        Using oPad As New cPinPadSimulado(220, True) With {.PIN = "1234", .Serie = "PP123456"}
            oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = 220, .ProductoID = ProductoID}
            Dim sPIN As String = "", sKSN As String = "", sSerie As String = ""
            ' With the working key 0123456789ABCDEF the PIN block comes back and sKSN is left
            ' empty.
            Assert.True(pp.IngresarPIN("4111111111111111", "0123456789ABCDEF", "Monto", "100", sPIN, sKSN), pp.MsgError)
            Assert.Equal("041225EEEEEEEEEE", sPIN)
            Assert.Equal("", sKSN)
            ' An empty key selects DUKPT: the PIN block is unchanged, sSerie gets the pad's
            ' serial, and the KSN carries that serial PP123456 inside it.
            Assert.True(pp.IngresarPINV2("4111111111111111", "", "Monto", "100", sPIN, sKSN, sSerie), pp.MsgError)
            Assert.Equal("041225EEEEEEEEEE", sPIN)
            Assert.Equal("PP123456", sSerie)
            Assert.Equal("F00PP12345600001", sKSN)
        End Using
    End Sub

    ' On a slow line the echo of the key load comes a byte at a time.
    <Theory>
    <InlineData(221, 0)>
    <InlineData(226, 100)>
    Public Sub ClaveMaestra_SeCargaVerificaYSelecciona(ByVal nPuerto As Integer, ByVal nPausaPorByte As Integer)
        ' PausaPorByte delays each byte the pad sends, 100 ms in the second case, so the echo of
        ' the key load arrives in pieces.
        Using oPad As New cPinPadSimulado(nPuerto, True) With {.PausaPorByte = nPausaPorByte}
            oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = nPuerto}
            ' Before any key is loaded, both verifying and selecting slot 0 fail; after
            ' TransferirClaveMaestra both succeed, so the order of these calls matters.
            Assert.False(pp.VerificarClaveMaestra(0))
            Assert.Equal("Falta Cargar Clave Maestra", pp.MsgError)
            Assert.False(pp.SelClaveMaestra(0))
            Assert.True(pp.TransferirClaveMaestra("0123456789ABCDEF"), pp.MsgError)
            Assert.True(pp.VerificarClaveMaestra(0))
            Assert.True(pp.SelClaveMaestra(0))
        End Using
    End Sub

    ' The configuration frames are only built; the key-block placeholders stop it.
    <Fact>
    Public Sub PruebaComando_SeDetieneEnLosBloquesDeClave()
        ' No pad is started on port 222; the outcome is read from CodError and MsgError alone.
        Dim pp As New cPinPadXPI With {.Puerto = 222}
        pp.PruebaComando()
        Assert.Equal(cPinPadXPI.PinPadError.ppError, CType(pp.CodError, cPinPadXPI.PinPadError))
        ' MsgError quotes the "&HKE" placeholder that stopped the build.
        Assert.Contains("""&HKE""", pp.MsgError)
    End Sub

    <Fact>
    Public Sub Cancelar_DetieneLaLecturaYDejaElProcesoInactivo()
        Using oPad As New cPinPadSimulado(223, True)
            oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = 223}, oTag As cTagID = Nothing
            ' LeerBANDA runs on a worker thread; this pad has no track set, so the read has no
            ' card to return and keeps waiting.
            Dim oLectura As Task(Of Boolean) = Task.Run(Function() pp.LeerBANDA(oTag))
            ' CodProceso is polled every 20 ms until the stripe command is running, then 500 ms
            ' more pass so Cancelar is set while the read is under way.
            Do Until pp.CodProceso = cPinPadXPI.PinPadProceso.ppComandoBANDA
                Thread.Sleep(20)
            Loop
            Thread.Sleep(500)
            pp.Cancelar = True
            ' Result blocks until LeerBANDA returns, which must be False with ppCancel and
            ' CodProceso back at ppInactivo.
            Assert.False(oLectura.Result)
            Assert.Equal(cPinPadXPI.PinPadError.ppCancel, CType(pp.CodError, cPinPadXPI.PinPadError))
            Assert.Equal(cPinPadXPI.PinPadProceso.ppInactivo, pp.CodProceso)
        End Using
    End Sub

    <Fact>
    Public Sub TeclaCancelarDelPad_CancelaMensajeBandaYPIN()
        ' TeclaCancelar makes the pad answer with its cancel key, so each of the three operations
        ' below ends cancelled.
        Using oPad As New cPinPadSimulado(224, True) With {.Pista2 = Pista2, .PIN = "1234", .TeclaCancelar = True}
            oPad.Iniciar()
            Dim pp As New cPinPadXPI With {.Puerto = 224, .ProductoID = ProductoID}, oTag As cTagID = Nothing, sDato As String = ""
            pp.MostrarMsg("Inserte", "Tarjeta", "", "")
            Assert.Equal(cPinPadXPI.PinPadError.ppCancel, CType(pp.CodError, cPinPadXPI.PinPadError))
            Assert.False(pp.LeerBANDA(oTag))
            Assert.Equal(cPinPadXPI.PinPadError.ppCancel, CType(pp.CodError, cPinPadXPI.PinPadError))
            ' The same sDato serves all three ByRef outputs, since only the failure and MsgError
            ' are checked.
            Assert.False(pp.IngresarPINV2("4111111111111111", "0123456789ABCDEF", "", "", sDato, sDato, sDato))
            Assert.Equal("Operacion Ingreso PIN Cancelada", pp.MsgError)
        End Using
    End Sub

    ' The product check comes before the port is opened.
    <Fact>
    Public Sub SinProductoID_SeRechazanChipYPIN()
        ' No pad on 225 and no ProductoID; oTag is a new cTagID, so all three calls give the same
        ' "ERROR en Comando".
        Dim pp As New cPinPadXPI With {.Puerto = 225}, oTag As New cTagID, sDato As String = ""
        Assert.False(pp.LeerCHIP(oTag, 10, 0))
        Assert.Equal("ERROR en Comando", pp.MsgError)
        Assert.False(pp.LeerCHIPARQC(oTag, 10, 0))
        Assert.Equal("ERROR en Comando", pp.MsgError)
        Assert.False(pp.IngresarPINV2("4111111111111111", "", "", "", sDato, sDato, sDato))
        Assert.Equal("ERROR en Comando", pp.MsgError)
    End Sub

End Class
