' Starts the PIN pad stand-in (cPinPadSimulado) from the command line and runs it until Ctrl+C:
'   --puerto N  --xpi  --pista1/--pista2/--pista3 TEXT  --tag TAG=VALUE (repeatable)
'   --pin DIGITS  --serie TEXT  --cadena TEXT  --cancelar
Module Programa

    Sub Main(ByVal aArgs As String())
        Dim nPuerto As Integer = 1, bXPI As Boolean = False
        For i As Integer = 0 To aArgs.Length - 1
            If aArgs(i) = "--puerto" Then nPuerto = CInt(aArgs(i + 1))
            If aArgs(i) = "--xpi" Then bXPI = True
        Next
        Using oPad As New cPinPadSimulado(nPuerto, bXPI)
            oPad.Eco = True
            For i As Integer = 0 To aArgs.Length - 1
                Select Case aArgs(i)
                    Case "--pista1" : oPad.Pista1 = aArgs(i + 1)
                    Case "--pista2" : oPad.Pista2 = aArgs(i + 1)
                    Case "--pista3" : oPad.Pista3 = aArgs(i + 1)
                    Case "--pin" : oPad.PIN = aArgs(i + 1)
                    Case "--serie" : oPad.Serie = aArgs(i + 1)
                    Case "--cadena" : oPad.Cadena = aArgs(i + 1)
                    Case "--cancelar" : oPad.TeclaCancelar = True
                    Case "--tag"
                        Dim nIgual As Integer = aArgs(i + 1).IndexOf("="c)
                        oPad.CargarTag(aArgs(i + 1).Substring(0, nIgual), aArgs(i + 1).Substring(nIgual + 1))
                End Select
            Next
            Dim oFin As New ManualResetEvent(False)
            AddHandler Console.CancelKeyPress, Sub(o, e)
                                                   e.Cancel = True
                                                   oFin.Set()
                                               End Sub
            oPad.Iniciar()
            Console.WriteLine("PIN pad " & If(bXPI, "XPI", "estandar") & " en COM" & nPuerto & "; Ctrl+C lo detiene.")
            oFin.WaitOne()
        End Using
    End Sub

End Module
