' Builds the pad's replies byte by byte, each byte one character of the ANSI code page, as the
' library reads them off the port.
Friend Module Tramas

    Sub New()
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
    End Sub

    Function Bytes(ByVal sHex As String) As String
        sHex = sHex.Replace(" ", "")
        Bytes = ""
        For i As Integer = 0 To sHex.Length - 2 Step 2
            Bytes &= Chr(Convert.ToInt32(sHex.Substring(i, 2), 16))
        Next
    End Function

    ' STX, text, ETX and the check character over text and ETX.
    Function Trama(ByVal sTexto As String) As String
        sTexto &= Chr(3)
        Dim nLRC As Integer = 0
        For Each c As Char In sTexto
            nLRC = nLRC Xor Asc(c)
        Next
        Return Chr(2) & sTexto & Chr(nLRC)
    End Function

    ' A C31, C33, C34 or C36 reply: command, code, two-byte body length, body.
    Function RespuestaEMV(ByVal sComando As String, ByVal sCodigo As String, ByVal sCuerpo As String) As String
        Return Trama(sComando & sCodigo & Chr(sCuerpo.Length \ 256) & Chr(sCuerpo.Length Mod 256) & sCuerpo)
    End Function

    ' A TLV with a text value.
    Function Tlv(ByVal sTagHex As String, ByVal sTexto As String) As String
        Return Bytes(sTagHex) & Chr(sTexto.Length) & sTexto
    End Function

End Module
