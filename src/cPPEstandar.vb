''' <summary>
''' Builds PIN pad mode commands by placing a command text between SI and SO, appending a checksum
''' character made by XOR over that text, and returning the frame as hex through the cCadena helper.
''' Both command builders share this framing and the same helper instance.
''' </summary>
Friend Class cPPEstandar
    'Bytes de control
    Public Const cProductoID = "951DD7B1-072B-4496-845B-22B03D6CA25C"
    Public Const CodigoProductoGUID = ""

    Public Const STX As Integer = 2
    Public Const ETX As Integer = 3
    Public Const SI As Integer = 15
    Public Const SO As Integer = 14
    Public Const EOT As Integer = &H4
    Public Const ACK As Integer = &H6
    Public Const NAK As Integer = &H15
    Public Const FS As Integer = &H1C

    Private objCadena As New cCadena

    Public Function LRC(ByVal Texto As String) As Long
        Dim i As Long
        Dim Psw As Long

        Psw = 0

        For i = 1 To Len(Texto)
            ' Each character code is XORed into the running value, so an empty string gives 0, and
            ' "AB" gives 65 Xor 66 = 3.
            Psw = Psw Xor Asc(Mid(Texto, i, 1))
        Next

        Return Psw
    End Function

    Public Function CheckPINPadMode() As String
        Dim Mandar As String

        '"M02"
        Mandar = "M02" & Chr(SO)
        ' The checksum covers the command and its trailing SO but not the leading SI, and it is
        ' appended as a single character.
        Mandar = Chr(SI) & Mandar & Chr(LRC(Mandar))
        Mandar = objCadena.ASCIItoHEX(Mandar, "")

        Return Mandar
    End Function

    Public Function ConfigPINPadMode() As String
        Dim Mandar As String

        '"M01"
        Mandar = "M0101" & Chr(SO)
        '"M02"
        Mandar = "M0102" & Chr(SO)

        Mandar = Chr(SI) & Mandar & Chr(LRC(Mandar))
        Mandar = objCadena.ASCIItoHEX(Mandar, "")

        Return Mandar
    End Function


End Class
