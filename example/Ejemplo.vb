' Runs one PinPad job as a point-of-sale program would, and prints what it gave back:
'   dotnet run --project example -- <estandar|xpi> <puerto> <job> [arguments]
' Ctrl+C sets Cancelar. The product ID is only ever what the user passes.
Module Ejemplo

    ''' <summary>
    ''' a(0) picks the protocol, a(1) the port number and a(2) the job, and the job's own arguments
    ''' follow from a(3). Because pp is declared As Object, every call on it is late-bound and
    ''' resolved at run time against whichever of the two classes was built, so jobs whose argument
    ''' lists differ between cPinPad and cPinPadXPI still compile.
    ''' </summary>
    Sub Main(ByVal a As String())
        Dim bXPI As Boolean = a(0) = "xpi"
        Dim pp As Object = If(bXPI, New cPinPadXPI(), New cPinPad())
        pp.Puerto = CInt(a(1))
        ' Setting e.Cancel keeps the process alive, so the job that is running sees Cancelar,
        ' returns with its own error, and the results below are still printed.
        AddHandler Console.CancelKeyPress, Sub(o, e)
                                               e.Cancel = True
                                               pp.Cancelar = True
                                           End Sub
        ' Every output starts empty, so the printing at the end skips whatever the job did not
        ' fill.
        Dim bOk As Boolean, sBanda As String = "", sPIN As String = "", sKSN As String = "", sSerie As String = "", sDato As String = ""
        Dim oTag As cTagID = Nothing
        Select Case a(2)
            Case "prompt" : bOk = pp.CargarPROMPT()
            Case "inicializar" : bOk = pp.InicializarPINPAD()
            Case "mensaje" : bOk = pp.MostrarMsg(a(3), a(4), a(5), a(6))
            Case "banda"
                If Not bXPI Then
                    bOk = pp.LeerBANDA(sBanda)
                Else
                    ' BandaControl stays True unless the fourth argument is "sincontrol". With
                    ' only three arguments, OrElse stops at the length test before a(3) is read.
                    pp.BandaControl = a.Length < 4 OrElse a(3) <> "sincontrol"
                    bOk = pp.LeerBANDA(oTag)
                End If
            Case "chip"
                If Not bXPI Then
                    bOk = pp.LeerCHIP(sBanda)
                Else
                    ' A sale: read the card, ask the chip for its cryptogram, give it the host's answer.
                    pp.ProductoID = a(3)
                    ' The same amount a(4) and integer a(5) go unchanged to both LeerCHIP and
                    ' LeerCHIPARQC.
                    bOk = pp.LeerCHIP(oTag, CDbl(a(4)), CInt(a(5)))
                    Informar("LeerCHIP", bOk, pp)
                    ' The cryptogram and host-answer steps run only when the read succeeded and
                    ' oTag reports LecturaCHIP; otherwise the job ends after LeerCHIP.
                    If bOk AndAlso oTag.LecturaCHIP Then
                        bOk = pp.LeerCHIPARQC(oTag, CDbl(a(4)), CInt(a(5)))
                        Informar("LeerCHIPARQC", bOk, pp)
                        oTag.AuthorizationResponseCode = a(6)
                        oTag.AuthorizationCode = a(7)
                        ' Only a response code of "00" marks the host as authorising; any other
                        ' code, such as "05", gives HOST_DECLINED.
                        oTag.HostProcess = If(a(6) = "00", cTagID.TIPO_HOSTPROCESS.HOST_AUTHORISED, cTagID.TIPO_HOSTPROCESS.HOST_DECLINED)
                        ' The ninth argument, TagRI, is optional.
                        If a.Length > 8 Then oTag.TagRI = a(8)
                        ' From here bOk holds only RespuestaCHIP's result; the two earlier steps
                        ' were each reported right after they ran.
                        bOk = pp.RespuestaCHIP(oTag)
                    End If
                End If
            Case "tag" : bOk = pp.LeerEMVTag(a(3), sDato)
            Case "tags"
                bOk = pp.LeerEMVTags(a(3), sDato)
                ' Turns each character into two hex digits, padded on the left, so a character
                ' whose code is 5 becomes "05" and one whose code is 0x9F becomes "9F".
                sDato = String.Concat(sDato.Select(Function(c) Hex(Asc(c)).PadLeft(2, "0"c)))
            Case "grabartag" : bOk = pp.GrabarTAG(a(3), a(4))
            Case "actualizartag" : bOk = pp.ActualizarTAG(a(3), a(4))
            Case "script" : bOk = pp.GrabarSCRIPT(a(3), a(4))
            Case "presente" : bOk = pp.TarjetaPRESENTE()
            Case "liberar" : bOk = pp.LiberarTARJETA()
            Case "cadena" : bOk = pp.LeerCADENA()
            Case "pin"
                If Not bXPI Then
                    bOk = pp.IngresarPIN(a(3), a(4), a(5), a(6), sPIN)
                Else
                    pp.ProductoID = a(3)
                    ' After the product ID, the XPI version takes the same four arguments as the
                    ' standard one, plus a key serial number that it fills.
                    bOk = pp.IngresarPIN(a(4), a(5), a(6), a(7), sPIN, sKSN)
                End If
            Case "pinv2"
                pp.ProductoID = a(3)
                bOk = pp.IngresarPINV2(a(4), a(5), a(6), a(7), sPIN, sKSN, sSerie)
            Case "cargarclave" : bOk = pp.TransferirClaveMaestra(a(3))
            Case "verificarclave" : bOk = pp.VerificarClaveMaestra(CInt(a(3)))
            Case "selclave" : bOk = pp.SelClaveMaestra(CInt(a(3)))
            Case "prueba" : pp.PruebaComando()
        End Select
        ' For an XPI chip sale this reports the last step that ran.
        Informar(a(2), bOk, pp)
        ' The line is printed only when a PIN came back; the key serial number and the pad serial
        ' number may still be empty.
        If sPIN <> "" Then Console.WriteLine("NroPIN: " & sPIN & "  KeySerialNumber: " & sKSN & "  PPSerialNumber: " & sSerie)
        If sDato <> "" Then Console.WriteLine("Dato: " & sDato)
        ' When a tag object came back, its Banda replaces any stripe text, so XPI stripe and chip
        ' reads print their track data like a standard read.
        If oTag IsNot Nothing Then sBanda = oTag.Banda
        ' The vbCr separators between tracks are shown as " | " so that all the tracks stay on one
        ' line.
        If sBanda <> "" Then Console.WriteLine("Banda: " & sBanda.Replace(vbCr, " | "))
        If oTag IsNot Nothing Then
            Console.Write(oTag.ToTexto())
            Console.WriteLine("ToTagEI: " & oTag.ToTagEI())
            Console.WriteLine("ToLogEI: " & oTag.ToLogEI())
        End If
    End Sub

    ''' <summary>
    ''' CodError and MsgError are read late-bound, from whichever pad class ran the job.
    ''' </summary>
    Private Sub Informar(ByVal sJob As String, ByVal bOk As Boolean, ByVal pp As Object)
        Console.WriteLine(sJob & ": " & bOk & "  CodError: " & pp.CodError & "  MsgError: " & pp.MsgError)
    End Sub

End Module
