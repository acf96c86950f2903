Imports System.IO.Ports
Imports Thread = System.Threading.Thread
Public Class cPinPad
    '-------------------------
    ' VARIABLES
    '-------------------------
    Public Enum PinPadModelo
        ppModVF1000SE = 0
        ppModVFVX800 = 1
        ppModVFVX800CHIP = 2
    End Enum
    Private objPPEst As New cPPEstandar
    Private objCadena As New cCadena
    Private SPort As SerialPort = New SerialPort
    ''' <summary>
    ''' In seconds, compared with Timer.
    ''' </summary>
    Private Const TimeOut As Integer = 15

    ''' <summary>
    ''' Set by the caller and read only by LeerCHIP and LeerBANDA while they wait.
    ''' </summary>
    Private bCancelar As Boolean
    Private nPuerto As Integer = 1
    Private sError As String
    Public Enum PinPadError
        ppError = 0
        ppAprobado = 1
        ppNOAprobado = 2
        ppCancel = 3
        ppTimeOut = 4
    End Enum
    ''' <summary>
    ''' Holds one PinPadError value after each public call. CodError exposes it as an Integer.
    ''' </summary>
    Private nError As PinPadError

    '----------------------------------------------------------------------
    ' NOMBRE: Propiedades
    ' FUNCION: Manejo de Propiedades
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------------------------------------

    WriteOnly Property Puerto As Integer
        Set(value As Integer)
            nPuerto = value
        End Set
    End Property
    ReadOnly Property CodError() As Integer
        Get
            CodError = nError
        End Get
    End Property
    ReadOnly Property MsgError() As String
        Get
            MsgError = sError
        End Get
    End Property
    WriteOnly Property Cancelar As Boolean
        Set(value As Boolean)
            bCancelar = value
        End Set
    End Property


    '-------------------------
    ' MODULO DE SERVICIO
    '-------------------------
    '----------------------------------------
    ' NOMBRE: AbrirPuerto
    ' FUNCION: Configurar Parametros de Comunicacion
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------
    '   ====================
    Private Function AbrirPuerto() As Boolean
        ' Every public operation opens the port on entry and closes it at L0. The private helpers
        ' CancelarSESION, CancelarLeerBANDA and NotificarComando only work while one of them holds
        ' the port open.
        Dim bResp As Boolean = False
        With SPort
            ' Closing first lets the settings below take effect on a reopen. Open throws if the
            ' port is missing or busy, and that exception goes to the caller's On Error handler.
            If .IsOpen Then .Close()
            ' nPuerto defaults to 1, giving "COM1".
            .PortName = "COM" & nPuerto
            ' 1200 baud, 7 data bits, even parity and one stop bit must match the pad's serial
            ' settings.
            .DataBits = 7
            .BaudRate = 1200
            .Parity = Parity.Even
            .StopBits = StopBits.One
            .ReadBufferSize = 1024
            .WriteBufferSize = 1024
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
    '-------------------------------
    ' NOMBRE: CerrarPuerto
    ' FUNCION: Cerrar Puerto usado para comunicar
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '-------------------------
    Public Sub CerrarPuerto()
        Try
            ' Errors are discarded so this can run on every exit path, including after a failed
            ' open.
            Thread.Sleep(200)
            If SPort.IsOpen Then SPort.Close()
            Thread.Sleep(100)
        Catch Excepcion As Exception
        End Try
    End Sub

    '----------------------------------------
    ' NOMBRE: CargarPROMPT
    ' FUNCION: Borrar pantalla de TECLADO PIN
    ' ENTRADAS
    '   Ninguno
    ' SALIDA
    '   True      Carga OK
    '   False     Carga NO OK
    '
    ' CODIGO ERROR
    '   ppError                   Error de Comunicaciones
    '   ppAprobado                OK
    '   ppNOAprobado              Error de Carga
    '   ppCancel                  No usado
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------
    Public Function CargarPROMPT() As Boolean
        Dim Comando As String, Resp As String, TimeProc As Single
        sError = "" : nError = PinPadError.ppNOAprobado
        CargarPROMPT = False
        On Error GoTo L1
        If Not AbrirPuerto() Then Exit Function

        Comando = "Z8NEW AGE DATA" & Chr(ETX)
        ' Text commands are framed as STX, payload, ETX, check character. The check is computed
        ' before STX is added, so it covers only the payload and ETX.
        Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        ' Waiting for the output buffer to empty keeps the reply timer from starting while the
        ' frame is still going out at 1200 baud.
        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
        Loop
        Resp = ""
        TimeProc = Timer
        Do
            Resp = Resp & LeerTextoPuerto
            ' The whole accumulated reply is searched and ACK is tested first, so an ACK anywhere
            ' wins over a NAK or EOT in the same buffer. Only ACK counts as success here.
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                nError = PinPadError.ppAprobado
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut  '15 segundos

        If nError = PinPadError.ppAprobado Then
            CargarPROMPT = True
        Else
            sError = "Comando Cargar PROMPT No Procesado"
        End If

L0:
        Call CerrarPuerto()
        Exit Function
L1:
        nError = PinPadError.ppError
        sError = "ERROR al Cargar PROMPT - " & Err.Number & " " & Err.Description
        Resume L0
    End Function
    '----------------------------------------
    ' NOMBRE: LeerCHIP
    ' FUNCION: Lectura de Datos de Tarjeta de TIPO CHIP
    ' ENTRADAS
    '   Ninguno
    ' SALIDA
    '   Banda             Memoria de automatizador con datos cargados
    ' DEVUELVE
    '   True              Lectura Correcta
    '         Error lectura
    '   False             Cancelar
    '         Error Comunicaciones, cancelar
    ' CODIGO ERROR
    '   ppError                   Error de Comunicaciones
    '   ppAprobado                OK
    '   ppNOAprobado              Error de Lectura
    '   ppCancel                  Cancelado
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------
    Public Function LeerCHIP(ByRef Banda As String) As Boolean
        Dim TimeProc As Single, Resp As String, Comando As String, bOk As Boolean
        sError = "" : nError = PinPadError.ppNOAprobado
        ' Clears any earlier cancel request before the read starts.
        LeerCHIP = False : bOk = False : Cancelar = False
        On Error GoTo L1
        LeerCHIP = False : Banda = ""

        If Not AbrirPuerto() Then Exit Function

        ' PAR 1
        Comando = "I00" & Chr(ETX)
        Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
            ' Cancel is polled both while sending and while waiting. It jumps straight to L0,
            ' where CancelarSESION runs.
            If bCancelar Then
                nError = PinPadError.ppCancel
                GoTo L0
            End If
        Loop
        Resp = ""
        TimeProc = Timer
        bOk = False
        Do
            Resp = Resp & LeerTextoPuerto()
            ' In the chip read, EOT also counts as an answer, so only NAK or silence fails this
            ' step.
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                bOk = True
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                bOk = True
                Exit Do
            End If
            If bCancelar Then
                nError = PinPadError.ppCancel
                GoTo L0
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut

        If Not bOk Then
            sError = "Error de Comunicacion con PinPad - CHIP"
            GoTo L0
        End If

        ' PAR 2
        Comando = "I0120" & Chr(ETX)
        Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Comando = "I0401A0A40001029800" & Chr(ETX) 'AceptarTipos con menu
        Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0  'Completar transmision envio C/U
            If bCancelar Then
                nError = PinPadError.ppCancel
                GoTo L0
            End If
        Loop
        Resp = ""
        TimeProc = Timer
        bOk = False
        Do
            Resp = Resp & LeerTextoPuerto()
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                NotificarComando(Chr(ACK))
                bOk = True
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then  'Error
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                bOk = True
                Exit Do
            End If

            If bCancelar Then
                nError = PinPadError.ppCancel
                GoTo L0
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut

        If Not bOk Then
            sError = "Error de Comunicacion con PinPad - CHIP"
            GoTo L0
        End If
        LeerCHIP = bOk

L0:
        ' In the chip read, only a cancel sends CancelarSESION; other failures just close the
        ' port.
        If nError = PinPadError.ppCancel Then
            Call CancelarSESION()
            sError = "Operacion Leer CHIP Cancelada"
        End If
        Call CerrarPuerto()
        Exit Function
L1:
        nError = PinPadError.ppError
        sError = "ERROR al Leer Chip - " & Err.Number & " " & Err.Description
        Resume L0
    End Function
    '----------------------------------------
    ' NOMBRE: LeerBANDA
    ' FUNCION: Lectura de Datos de Tarjeta de TIPO BANDA
    ' ENTRADAS
    '   Ninguno
    ' SALIDA
    '   Banda             Memoria de automatizador con datos cargados
    ' DEVUELVE
    '   True              Lectura Correcta
    '         Error lectura
    '   False             Cancelar
    '         Error Comunicaciones, cancelar
    ' CODIGO ERROR
    '   ppError                   Error de Comunicaciones
    '   ppAprobado                OK
    '   ppNOAprobado              Error de Lectura
    '   ppCancel                  Cancelado
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------
    Public Function LeerBANDA(ByRef Banda As String) As Boolean
        Dim TimeProc As Single, Resp As String, Comando As String, bOk As Boolean, IndEt As Integer
        Dim IndSTX As Integer, PosEt As Integer, PosGS As Integer

        sError = "" : nError = PinPadError.ppNOAprobado
        ' Writing the Cancelar property clears bCancelar, so a flag left over from an earlier call
        ' cannot cancel this read. Setting it again during the read stops it at the next 50 ms
        ' poll.
        LeerBANDA = False : bOk = False : Cancelar = False
        On Error GoTo L1
        LeerBANDA = False : Banda = ""
        If Not AbrirPuerto() Then Exit Function

        ' PAR 1
        Comando = "Q40" & Chr(ETX)
        Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
            If bCancelar Then
                nError = PinPadError.ppCancel
                GoTo L0
            End If
        Loop
        Resp = ""
        TimeProc = Timer
        bOk = False
        Do
            Resp = Resp & LeerTextoPuerto()
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                bOk = True
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                bOk = True
                Exit Do
            End If
            If bCancelar Then
                nError = PinPadError.ppCancel
                GoTo L0
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut

        If Not bOk Then
            sError = "Error de Comunicacion con PinPad - BANDA"
            GoTo L0
        End If

        ' PAR 2
        Comando = "Q1" & Chr(ETX)
        Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
            If bCancelar Then
                nError = PinPadError.ppCancel
                GoTo L0
            End If
        Loop
        Resp = ""
        TimeProc = Timer
        bOk = False
        Do
            Resp = Resp & LeerTextoPuerto()
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                bOk = True
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then  'Error
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                bOk = True
                Exit Do
            End If

            If bCancelar Then
                nError = PinPadError.ppCancel
                GoTo L0
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut

        If Not bOk Then
            sError = "Error de Comunicacion con PinPad - BANDA"
            GoTo L0
        End If

        ' PAR 3
        Resp = ""
        nError = PinPadError.ppNOAprobado
        bOk = False
        IndEt = 1
        TimeProc = Timer
        Do
            Resp = Resp & LeerTextoPuerto()
            ' Below 25 characters the buffer is only scanned for EOT. A track frame is parsed only
            ' once ETX has arrived and at least one character follows it.
            If Len(Resp) >= 25 Then   '<STX*4>*...n...."<ETX><lrc>"
                PosEt = InStr(1, Resp, Chr(ETX))
                If PosEt > 1 And Len(Resp) > PosEt Then
                    IndSTX = InStr(1, Resp, Chr(STX))
                    PosEt = PosEt - IndSTX + 1
                    Resp = Mid(Resp, IndSTX, PosEt + 1)
                    ' PosEt now counts from STX, so Mid keeps PosEt+1 characters, STX through the
                    ' check character. The check covers characters 2 to PosEt, i.e.
                    ' payload plus ETX. Example: with ETX at 29, the frame is cut to 30
                    ' characters, checked over 2-29, and compared with character 30.
                    If Asc(Mid(Resp, PosEt + 1, 1)) = objPPEst.LRC(Mid(Resp, 2, PosEt - 1)) Then
                        Call NotificarComando(Chr(ACK))
                        bOk = True
                        Exit Do
                    Else
                        Resp = ""
                        IndEt = IndEt + 1
                        ' Same retry rule as the PIN read: NAK after the first and second bad
                        ' check, EOT after the third.
                        If IndEt > 3 Then
                            Call NotificarComando(Chr(EOT))
                            Exit Do
                        Else
                            Call NotificarComando(Chr(NAK))
                        End If
                    End If
                End If
            Else
                ' EOT before a full frame means the pad cancelled the swipe.
                PosGS = InStr(1, Resp, Chr(EOT))
                If PosGS > 0 Then
                    Resp = Mid(Resp, 1, PosGS + 1)
                    nError = PinPadError.ppCancel
                    Exit Do
                End If
            End If
            If Timer - TimeProc > TimeOut Then
                Resp = ""
                nError = PinPadError.ppTimeOut
                Exit Do
            End If
            If bCancelar Then
                nError = PinPadError.ppCancel
                GoTo L0
            End If
            Thread.Sleep(50)
        Loop
        ' After a normal end or a time-out, the read screen and the session are cancelled here. On
        ' a cancel, the same two calls run at L0 instead, so they run once either way.
        If Not nError = PinPadError.ppCancel Then
            Call CancelarLeerBANDA()
            Call CancelarSESION()
        End If
        If bOk Then
            bOk = False
            ' A valid track reply starts with STX and "81.", followed by fields separated by FS
            ' (28).
            If Asc(Mid(Resp, 1, 1)) = STX And Mid(Resp, 2, 3) = "81." Then 'OK
                Resp = Mid(Resp, 5)
                PosGS = InStr(1, Resp, Chr(FS))
                If PosGS > 1 Then
                    ' Example with fields "X<FS>Y<FS>": Banda becomes "B" & Y & CR & X & CR when Y
                    ' does not start with B or b, otherwise Y & CR & X & CR. A blank first field
                    ' drops X. A blank second field leaves X & CR with no B added.
                    If Trim(Mid(Resp, 1, PosGS - 1)) <> "" Then Banda = Mid(Resp, 1, PosGS - 1) & Chr(13)
                End If
                If PosGS > 0 Then Resp = Mid(Resp, PosGS + 1)

                PosGS = InStr(1, Resp, Chr(FS))
                If PosGS > 1 Then
                    If Trim(Mid(Resp, 1, PosGS - 1)) <> "" Then
                        Banda = Mid(Resp, 1, PosGS - 1) & Chr(13) & Banda
                        If UCase(Mid(Banda, 1, 1)) <> "B" Then Banda = "B" & Banda
                    End If
                End If
                If PosGS > 0 Then Resp = Mid(Resp, PosGS + 1)

                nError = PinPadError.ppAprobado
                bOk = True
            Else
                nError = PinPadError.ppNOAprobado
                sError = "Error al Leer BANDA"
            End If
        Else
            If Not nError = PinPadError.ppCancel Then
                sError = "Error al Leer BANDA"
            End If
        End If

        LeerBANDA = bOk
L0:
        If nError = PinPadError.ppCancel Then
            Call CancelarLeerBANDA()
            Call CancelarSESION()
            sError = "Operacion Leer BANDA Cancelada"
        End If
        Call CerrarPuerto()
        Exit Function
L1:
        nError = PinPadError.ppError
        sError = "ERROR al Leer Banda - " & Err.Number & " " & Err.Description
        Resume L0
    End Function
    '----------------------------------------
    ' NOMBRE: IngresarPIN
    ' FUNCION: Pedir Ingreso de PIN en el Teclado PinPad
    ' ENTRADAS
    '   NroTarjeta               Identificador de la tarjeta. Tarjeta que fue pasada por el lector
    '   ClaveTrabajo             Clave BDK ya Encriptada con la maestra
    ' SALIDA
    '   NroPIN                   PIN clave encriptado con Clave de Trabajo
    ' DEVUELVE
    '   True              Lectura Correcta
    '         Error lectura
    '   False             Cancelar
    '         Error Comunicaciones, cancelar
    ' CODIGO ERROR
    '   ppError                   Error de Comunicaciones
    '   ppAprobado                OK
    '   ppNOAprobado              Error de Lectura
    '   ppCancel                  Cancelado
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------
    Public Function IngresarPIN(NroTarjeta As String, ClaveTrabajo As String, Mensaje1 As String, Mensaje2 As String, ByRef NroPIN As String) As Boolean
        Dim TimeProc As Single, Resp As String, Comando As String, bOk As Boolean, PosEt As Integer
        Dim NroAtenciones As Integer, IndSTX As Integer
        sError = ""
        nError = PinPadError.ppNOAprobado
        IngresarPIN = False : bOk = False

        On Error GoTo L1
        NroPIN = ""

        If Not AbrirPuerto() Then Exit Function

        ' PAR 1
        NroAtenciones = 1
        ' Step 1 of the PIN read is SI-framed. ACK or EOT lets the PIN request go out; NAK or
        ' silence ends the call with "Error de Comunicacion con PinPad 1".
        Comando = "080" & Chr(SO)
        ' Key commands use SI (15) and SO (14) in place of STX and ETX, with the check over the
        ' payload and SO.
        Comando = Chr(SI) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
        Loop
        Resp = ""
        TimeProc = Timer
        Do
            Resp = Resp & LeerTextoPuerto()
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                bOk = True
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                bOk = True
                Exit Do
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut

        If Not bOk Then
            sError = "Error de Comunicacion con PinPad 1"
            GoTo L0
        End If

        ' PAR 2
        nError = PinPadError.ppNOAprobado
        bOk = False

        NroAtenciones = 1
        Do
            ' The card number and both messages are separated by FS (28). ClaveTrabajo is followed
            ' directly by "0412N" with no separator.
            Comando = "Z62." & NroTarjeta & Chr(FS) & ClaveTrabajo & "0412N" & Mensaje1 & Chr(FS)
            Comando = Comando & Mensaje2 & Chr(FS) & Chr(ETX)
            Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
            Call EscribirTextoPuerto(Comando)

            Do While SPort.BytesToWrite <> 0
                Thread.Sleep(50)
            Loop
            Resp = ""
            TimeProc = Timer
            Do
                Resp = Resp & LeerTextoPuerto()
                ' NroAtenciones drives the resend loop. ACK sets it to 4 to stop, and each NAK
                ' adds one and resends the frame, so the frame is sent at most three times. EOT
                ' ends the wait only after a resend; on the first send it is ignored and the wait
                ' runs on to the time-out.
                If InStr(1, Resp, Chr(ACK)) > 0 Then
                    bOk = True
                    NroAtenciones = 4
                    Exit Do
                ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                    NroAtenciones = NroAtenciones + 1
                    Exit Do
                ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then  'es cancel desde PC o cancel desde Pinpad
                    If NroAtenciones > 1 Then
                        NroAtenciones = 4
                        Exit Do
                    End If
                End If
                Thread.Sleep(50)
            Loop While (Timer - TimeProc) <= TimeOut
            ' If nothing at all is received in a 15-second wait, resending stops at once.
            If Resp = "" Then Exit Do
            ' A wait that ran out on EOT after the first send, or on stray bytes, counts as a send
            ' too, so the frame still goes out at most three times.
            If NroAtenciones < 4 And InStr(1, Resp, Chr(NAK)) = 0 Then NroAtenciones = NroAtenciones + 1
        Loop Until NroAtenciones > 3

        ' Reaching here without an ACK, whether after resends or silence, is reported as ppError.
        If Not bOk Then
            nError = PinPadError.ppError
            sError = "Error de Comunicacion con PinPad 2"
            GoTo L0
        End If

        ' PAR 3
        Resp = ""
        nError = PinPadError.ppNOAprobado
        bOk = False
        NroAtenciones = 1
        TimeProc = Timer

        Do
            Resp = Resp & LeerTextoPuerto()   'Estará cancelado o disponible.
            If Len(Resp) >= 27 Then
                PosEt = InStr(1, Resp, Chr(ETX))
                If PosEt > 0 Then
                    PosEt = InStr(1, Resp, Chr(STX))
                    Resp = Mid(Resp, PosEt, 27)
                    ' The PIN reply is cut to exactly 27 characters from STX. Character 27 must
                    ' equal objPPEst.LRC over characters 2 to 26. That is the same span the frame
                    ' builders use: payload plus terminator, without STX.
                    If Asc(Mid(Resp, 27, 1)) = objPPEst.LRC(Mid(Resp, 2, 25)) Then
                        ' A good PIN frame is answered with ACK and then EOT. A bad check
                        ' character gets NAK so the pad resends it. The third bad one gets EOT and
                        ' ends the wait.
                        Call NotificarComando(Chr(ACK) & Chr(EOT))
                        bOk = True
                        Exit Do
                    Else
                        Resp = ""
                        NroAtenciones = NroAtenciones + 1
                        If NroAtenciones > 3 Then
                            Call NotificarComando(Chr(EOT))
                            Exit Do
                        Else
                            Call NotificarComando(Chr(NAK))
                        End If
                    End If
                Else
                    Resp = ""
                End If
            Else
                ' If EOT arrives before 27 characters, the pad cancelled PIN entry. That is
                ' reported as ppCancel, not as a read error.
                PosEt = InStr(1, Resp, Chr(EOT))
                If PosEt > 0 Then
                    Resp = ""
                    nError = PinPadError.ppCancel    'Cancelado por Pinpad usar el codigo 4
                    Exit Do
                End If
            End If
            If Timer - TimeProc > TimeOut Then
                Resp = ""
                nError = PinPadError.ppTimeOut
                Exit Do
            End If
            Thread.Sleep(50)
        Loop

        ' Sent on every exit from the PIN wait, success included, so the pad is left idle for the
        ' next command.
        Call CancelarSESION()   'Si queda colgado vuelvo a reiniciar

        If bOk And Len(Resp) = 27 Then
            bOk = False
            If Asc(Mid(Resp, 1, 1)) = STX And Mid(Resp, 2, 3) = "71." Then 'OK
                nError = PinPadError.ppAprobado
                ' Worked layout of the 27 characters: 1 is STX, 2-4 are "71.", 5-9 are skipped,
                ' 10-25 are the 16-character encrypted PIN returned in NroPIN, and 26 lies inside
                ' the checked span.
                NroPIN = Mid(Resp, 10, 16)
                bOk = True
            Else
                nError = PinPadError.ppNOAprobado
                sError = "Error en Ingreso de PIN"
            End If
        Else          'Cancelar Pinpad
            If nError = PinPadError.ppCancel Then
                sError = "Operacion Ingreso PIN Cancelada"
            Else
                sError = "Error en Ingreso de PIN"
            End If
        End If
        IngresarPIN = bOk

L0:
        Call CerrarPuerto()
        Exit Function
L1:
        nError = PinPadError.ppError
        sError = "ERROR al Ingresar PIN - " & Err.Number & " " & Err.Description
        Resume L0
    End Function
    '----------------------------------------
    ' NOMBRE: NotificarComando
    ' FUNCION: Envio de Aceptar o Cancelar al PinPad
    ' ENTRADAS
    '   CarComando               Caracter de Aceptar o Cancelar
    '                                  Chr(6)=Aceptar
    '                                  Chr(4)=Cancelar
    ' SALIDA
    ' DEVUELVE
    ' CODIGO ERROR
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------
    Private Sub NotificarComando(CarComando As String)
        On Error Resume Next
        ' Errors are ignored. The sub returns only once the output buffer is empty, so anything
        ' written afterwards follows this character.
        Call EscribirTextoPuerto(CarComando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
        Loop
    End Sub


    '------------------------------------------------
    '
    '----------------------------------------
    ' NOMBRE: CancelarSESION
    ' FUNCION: Inicializar el PINPAD Cancelando posible comando colgado
    ' ENTRADAS
    '   Ninguno
    ' SALIDA
    '   True      Carga OK
    '   False     Carga NO OK
    '
    ' CODIGO ERROR
    '   ppError                   Error de Comunicaciones
    '   ppAprobado                OK
    '   ppNOAprobado              Error de Carga
    '   ppCancel                  No usado
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '-------------------------------------------------------------------------------------------------------------
    Private Function CancelarSESION() As Boolean
        Dim TimeProc As Single, Comando As String = "", Resp As String
        On Error GoTo L1
        CancelarSESION = False
        Thread.Sleep(100)

        Call EscribirTextoPuerto(Comando)
        ' Any bytes still waiting are read and discarded before "72" is sent, so an old reply
        ' cannot be taken as the answer to it.
        Do While SPort.BytesToRead <> 0
            Resp = LeerTextoPuerto()
            Thread.Sleep(50)
        Loop
        '--------------------------------------------------------
        Comando = "72" & Chr(ETX)
        Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
        Loop
        Resp = ""
        TimeProc = Timer
        Do
            Resp = Resp & LeerTextoPuerto()
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                ' ACK or EOT counts as done. NAK, a time-out or any error returns False.
                Return True
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                Return True
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut

L0:
        Return CancelarSESION
L1:
        GoTo L0
    End Function
    '----------------------------------------
    ' NOMBRE: CancelarLeerBANDA
    ' FUNCION: Cancelar Pantalla de LEER BANDA
    ' ENTRADAS
    '   Ninguno
    ' SALIDA
    '   True      Carga OK
    '   False     Carga NO OK
    '
    ' CODIGO ERROR
    '   ppError                   Error de Comunicaciones
    '   ppAprobado                OK
    '   ppNOAprobado              Error de Carga
    '   ppCancel                  No usado
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '-------------------------------------------------------------------------------------------------------------
    Private Function CancelarLeerBANDA() As Boolean
        Dim TimeProc As Single, Resp As String, Comando As String = ""
        On Error GoTo L1
        CancelarLeerBANDA = False

        Call EscribirTextoPuerto(Comando)
        ' Same drain and reply rules as CancelarSESION, here for "Q3".
        Do While SPort.BytesToRead <> 0
            Resp = LeerTextoPuerto()
            Thread.Sleep(50)
        Loop
        '--------------------------------------------------------

        Comando = "Q3" & Chr(ETX)
        Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
        Loop
        Resp = ""
        TimeProc = Timer
        Do
            Resp = Resp & LeerTextoPuerto()
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                Return True
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                Return True
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut

L0:
        Return CancelarLeerBANDA
L1:
        GoTo L0
    End Function

    '----------------------------------------------------------------------
    ' NOMBRE: InicializarPINPAD
    ' FUNCION: Cancelar posibles sesiones y Borrar PROMPT
    ' ENTRADAS
    ' SALIDA
    ' DEVUELVE
    '       True            Inicializacion Exitosa
    '       False           No se pudo Inicializar
    ' CODIGO ERROR
    '       ppError                   Error de Comunicaciones
    '       ppAprobado                OK
    '       ppNOAprobado              Error al Inicializar
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------------------------------------
    Public Function InicializarPINPAD() As Boolean
        Dim TimeProc As Single, Comando As String, Resp As String
        sError = "" : nError = PinPadError.ppNOAprobado
        On Error GoTo L1
        InicializarPINPAD = False
        If Not AbrirPuerto() Then Exit Function

        ' PAR 1
        If Not CancelarSESION() Then
            sError = "Comando Inicializar PinPad No Procesado"
            GoTo L0
        End If

        ' Each of the three steps must get ACK. nError is reset before each step so an earlier ACK
        ' cannot carry over.
        nError = PinPadError.ppNOAprobado
        '--------------------------------------------------------
        Comando = "Z8NEW AGE DATA" & Chr(ETX)
        Comando = Chr(STX) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
        Loop
        Resp = ""
        TimeProc = Timer
        Do
            Resp = Resp & LeerTextoPuerto()
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                nError = PinPadError.ppAprobado
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut

        If Not nError = PinPadError.ppAprobado Then
            sError = "Comando Inicializar PinPad No Procesado"
            GoTo L0
        End If

        nError = PinPadError.ppNOAprobado
        '--------------------------------------------------------
        Comando = "122" & Chr(SO)
        Comando = Chr(SI) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
        Loop
        Resp = ""
        TimeProc = Timer
        Do
            Resp = Resp & LeerTextoPuerto()
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                nError = PinPadError.ppAprobado
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut

        If nError = PinPadError.ppAprobado Then
            InicializarPINPAD = True
        Else
            sError = "Comando Inicializar PinPad No Procesado"
        End If

L0:
        Call CerrarPuerto()
        Exit Function
L1:
        nError = PinPadError.ppError
        sError = "ERROR al Inicializar PinPad - " & Err.Number & " " & Err.Description
        Resume L0
    End Function
    '----------------------------------------------------------------------
    ' NOMBRE: TransferirClaveMaestra
    ' FUNCION: Cargar Clave Maestra de Encriptacion en PINPAD
    ' ENTRADAS
    '   ClaveMaestra              Clave de Desencriptacion
    ' SALIDA
    ' DEVUELVE
    '       True            Carga Correcta
    '       False           No se pudo cargar
    ' CODIGO ERROR
    '       ppError                   Error de Comunicaciones
    '       ppAprobado                OK
    '       ppNOAprobado              Error al Cargar
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------------------------------------
    Public Function TransferirClaveMaestra(ClaveMaestra As String) As Boolean
        Dim TimeProc As Single, Resp As String, Comando As String, bOk As Boolean
        Dim NroAtenciones As Integer, PosEt As Integer

        sError = "" : nError = PinPadError.ppNOAprobado
        On Error GoTo L1
        If Not AbrirPuerto() Then Exit Function

        Comando = "020" & ClaveMaestra & Chr(SO)
        Comando = Chr(SI) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
        Loop
        Resp = ""
        TimeProc = Timer
        NroAtenciones = 1
        Do
            Resp = Resp & LeerTextoPuerto()
            ' The echo is compared only once ACK, SO and the check character after SO are in the
            ' buffer.
            If InStr(1, Resp, Chr(ACK)) > 0 And InStr(1, Resp, Chr(SO)) > 0 And InStr(1, Resp, Chr(SO)) < Len(Resp) Then
                PosEt = InStr(1, Resp, Chr(ACK))
                Resp = Mid(Resp, PosEt + 1)
                ' The pad answers the key load with ACK followed by an echo of the whole frame.
                ' The echo must equal the sent frame exactly before it is confirmed with ACK.
                If Resp = Comando Then
                    Resp = ""
                    NroAtenciones = 2
                    Call NotificarComando(Chr(ACK))
                Else
                    ' A mismatching echo is refused with EOT and the load fails.
                    Call NotificarComando(Chr(EOT))
                    Exit Do
                End If
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                ' EOT means success only after the echo was confirmed (NroAtenciones = 2). EOT
                ' before that means the pad refused the load.
                If NroAtenciones = 1 Then
                    Exit Do
                Else
                    nError = PinPadError.ppAprobado
                    Exit Do
                End If
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut
        If nError = PinPadError.ppAprobado Then
            TransferirClaveMaestra = True
        Else
            sError = "Comando Transferir Clave Maestra No Procesado"
        End If
L0:
        Call CerrarPuerto()
        Exit Function
L1:
        nError = PinPadError.ppError
        sError = "ERROR TransferirClaveMaestra - " & Err.Number & " " & Err.Description
        Resume L0
    End Function
    '----------------------------------------------------------------------
    ' NOMBRE: VerificarClaveMaestra
    ' FUNCION: Verificar si fue cargada la Clave Maestra de Encriptacion en PINPAD
    ' ENTRADAS
    '   PosClave                  Posicion de la clave Maestra.
    ' SALIDA
    ' DEVUELVE
    '       True            Cargada
    '       False           No esta cargada
    ' CODIGO ERROR
    '       ppError                   Error de Comunicaciones
    '       ppAprobado                Existe la Clave
    '       ppNOAprobado              No existe la Clave   CODIGO ERROR 4F
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------------------------------------
    Public Function VerificarClaveMaestra(PosClave As Integer) As Boolean
        Dim TimeProc As Single, Resp As String, Comando As String
        ' Starting from ppError means no reply, NAK or EOT within 15 seconds is reported as "No
        ' Procesado" rather than as a missing key.
        sError = "" : nError = PinPadError.ppError
        On Error GoTo L1
        If Not AbrirPuerto() Then Exit Function

        ' PosClave is appended as decimal text, so 5 sends "045" and 12 sends "0412". The frame
        ' length depends on the number of digits.
        Comando = "04" & PosClave & Chr(SO)
        Comando = Chr(SI) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
        Loop
        Resp = ""
        TimeProc = Timer
        Do
            Resp = Resp & LeerTextoPuerto()
            ' The key-check reply is SI-framed. Once SO arrives it is acknowledged, and the result
            ' is read from the three characters after SI: "04F" gives ppAprobado, anything else
            ' gives ppNOAprobado.
            If InStr(1, Resp, Chr(SO)) > 0 Then   'este es el ultimo caracter
                NotificarComando(Chr(ACK))  'ACK
                nError = PinPadError.ppNOAprobado
                Dim PosEt As Integer
                PosEt = InStr(1, Resp, Chr(SI))
                If PosEt > 0 Then
                    If Mid(Resp, PosEt + 1, 3) = "04F" Then
                        nError = PinPadError.ppAprobado
                    End If
                End If
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut
        If nError = PinPadError.ppAprobado Then
            VerificarClaveMaestra = True
        Else
            If nError = PinPadError.ppNOAprobado Then
                sError = "Falta Cargar Clave Maestra"
            ElseIf nError = PinPadError.ppError Then
                sError = "Comando Verificar Clave Maestra No Procesado"
            End If
        End If
L0:
        Call CerrarPuerto()
        Exit Function
L1:
        sError = "ERROR VerificarClaveMaestra - " & Err.Number & " " & Err.Description
        Resume L0
    End Function
    '----------------------------------------------------------------------
    ' NOMBRE: SelClaveMaestra
    ' FUNCION: Seleccionar una Clave Maestra de Encriptacion en PINPAD
    ' ENTRADAS
    '   PosClave                  Posicion de la Clave a seleccionar
    ' SALIDA
    ' DEVUELVE
    '       True            Cargada
    '       False           No fue cargada
    ' CODIGO ERROR
    '   ppError                   Error de Comunicaciones
    '   ppAprobado                OK
    '   ppNOAprobado              Error al Cargar
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------------------------------------
    Public Function SelClaveMaestra(PosClave As Integer) As Boolean
        Dim TimeProc As Single, Resp As String, Comando As String
        sError = "" : nError = PinPadError.ppNOAprobado
        On Error GoTo L1
        If Not AbrirPuerto() Then Exit Function

        ' Same form as the key check, so 3 sends "083".
        Comando = "08" & PosClave & Chr(SO)
        Comando = Chr(SI) & Comando & Chr(objPPEst.LRC(Comando))
        Call EscribirTextoPuerto(Comando)

        Do While SPort.BytesToWrite <> 0
            Thread.Sleep(50)
        Loop
        Resp = ""
        TimeProc = Timer
        Do
            Resp = Resp & LeerTextoPuerto()
            If InStr(1, Resp, Chr(ACK)) > 0 Then
                nError = PinPadError.ppAprobado
                Exit Do
            ElseIf InStr(1, Resp, Chr(NAK)) > 0 Then
                Exit Do
            ElseIf InStr(1, Resp, Chr(EOT)) > 0 Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop While (Timer - TimeProc) <= TimeOut
        If nError = PinPadError.ppAprobado Then
            SelClaveMaestra = True
        Else
            sError = "Comando Sel. Clave Maestra No Procesado"
        End If
L0:
        Call CerrarPuerto()
        Exit Function
L1:
        nError = PinPadError.ppError
        sError = "ERROR Comando SelClaveMaestra - " & Err.Number & " " & Err.Description
        Resume L0
    End Function

    '----------------------------------------------------------------------
    ' NOMBRE: LeerTextoPuerto
    ' FUNCION: Leer Caracteres de la Cola
    ' ENTRADAS
    ' SALIDA
    ' DEVUELVE
    ' CODIGO ERROR
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------------------------------------
    Private Function LeerTextoPuerto() As String
        Dim Longitud As Integer, Mensaje() As Byte
        Longitud = SPort.BytesToRead
        ReDim Mensaje(Longitud - 1)
        SPort.Read(Mensaje, 0, Longitud)
        LeerTextoPuerto = objCadena.GetStringFromBytes(Mensaje)
    End Function
    '----------------------------------------------------------------------
    ' NOMBRE: EscribirTextoPuerto
    ' FUNCION: Escribir Caracteres en el Puerto
    ' ENTRADAS
    ' SALIDA
    ' DEVUELVE
    ' CODIGO ERROR
    ' MODIFICACIONES
    ' Fecha          Nombre                    Soporte      Descripcion
    '----------------------------------------------------------------------
    Private Function EscribirTextoPuerto(Cadena As String) As Boolean
        Dim Mensaje() As Byte
        EscribirTextoPuerto = False
        Mensaje = objCadena.GetBytesFromString(Cadena)
        SPort.Write(Mensaje, 0, Mensaje.Length)
        EscribirTextoPuerto = True
    End Function

 End Class
