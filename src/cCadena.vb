' Converts text to and from hexadecimal digit strings, hex to and from decimal and binary, and
' strings to and from bytes in the current culture's ANSI code page. CarToHexDec chains ASCIItoHEX
' into HEXToDEC, so text whose hex form passes 16 digits overflows Int64. The shared constructor
' registers code pages before any instance method runs.
Imports System.Globalization
Imports System.Text
Class cCadena

    Shared Sub New()
        ' .NET has the ANSI code pages that GetBytesFromString and GetStringFromBytes use only
        ' once this provider is registered.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Each character's Asc code becomes uppercase hex, padded to at least two digits, with the
    ''' separator after every code including the last: "AB" with "-" gives "41-42-".
    ''' </summary>
    Public Function ASCIItoHEX(ByVal sAsciiData As String, Optional ByVal sSeparador As String = "") As String


        Dim sCadena As String = ""
        Dim nI, nLen, nAsc As Integer


        nLen = Len(sAsciiData)

        For nI = 1 To nLen
            nAsc = Asc(Mid$(sAsciiData, nI, 1))

            Dim xHex As String = Hex(nAsc)
            If Len(xHex) < 2 Then
                xHex = "0" & xHex
            End If
            sCadena = sCadena & xHex & sSeparador
        Next nI

        Return sCadena

    End Function

    ''' <summary>
    ''' Reads two digits at a time, so it undoes ASCIItoHEX only when that was called without a
    ''' separator: "4142" gives "AB".
    ''' </summary>
    Public Function HEXtoASCII(ByVal sHexData As String) As String


        Dim sCadena As String = ""
        Dim nI, nLen As Integer


        nLen = Len(sHexData)

        For nI = 1 To nLen Step 2

            Dim sChar As String = Chr("&H" & Mid$(sHexData, nI, 2))
            sCadena += sChar

        Next nI

        HEXtoASCII = sCadena

    End Function

    ''' <summary>
    ''' The string is parsed as unsigned hex bits, so "FFFFFFFFFFFFFFFF" gives -1.
    ''' </summary>
    Public Function HEXToDEC(ByVal sHexStr As String) As Int64

        Return Convert.ToInt64(sHexStr, 16)
    End Function

    Public Function CarToHexDec(ByVal sCarStr As String) As Int64

        Return HEXToDEC(ASCIItoHEX(sCarStr))
    End Function

    ''' <summary>
    ''' Builds digits by repeated division by 16, prepending each remainder: 255 gives remainder 15
    ''' ("F"), then 15 gives "F", then 0 ends the loop, giving "FF".
    ''' </summary>
    Public Function DECToHEX(ByVal nDecNum As Long, Optional ByVal nLenStr As Integer = 0) As String

        Dim sResult As String = ""
        Dim nResult As Integer

        Do While nDecNum <> 0

            nResult = nDecNum Mod 16

            If nResult <= 9 Then
                sResult = CStr(nResult) & sResult
            Else
                sResult = Chr(Asc("A") + nResult - 10) & sResult
            End If

            nDecNum = nDecNum \ 16
        Loop


        ' Zero never enters the loop.
        If sResult = "" Then
            sResult = "0"
        End If


        If nLenStr > 0 Then
            If Len(sResult) < nLenStr Then
                sResult = StrDup((nLenStr - sResult.Length), "0") & sResult
            Else
                ' A value longer than nLenStr keeps its rightmost, low-order digits: 4660 (1234
                ' hex) with nLenStr 2 gives "34".
                sResult = Right(sResult, nLenStr)
            End If
        End If

        DECToHEX = sResult

    End Function

    ''' <summary>
    ''' Each hex digit expands to four bits: "A3" gives "10100011".
    ''' </summary>
    Public Function HEXtoBIN(ByVal sHex As String) As String

        Dim sBin As String = ""
        Dim nI As Integer

        For nI = 1 To Len(sHex) Step 1
            sBin = sBin & PasaHEXABinario(Mid$(sHex, nI, 1))
        Next

        Return sBin

    End Function

    Private Function PasaHEXABinario(ByVal NroHex As String) As String
        Select Case Trim(NroHex)
            Case "0"
                Return "0000"
            Case "1"
                Return "0001"
            Case "2"
                Return "0010"
            Case "3"
                Return "0011"
            Case "4"
                Return "0100"
            Case "5"
                Return "0101"
            Case "6"
                Return "0110"
            Case "7"
                Return "0111"
            Case "8"
                Return "1000"
            Case "9"
                Return "1001"
            Case "A"
                Return "1010"
            Case "B"
                Return "1011"
            Case "C"
                Return "1100"
            Case "D"
                Return "1101"
            Case "E"
                Return "1110"
            Case "F"
                Return "1111"
            ' Lowercase or non-hex characters add no bits, so "1a" gives "0001".
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Uses the code page of whichever culture is current at call time, so bytes written under one
    ''' culture may decode differently under another.
    ''' </summary>
    Public Function GetBytesFromString(ByVal str As String) As Byte()
        Return Encoding.GetEncoding( _
           CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetBytes(str)
    End Function

    Public Function GetStringFromBytes(ByVal b As Byte()) As String
        Return New String( _
           Encoding.GetEncoding( _
              CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetChars(b))
    End Function

End Class
