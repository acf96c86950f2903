''' <summary>
''' Texts of the XPI configuration commands, without STX, ETX or LRC. Only D14, the update of the
''' currency in the MVT record, is sent (by LeerCHIPARQC); the other commands are only built by
''' PruebaComando, and their records are not in this library, so each text is the command's name.
''' </summary>
Friend Class cXPIConfig

    Public Function MVTUpDateVISAMoneda(ByVal Moneda As String) As String
        Return "D14" & Moneda
    End Function

    Public Function MVTUpDate() As String
        Return MVTUpDateVISAMoneda(New cTagID().TransactionCurrencyCode)
    End Function

    Public Function ESTUpDate() As String
        Return "ESTUpDate"
    End Function

    Public Function EESTCreate() As String
        Return "EESTCreate"
    End Function

    Public Function EESTUpDate() As String
        Return "EESTUpDate"
    End Function

    Public Function EMVTCreate() As String
        Return "EMVTCreate"
    End Function

    Public Function EMVTUpDate() As String
        Return "EMVTUpDate"
    End Function

    Public Function CardReaderInitialize() As String
        Return "CardReaderInitialize"
    End Function

    Public Function EMVAdditionalInfo() As String
        Return "EMVAdditionalInfo"
    End Function

End Class
