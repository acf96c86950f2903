' The standard protocol's jobs, each against the pad stand-in on a port of its own.
Public Class cPinPadTests

    Private Const Pista1 As String = "B4111111111111111^PEREZ/JUAN^2512101"
    Private Const Pista2 As String = "4111111111111111=25121010000"

    <Fact>
    Public Sub CargarPROMPT_ElPadAcepta()
        ' Each test links its own COM<n> to its own pseudo-terminal, so no two tests share a port.
        Using oPad As New cPinPadSimulado(101, False)
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 101}
            Assert.True(pp.CargarPROMPT())
            Assert.Equal(cPinPad.PinPadError.ppAprobado, CType(pp.CodError, cPinPad.PinPadError))
        End Using
    End Sub

    <Fact>
    Public Sub InicializarPINPAD_CancelaSesionYBorraPantalla()
        Using oPad As New cPinPadSimulado(102, False)
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 102}
            Assert.True(pp.InicializarPINPAD(), pp.MsgError)
        End Using
    End Sub

    ' A bad check character is NAKed and the resend taken; after the third, the read fails.
    <Theory>
    <InlineData(0, True)>
    <InlineData(1, True)>
    <InlineData(3, False)>
    Public Sub LeerBANDA_DevuelveLasPistas(ByVal nChecksErrados As Integer, ByVal bLee As Boolean)
        ' The port is 103 plus the number of bad checks, so the three cases use ports 103, 104 and
        ' 106, none of which the other tests use.
        Using oPad As New cPinPadSimulado(103 + nChecksErrados, False) With {.Pista1 = Pista1, .Pista2 = Pista2, .ChecksErrados = nChecksErrados}
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 103 + nChecksErrados}, sBanda As String = ""
            ' The stub lowers ChecksErrados on every send, resends included. With 1, the first
            ' frame is NAKed and the resend arrives intact. With 3, the first frame and both
            ' resends are bad.
            Assert.Equal(bLee, pp.LeerBANDA(sBanda))
            If bLee Then
                ' The stub sends track 1 before track 2, but the library returns "B", then track
                ' 2, then track 1, each followed by vbCr.
                Assert.Equal("B" & Pista2 & vbCr & Pista1 & vbCr, sBanda)
            Else
                Assert.Equal("Error al Leer BANDA", pp.MsgError)
            End If
        End Using
    End Sub

    <Fact>
    Public Sub LeerCHIP_IniciaLaLectura()
        Using oPad As New cPinPadSimulado(107, False)
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 107}, sBanda As String = Nothing
            ' The stub only ACKs I00 and I01 and ignores I04, so no card data comes back and
            ' sBanda ends empty rather than Nothing.
            Assert.True(pp.LeerCHIP(sBanda), pp.MsgError)
            Assert.Equal("", sBanda)
            ' A frame the pad refused would leave its NAK for the next job.
            Assert.False(pp.VerificarClaveMaestra(2))
            Assert.Equal("Falta Cargar Clave Maestra", pp.MsgError)
        End Using
    End Sub

    <Fact>
    Public Sub IngresarPIN_DevuelveElBloquePIN()
        Using oPad As New cPinPadSimulado(108, False) With {.PIN = "1234"}
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 108}, sPIN As String = ""
            ' The PIN entry selects master key 0 first, so one must be loaded.
            Assert.True(pp.TransferirClaveMaestra("0123456789ABCDEF"))
            Assert.True(pp.IngresarPIN("4111111111111111", "FEDCBA9876543210", "Monto", "100", sPIN), pp.MsgError)
            ' The stub's block is the clear format 0 block, so the working key has no effect.
            ' "041234FFFFFFFFFF" XOR "0000111111111111" (the rightmost 12 card digits, without the
            ' check digit) gives "041225EEEEEEEEEE".
            Assert.Equal("041225EEEEEEEEEE", sPIN)
        End Using
        ' A pad that answers with no ACK, only stray bytes and EOT, gets the frame twice, not forever.
        Using oPad As New cPinPadSimulado(114, False) With {.PIN = "1234", .TeclaCancelar = True, .AcksErrados = 2}
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 114}, sPIN As String = ""
            Assert.True(pp.TransferirClaveMaestra("0123456789ABCDEF"))
            ' No valid ACK comes before the EOT, so the job fails as a communication error, not as
            ' a cancel.
            Assert.False(pp.IngresarPIN("4111111111111111", "FEDCBA9876543210", "Monto", "100", sPIN))
            Assert.Equal("Error de Comunicacion con PinPad 2", pp.MsgError)
        End Using
    End Sub

    ' On a slow line the echo of the key load comes a byte at a time.
    <Theory>
    <InlineData(109, 0)>
    <InlineData(115, 100)>
    Public Sub ClaveMaestra_SeCargaVerificaYSelecciona(ByVal nPuerto As Integer, ByVal nPausaPorByte As Integer)
        ' At 100 ms a byte, the echo of the key load takes well over a second to arrive.
        Using oPad As New cPinPadSimulado(nPuerto, False) With {.PausaPorByte = nPausaPorByte}
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = nPuerto}
            ' Before any load, the stub answers the check with "E" and NAKs the select.
            Assert.False(pp.VerificarClaveMaestra(0))
            Assert.Equal("Falta Cargar Clave Maestra", pp.MsgError)
            Assert.False(pp.SelClaveMaestra(0))
            Assert.Equal("Comando Sel. Clave Maestra No Procesado", pp.MsgError)
            ' The stub stores the key only when the library ACKs its echo, so the verify and
            ' select that follow succeed.
            Assert.True(pp.TransferirClaveMaestra("0123456789ABCDEF"), pp.MsgError)
            Assert.True(pp.VerificarClaveMaestra(0))
            Assert.True(pp.SelClaveMaestra(0))
        End Using
    End Sub

    <Fact>
    Public Sub TransferirClaveMaestra_RechazaUnEcoDistinto()
        ' The single bad check falls on the echo of the key load, so the library does not ACK it
        ' and the stub never stores the key.
        Using oPad As New cPinPadSimulado(110, False) With {.ChecksErrados = 1}
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 110}
            Assert.False(pp.TransferirClaveMaestra("0123456789ABCDEF"))
            Assert.Equal("Comando Transferir Clave Maestra No Procesado", pp.MsgError)
            Assert.False(pp.VerificarClaveMaestra(0))
        End Using
    End Sub

    <Fact>
    Public Sub TeclaCancelarDelPad_CancelaBandaYPIN()
        ' The stub answers both Q1 and Z62 with EOT after its ACK. The key load is unaffected,
        ' because the master-key commands ignore TeclaCancelar.
        Using oPad As New cPinPadSimulado(111, False) With {.Pista2 = Pista2, .PIN = "1234", .TeclaCancelar = True}
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 111}, sDato As String = ""
            Assert.False(pp.LeerBANDA(sDato))
            Assert.Equal(cPinPad.PinPadError.ppCancel, CType(pp.CodError, cPinPad.PinPadError))
            Assert.Equal("Operacion Leer BANDA Cancelada", pp.MsgError)
            Assert.True(pp.TransferirClaveMaestra("0123456789ABCDEF"))
            Assert.False(pp.IngresarPIN("4111111111111111", "", "Monto", "100", sDato))
            Assert.Equal(cPinPad.PinPadError.ppCancel, CType(pp.CodError, cPinPad.PinPadError))
            Assert.Equal("Operacion Ingreso PIN Cancelada", pp.MsgError)
        End Using
    End Sub

    <Fact>
    Public Sub Cancelar_DetieneLaLecturaQueEspera()
        Using oPad As New cPinPadSimulado(112, False)
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 112}, sBanda As String = ""
            ' With no track loaded, the stub only ACKs the read, so LeerBANDA blocks. It runs on
            ' another task so that this thread can set Cancelar after 1.5 seconds.
            Dim oLectura As Task(Of Boolean) = Task.Run(Function() pp.LeerBANDA(sBanda))
            Thread.Sleep(1500)
            pp.Cancelar = True
            Assert.False(oLectura.Result)
            Assert.Equal(cPinPad.PinPadError.ppCancel, CType(pp.CodError, cPinPad.PinPadError))
            Assert.Equal("Operacion Leer BANDA Cancelada", pp.MsgError)
        End Using
    End Sub

    <Fact>
    Public Sub LeerBANDA_SinTarjetaVenceElTiempo()
        Using oPad As New cPinPadSimulado(113, False)
            oPad.Iniciar()
            Dim pp As New cPinPad With {.Puerto = 113}, sBanda As String = ""
            ' With no card and no cancel, the stub sends nothing after the ACK, so the library's
            ' own time-out ends the read.
            Assert.False(pp.LeerBANDA(sBanda))
            Assert.Equal(cPinPad.PinPadError.ppTimeOut, CType(pp.CodError, cPinPad.PinPadError))
        End Using
    End Sub

End Class
