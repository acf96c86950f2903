''' <summary>
''' The clock of the time-outs in cPinPad and cPinPadXPI. Its Timer hides Visual Basic's, which goes
''' back to 0 at midnight and would keep a wait begun just before it going for most of a day.
''' </summary>
Friend Module Reloj
    Private ReadOnly oReloj As Stopwatch = Stopwatch.StartNew()

    ''' <summary>Seconds since the library was first used.</summary>
    Friend ReadOnly Property Timer As Double
        Get
            Return oReloj.Elapsed.TotalSeconds
        End Get
    End Property
End Module
