''*****************************************************************************************
''*****************************************************************************************
''**                   C L A S E   C T A G I D
''*****************************************************************************************
''*****************************************************************************************
''' <summary>
''' Holds the data of one card read and one transaction. CargarTAGS95, CargarTAGPAR, CargarTAGC30
''' and CargarTAGC32 parse terminal replies and TagRI takes the issuer response. ToTagEI, ToTexto
''' and ToLogEI build their strings from whatever those calls left, so Iniciar must run between
''' transactions.
''' </summary>
Public Class cTagID

    ''' <summary>
    ''' Shared conversion helper. Every parser, TerminalActionCode and ToTagEI use its ASCIItoHEX,
    ''' HEXtoASCII, HEXToDEC, HEXtoBIN and DECToHEX calls, and Iniciar keeps the same instance.
    ''' </summary>
    Dim objCadena As New cCadena
    ''' <summary>
    ''' True only after CargarTAGC30 sees reply code "00". A "21" reply or Iniciar clears it. It
    ''' selects the chip path in ChipConditionCode, TerminalActionCode, TagRI, ToTagEI, TipoLectura
    ''' and TarjetaPINON.
    ''' </summary>
    Dim bLecturaCHIP As Boolean
    ''' <summary>
    ''' Recomputed from scratch on every read of ChipConditionCode, so the stored value only
    ''' reflects the most recent read.
    ''' </summary>
    Dim sChipConditionCode As String
    ''' <summary>
    ''' Card kind returned by ApplicationIdCard, or 0 when the AID prefix is not in its list.
    ''' ToTagEI and ChipConditionCode produce output only when it is 2.
    ''' </summary>
    Dim nCardId As Integer
    ''' <summary>
    ''' Amount in hundredths kept as text, so 12.34 is held as "1234". Iniciar sets it to "0".
    ''' </summary>
    Dim sTransactionAmountAutorized As String
    ''' <summary>
    ''' Four-digit code chosen through the TransactionCurrencyCode setter. Iniciar's default is the
    ''' same code the setter stores for "0".
    ''' </summary>
    Dim sTransactionCurrencyCode As String
    ''' <summary>
    ''' Filled only by CargarTAGPAR from tag 5F2A, which also clears it when the tag is absent.
    ''' </summary>
    Dim sTerminalCurrencyCode As String
    ''' <summary>
    ''' Filled only by CargarTAGS95. Kept as ASCII text, unlike most fields here, which hold hex
    ''' digits.
    ''' </summary>
    Dim sIFDSerialNumber As String
    ''' <summary>
    ''' AID as hex digits. CargarTAGPAR and the chip branch of CargarTAGC30 can both set it, and
    ''' ApplicationIdCard reads its first ten digits.
    ''' </summary>
    Dim sApplicationIdentifier As String
    Dim sApplicationPreferredName As String
    Dim sApplicationLabel As String
    Dim sServiceCode As String
    Dim sCardHolderName As String
    Dim sTrackI As String
    Dim sTrackII As String
    Dim sTrackIII As String
    Dim sBanda As String
    Dim sPrimaryAccountNumber As String
    Dim sApplicationExpiryDate As String
    Dim sApplicationSequenceNumber As String
    Dim sApplicationEffectiveDate As String
    ''' <summary>
    ''' CargarTAGC30 resets it to "00" on every call, and the first C2 block in CargarTAGC32
    ''' replaces it with the card's value.
    ''' </summary>
    Dim sSignatureFlag As String
    Dim sAuthenticationStatus As String
    ''' <summary>
    ''' Hex text of tag 95, two hex digits per byte. TerminalActionCode reads its first four bytes
    ''' bit by bit.
    ''' </summary>
    Dim sTerminalVerificationResults As String
    Dim sTransactionStatusInformation As String
    ''' <summary>
    ''' Hex of tag 9F27. TerminalActionCode declines the transaction when this is "00" or "03".
    ''' </summary>
    Dim sCryptogramInformationData As String
    Dim sAuthorizationResponseCode As String
    Dim sApplicationCryptogram As String
    Dim sApplicationTransactionCounter As String
    Dim sApplicationInterchangeProfile As String
    Dim sTransactionType As String
    Dim sIssuerApplicationData As String
    Dim sTerminalCapabilities As String
    Dim sAdditionalTerminalCapabilities As String
    Dim sTerminalCountryCode As String
    Dim sUnpredictableNumber As String
    ''' <summary>
    ''' Starts as HOST_DECLINED after Iniciar. Only the HostProcess setter changes it.
    ''' </summary>
    Dim nHostProcess As TIPO_HOSTPROCESS
    Dim sAuthorizationCode As String
    Dim sIssuerAuthenticationData As String
    ''' <summary>
    ''' Filled by TagRI from tag 71. TagRI fills sIssuerScript72 the same way from tag 72.
    ''' </summary>
    Dim sIssuerScript71 As String
    Dim sIssuerScript72 As String
    Dim sIssuerActionCode As String


    Enum TIPO_HOSTPROCESS
        HOST_AUTHORISED = 0
        HOST_DECLINED = 1
        FAILED_TO_CONNECT = 2
    End Enum

    ''' <summary>
    ''' Outcomes returned by TerminalActionCode. Its early exits compare against 1, the value of
    ''' TAC_Defecto, so these numbers must stay as they are.
    ''' </summary>
    Enum TIPO_TERMINALACTIONCODE
        TAC_Denegar = 0
        TAC_Defecto = 1
        TAC_OnLine = 2
        TAC_OnlinePIN = 3
    End Enum

    ''*****************************************************************************************
    '' Devuelve el IndicadorLectura CHIP
    ''*****************************************************************************************
    Public ReadOnly Property LecturaCHIP() As Boolean
        Get
            Return bLecturaCHIP
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve el Indicador de Condition Code chip segun El proceso CHIP o BANDA
    ''
    '' 0 = Por BADA Manual
    '' 1 = Chip Imagen Fallback
    '' 2 = Chip Credito o Debito
    ''        
    ''*****************************************************************************************
    Public ReadOnly Property ChipConditionCode() As String
        Get
            ' Cleared first, so any check below that fails leaves the result as an empty string.
            sChipConditionCode = ""
            ' Only card kind 2 gets a code. Every other kind, including an unread card (0),
            ' returns "".
            If nCardId = 2 Then
                ' CardCHIP reads the service code in track II, so a card with no track II never
                ' gets a code here.
                If CardCHIP() = True Then
                    ' Read through the chip gives "0". For a chip card read by stripe, the code is
                    ' "2" with no AID and "1" when an AID is loaded, for example one left by
                    ' CargarTAGPAR, which the stripe branch of CargarTAGC30 does not clear.
                    If bLecturaCHIP = True Then
                        sChipConditionCode = "0"
                    Else
                        If Trim(sApplicationIdentifier) = "" Then
                            sChipConditionCode = "2"
                        Else
                            sChipConditionCode = "1"
                        End If
                    End If
                End If
            End If
            Return sChipConditionCode
        End Get
    End Property


    ''*****************************************************************************************
    '' Devuelve CardID
    ''*****************************************************************************************
    Public Property CardId() As Integer
        Get
            Return nCardId
        End Get
        Set(ByVal Value As Integer)
            ' Overrides the kind CargarTAGC30 derived, which changes what ToTagEI and
            ' ChipConditionCode produce. The next CargarTAGC30 call resets it.
            nCardId = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve TransactionAmount autorizada
    ''*****************************************************************************************
    Public Property TransactionAmountAutorized() As Double
        Get
            ' Val parses the stored hundredths text and the division restores units, so "1234"
            ' gives 12.34. Text that Val cannot parse gives 0.
            Return Val(sTransactionAmountAutorized) / 100
        End Get
        Set(ByVal Value As Double)
            If Value > 0 Then
                ' Scales to hundredths and rounds to two decimals, and the implicit conversion to
                ' text stores 12.34 as "1234". Inputs with at most two decimals therefore give
                ' whole hundredths.
                sTransactionAmountAutorized = Trim(Math.Round(Value * 100, 2))
            Else
                ' Zero and negative amounts both become "0".
                sTransactionAmountAutorized = "0"
            End If
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve TransactionAmount
    ''*****************************************************************************************
    Public ReadOnly Property TransactionAmount() As Int64
        Get
            ' The same stored text returned as a whole count of hundredths, so "1234" gives 1234.
            ' Val's Double result is converted to Int64 on return.
            Return Val(sTransactionAmountAutorized)
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve TransactionCurrencyCode/TAG 9F3A
    ''*****************************************************************************************
    Public Property TransactionCurrencyCode() As String
        Get
            Return sTransactionCurrencyCode
        End Get
        Set(ByVal Value As String)
            ' "0" and "1" are shorthand selectors mapped to fixed four-digit codes. Any other
            ' value, including a full code or an empty string, is stored exactly as given.
            If Value = "0" Then
                sTransactionCurrencyCode = "0858"
            ElseIf Value = "1" Then
                sTransactionCurrencyCode = "0840"
            Else
                sTransactionCurrencyCode = Value
            End If
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve TerminalCurrencyCode/TAG 5F2A
    ''*****************************************************************************************
    Public ReadOnly Property TerminalCurrencyCode() As String
        Get
            Return sTerminalCurrencyCode
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve HostProcess trx Autorizada-Declinada
    ''*****************************************************************************************
    Public Property HostProcess() As TIPO_HOSTPROCESS
        Get
            Return nHostProcess
        End Get
        Set(ByVal Value As TIPO_HOSTPROCESS)
            ' Not read anywhere in this class. Iniciar puts it back to HOST_DECLINED.
            nHostProcess = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Authorization Code que se Envia Devuelve HostProcess trx Autorizada-Declinada
    ''*****************************************************************************************
    Public Property AuthorizationCode() As String
        Get
            Return sAuthorizationCode
        End Get
        Set(ByVal Value As String)
            sAuthorizationCode = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve Issuer Authentication Data
    ''*****************************************************************************************
    Public Property IssuerAuthenticationData() As String
        Get
            Return sIssuerAuthenticationData
        End Get
        Set(ByVal Value As String)
            sIssuerAuthenticationData = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve IFDSerialNumber
    ''*****************************************************************************************
    Public ReadOnly Property IFDSerialNumber() As String
        Get
            Return sIFDSerialNumber
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve ApplicationIdentifier
    ''*****************************************************************************************
    Public Property ApplicationIdentifier() As String
        Get
            Return sApplicationIdentifier
        End Get
        Set(ByVal Value As String)
            ' Changing the AID does not update nCardId by itself. ApplicationIdCard and
            ' ChipConditionCode see the new value immediately, but the card kind only changes on
            ' the next CargarTAGC30 call.
            sApplicationIdentifier = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve ApplicationPreferredName
    ''*****************************************************************************************
    Public ReadOnly Property ApplicationPreferredName() As String
        Get
            Return sApplicationPreferredName
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve ApplicationLabel
    ''*****************************************************************************************
    Public ReadOnly Property ApplicationLabel() As String
        Get
            Return sApplicationLabel
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve ServiceCode
    ''*****************************************************************************************
    Public ReadOnly Property ServiceCode() As String
        Get
            Return sServiceCode
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve CardHolderName
    ''*****************************************************************************************
    Public ReadOnly Property CardHolderName() As String
        Get
            Return sCardHolderName
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve TrackI
    ''*****************************************************************************************
    Public Property TrackI() As String
        Get
            Return sTrackI
        End Get
        Set(ByVal Value As String)
            sTrackI = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve TrackIII
    ''*****************************************************************************************
    Public Property TrackIII() As String
        Get
            Return sTrackIII
        End Get
        Set(ByVal Value As String)
            sTrackIII = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve Banda
    ''*****************************************************************************************
    Public Property Banda() As String
        Get
            Return sBanda
        End Get
        Set(ByVal Value As String)
            ' Sets the combined track text directly, independent of the separate track fields.
            sBanda = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve TrackII
    ''*****************************************************************************************
    Public Property TrackII() As String
        Get
            Return sTrackII
        End Get
        Set(ByVal Value As String)
            ' The value feeds CardCHIP, TipoLectura and TarjetaPINON, which look for "=" as the
            ' separator and count fixed positions after it. A track without "=" is measured from
            ' its start instead.
            sTrackII = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve PrimaryAccountNumber
    ''*****************************************************************************************
    Public ReadOnly Property PrimaryAccountNumber() As String
        Get
            Return sPrimaryAccountNumber
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve ApplicationExpiryDate
    ''*****************************************************************************************
    Public ReadOnly Property ApplicationExpiryDate() As String
        Get
            Return sApplicationExpiryDate
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve ApplicationSequenceNumber
    ''*****************************************************************************************
    Public ReadOnly Property ApplicationSequenceNumber() As String
        Get
            Return sApplicationSequenceNumber
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve ApplicationEffectiveDate
    ''*****************************************************************************************
    Public ReadOnly Property ApplicationEffectiveDate() As String
        Get
            Return sApplicationEffectiveDate
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve SignatureFlag
    ''*****************************************************************************************
    Public ReadOnly Property SignatureFlag() As String
        Get
            Return sSignatureFlag
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve AuthenticationStatus
    ''*****************************************************************************************
    Public ReadOnly Property AuthenticationStatus() As String
        Get
            Return sAuthenticationStatus
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve TerminalVerificationResults/TAG 95 bytes 5
    ''*****************************************************************************************
    Public ReadOnly Property TerminalVerificationResults() As String
        Get
            Return sTerminalVerificationResults
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve TransactionStatusInformation/TAG 9B bytes 2
    ''*****************************************************************************************
    Public ReadOnly Property TransactionStatusInformation() As String
        Get
            Return sTransactionStatusInformation
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve CryptogramInformationData/TAG 9B bytes 1
    ''*****************************************************************************************
    Public ReadOnly Property CryptogramInformationData() As String
        Get
            Return sCryptogramInformationData
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve AuthorizationResponseCode
    ''*****************************************************************************************
    Public Property AuthorizationResponseCode() As String
        Get
            Return sAuthorizationResponseCode
        End Get
        Set(ByVal Value As String)
            ' CargarTAGC32 overwrites this with tag 8A when that tag is present.
            sAuthorizationResponseCode = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve ApplicationCryptogram
    ''*****************************************************************************************
    Public ReadOnly Property ApplicationCryptogram() As String
        Get
            Return sApplicationCryptogram
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve ApplicationTransactionCounter
    ''*****************************************************************************************
    Public ReadOnly Property ApplicationTransactionCounter() As String
        Get
            Return sApplicationTransactionCounter
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve ApplicationInterchangeProfile
    ''*****************************************************************************************
    Public ReadOnly Property ApplicationInterchangeProfile() As String
        Get
            Return sApplicationInterchangeProfile
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve TransactionType/TAG 9C
    ''*****************************************************************************************
    Public Property TransactionType() As String
        Get
            Return sTransactionType
        End Get
        Set(ByVal Value As String)
            sTransactionType = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve TransactionType Por Valor de Operacion
    ''*****************************************************************************************
    Public WriteOnly Property TransactionTypeOp() As Integer
        Set(ByVal Value As Integer)
            ' Any value other than 1 or 2 gives "00", and 1 and 2 both give "02". The result
            ' overwrites whatever CargarTAGC32 read from tag 9C.
            sTransactionType = "00"
            If Value = 1 Or Value = 2 Then
                sTransactionType = "02"
            End If
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve IssuerApplicationData/TAG 9F10
    ''*****************************************************************************************
    Public ReadOnly Property IssuerApplicationData() As String
        Get
            Return sIssuerApplicationData
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve TerminalCapabilities
    ''*****************************************************************************************
    Public ReadOnly Property TerminalCapabilities() As String
        Get
            Return sTerminalCapabilities
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve TerminalCountryCode
    ''*****************************************************************************************
    Public Property TerminalCountryCode() As String
        Get
            Return sTerminalCountryCode
        End Get
        Set(ByVal Value As String)
            ' CargarTAGC32 overwrites this with tag 9F1A when the template contains it.
            sTerminalCountryCode = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve UnpredictableNumber/Tag 9F37 
    ''*****************************************************************************************
    Public ReadOnly Property UnpredictableNumber() As String
        Get
            Return sUnpredictableNumber
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve IssuerScript71
    ''*****************************************************************************************
    Public ReadOnly Property IssuerScript71() As String
        Get
            Return sIssuerScript71
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve IssuerScript72
    ''*****************************************************************************************
    Public ReadOnly Property IssuerScript72() As String
        Get
            Return sIssuerScript72
        End Get
    End Property

    ''*****************************************************************************************
    '' Devuelve IssuerActionCode
    ''*****************************************************************************************
    Public Property IssuerActionCode() As String
        Get
            Return sIssuerActionCode
        End Get
        Set(ByVal Value As String)
            sIssuerActionCode = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Devuelve AdditionalTerminalCapabilities
    ''*****************************************************************************************
    Public Property AdditionalTerminalCapabilities() As String
        Get
            Return sAdditionalTerminalCapabilities
        End Get
        Set(ByVal Value As String)
            sAdditionalTerminalCapabilities = Value
        End Set
    End Property

    ''*****************************************************************************************
    '' Carga los TAG que llegan en la respuesta
    '' ESTADO DEL DISPOSITIVO
    ''*****************************************************************************************
    Public Sub CargarTAGS95(ByVal Cadena As String)
        ' Characters 2 and 3 of the raw reply hold the status, and only "00" carries a serial
        ' number.
        Select Case Mid(Cadena, 2, 2)
            Case "00"
                ' Takes 16 characters from position 48 and trims them, so padding spaces are
                ' dropped. ToTagEI later sends this under tag 9F1E using the trimmed length.
                sIFDSerialNumber = Trim(Mid(Cadena, 48, 16))
            Case Else ''Puede Retornar Otros Mas
                ' Any other status clears the serial, so ToTagEI then sends tag 9F1E with length
                ' 00 and no value.
                sIFDSerialNumber = ""
        End Select
    End Sub

    ''*****************************************************************************************
    '' INFORMACION TARJETA
    ''*****************************************************************************************
    Public Sub CargarTAGC30(ByVal Cadena As String)
        ' Holds a value length in hex digits, which is twice the byte count read from the length
        ' byte.
        Dim aNChar As Int64
        Dim aCodResp As String
        aCodResp = Mid(Cadena, 5, 2)
        ' aCodResp comes from the raw ASCII reply before conversion. After ASCIItoHEX
        ' each byte is two hex digits, and dropping the first 16 digits skips the first eight
        ' bytes so parsing starts at the first tag.
        Cadena = objCadena.ASCIItoHEX(Cadena, "")
        Cadena = Mid(Cadena, 17)
        ' These two fields are reset on every call. All other card fields keep earlier values
        ' unless a tag below overwrites them, which is why Iniciar has to run between cards.
        sSignatureFlag = "00"
        nCardId = 0
        ' "21" marks a stripe read. Any reply code other than "21" or "00" leaves every field
        ' unchanged apart from the two resets above, and bLecturaCHIP keeps its previous value.
        If aCodResp = "21" Then
            bLecturaCHIP = False
            ' The first C2 block is track II, with its length byte at hex digits 3–4 and the value
            ' from digit 5. For example, C2 followed by 05 gives aNChar 10, so ten hex digits
            ' (five bytes) are decoded to text.
            If Mid(Cadena, 1, 2) = "C2" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                sTrackII = Trim(objCadena.HEXtoASCII(Mid(Cadena, 5, aNChar)))
                If Len(sTrackII) > 0 Then
                    ' "D" is turned into "=" so track II from either source uses "=" as separator,
                    ' which is what CardCHIP and TarjetaPINON search for.
                    sTrackII = Replace(sTrackII, "D", "=")
                    ' A trailing "." is dropped before the start-character check below.
                    If Mid(sTrackII, Len(sTrackII), 1) = "." Then
                        sTrackII = Mid(sTrackII, 1, Len(sTrackII) - 1)
                    End If
                    ' Text that starts with a non-digit is treated as framed by a start and an end
                    ' character, and both are removed. For example, ";1234=5678?" becomes
                    ' "1234=5678".
                    If Not IsNumeric(Mid(sTrackII, 1, 1)) Then sTrackII = Mid(sTrackII, 2, Len(sTrackII) - 2)
                    sBanda = sTrackII & Chr(13)
                End If
                ' Moves past this tag: four hex digits for tag and length, then the value.
                Cadena = Mid(Cadena, 5 + aNChar)
            End If
            ' The second C2 block is track I. Unlike track II, it loses its first and last
            ' character with no digit test.
            If Mid(Cadena, 1, 2) = "C2" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                sTrackI = Trim(objCadena.HEXtoASCII(Mid(Cadena, 5, aNChar)))
                If Len(sTrackI) > 0 Then
                    If Mid(sTrackI, Len(sTrackI), 1) = "." Then
                        sTrackI = Mid(sTrackI, 1, Len(sTrackI) - 1)
                    End If
                    sTrackI = Mid(sTrackI, 2, Len(sTrackI) - 2)
                    sBanda = sTrackI & Chr(13) & sTrackII & Chr(13)
                End If
                Cadena = Mid(Cadena, 5 + aNChar)
            End If
        ElseIf aCodResp = "00" Then ''CHIP
            bLecturaCHIP = True
            ' Chip tags are read in a fixed order, each only if it sits at the current position. A
            ' missing tag is simply skipped, but a tag arriving out of this order is never matched
            ' and blocks every later check. One-byte tags have their length at hex digits 3–4,
            ' two-byte tags at digits 5–6.
            If Mid(Cadena, 1, 2) = "4F" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                ' The AID is kept as hex digits. ApplicationIdCard compares its first ten.
                sApplicationIdentifier = Mid(Cadena, 5, aNChar)
                Cadena = Mid(Cadena, 5 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "9F12" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                ' Name fields are decoded to text. ApplicationDisplay later checks their
                ' characters before showing either one.
                sApplicationPreferredName = objCadena.HEXtoASCII(Mid(Cadena, 7, aNChar))
                Cadena = Mid(Cadena, 7 + aNChar)
            End If
            If Mid(Cadena, 1, 2) = "50" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                sApplicationLabel = objCadena.HEXtoASCII(Mid(Cadena, 5, aNChar))
                Cadena = Mid(Cadena, 5 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "5F30" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                ' The service code is kept as hex digits, not decoded. CardCHIP and TarjetaPINON
                ' use the copy inside track II instead.
                sServiceCode = Mid(Cadena, 7, aNChar)
                Cadena = Mid(Cadena, 7 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "5F20" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                sCardHolderName = objCadena.HEXtoASCII(Mid(Cadena, 7, aNChar))
                Cadena = Mid(Cadena, 7 + aNChar)
            End If
            If Mid(Cadena, 1, 2) = "57" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                ' The chip's track II data is kept as hex digits with the separator digit D
                ' replaced by "=", so its layout matches a stripe track II for CardCHIP and
                ' TarjetaPINON.
                sTrackII = Replace(Mid(Cadena, 5, aNChar), "D", "=")
                sBanda = sTrackII & Chr(13)
                Cadena = Mid(Cadena, 5 + aNChar)
            End If
            If Mid(Cadena, 1, 2) = "5A" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                ' The account number is kept as hex digits exactly as received.
                sPrimaryAccountNumber = Mid(Cadena, 5, aNChar)
                Cadena = Mid(Cadena, 5 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "5F24" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                ' Dates are kept as raw hex digits, so a three-byte date gives six digits.
                sApplicationExpiryDate = Mid(Cadena, 7, aNChar)
                Cadena = Mid(Cadena, 7 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "5F34" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                sApplicationSequenceNumber = Mid(Cadena, 7, aNChar)
                Cadena = Mid(Cadena, 7 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "5F25" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                sApplicationEffectiveDate = Mid(Cadena, 7, aNChar)
                Cadena = Mid(Cadena, 7 + aNChar)
            End If
            ' Derived from sApplicationIdentifier, which may still hold the AID from CargarTAGPAR
            ' or an earlier call if tag 4F was absent here.
            nCardId = ApplicationIdCard()
        End If
    End Sub

    ''*****************************************************************************************
    '' Indica si Hay  Tarjeta del Tipo CHIP
    '' Devuelve : True - Es Chip False - No es Chip
    ''*****************************************************************************************
    Public Function CardCHIP() As Boolean
        Dim sTipoService As String
        Try
            ' An empty track II counts as not a chip card.
            If Trim(sTrackII) <> "" Then
                ' Takes the character five places after "=". The four expiry digits come first, so
                ' this is the first service-code digit. For "1234567890123456=2512201", "=" is at
                ' position 17 and position 22 holds "2", so the result is True. With no "=", InStr
                ' gives 0 and the fifth character is read instead.
                sTipoService = Mid(sTrackII, InStr(sTrackII, "=") + 5, 1)
                If sTipoService = "2" Or sTipoService = "6" Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''*****************************************************************************************
    '' Devuelve el Tipo de Tarjeta de Aplicacion
    '' 4 Todas las soportadas
    '' 3 Redeban  VISA
    '' 2 Credibanco VISA
    '' 1 Credibanco Mastercard
    '' 0 NO Soportada
    ''*****************************************************************************************
    Public Function ApplicationIdCard() As Integer
        Dim nTerminacion As Integer
        ApplicationIdCard = 0
        ' Only the first ten hex digits (five bytes) of the AID are compared, so whatever follows
        ' them does not affect the result.
        Select Case Mid(sApplicationIdentifier, 1, 10)
            Case "A000000003" ''VISA
                nTerminacion = 2
            Case "A000000004", _
                 "A000000005" ''Mastercard
                nTerminacion = 1
            Case "A000000152"
                nTerminacion = 3
            Case "A000000025"
                nTerminacion = 4
        End Select
        ' An unlisted or empty AID matches no case and leaves nTerminacion at its default 0.
        Return nTerminacion
    End Function

    ''*****************************************************************************************
    '' Devuelve el Nombre que se Mostrara de la Aplicacion verificando Si esta Disponible
    ''*****************************************************************************************
    Public Function ApplicationDisplay() As String
        Dim sDato As String
        Dim i As Integer
        Dim j As Integer
        Dim nCaracter As Integer
        Try
            sDato = ""
            ' Tries the preferred name first, then the label. The first one that passes the
            ' character check is returned.
            For j = 1 To 2
                If j = 1 Then
                    sDato = sApplicationPreferredName
                Else
                    sDato = sApplicationLabel
                End If
                For i = 1 To Len(sDato)
                    ' Upper-casing before the check lets lower-case letters pass as their
                    ' capitals.
                    nCaracter = Asc(UCase(Mid(sDato, i, 1)))
                    ' Accepted codes are 47 to 90 plus space: "/", digits, ":" through "@", and
                    ' A–Z. Anything else, such as "-", "." or an accented letter, rejects the
                    ' whole candidate.
                    If nCaracter < 47 Or nCaracter > 90 Then
                        If nCaracter <> 32 Then
                            sDato = ""
                            Exit For
                        End If
                    End If
                Next
                ' Every "DE " is removed from the accepted name, so "CUENTA DE AHORROS" becomes
                ' "CUENTA AHORROS".
                If sDato <> "" Then
                    sDato = Replace(sDato, "DE ", "")
                    Exit For
                End If
            Next j
            ' Empty when neither candidate passes the check or both are empty.
            Return sDato
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''*****************************************************************************************
    '' Ejecuta el Terminal Action Code una Aproximacion
    '' Resp recibe la Respuesta Negada o la Instruccion
    '' 0 - Denegar
    '' 1 - Default
    '' 2 - Online
    '' 3 - Online PIN
    ''*****************************************************************************************
    Public Function TerminalActionCode(ByRef Resp As String) As Integer
        Dim nRetorno As Integer
        Dim sDato As String
        ' Starts at the default outcome. Each set bit below can change it and write its own
        ' message into Resp.
        nRetorno = TIPO_TERMINALACTIONCODE.TAC_Defecto
        TerminalActionCode = TIPO_TERMINALACTIONCODE.TAC_Defecto

        '' TAGS C3001
        If bLecturaCHIP = True Then
            ' A single-pass loop, used so Exit Do can skip the remaining TVR bytes.
            Do
                If sTerminalVerificationResults <> "" Then
                    ''1 Byte
                    sDato = objCadena.HEXtoBIN(Mid(sTerminalVerificationResults, 1, 2))
                    If sDato <> "" Then
                        ' Val and Format pad the binary text to eight digits, so position 1 is the
                        ' high bit. For example, "04" gives "100", padded to "00000100", so only
                        ' position 6 is set and the result is "Falla CDA" with TAC_OnLine.
                        sDato = Format(Val(sDato), "00000000")
                        ' Every set bit assigns in turn, so within a byte the last set bit in
                        ' reading order decides both nRetorno and Resp.
                        If Mid(sDato, 1, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Proceso de Datos OffLine No pudo ser Ejecutado"
                        End If
                        If Mid(sDato, 2, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Falla SDA"
                        End If
                        If Mid(sDato, 3, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Falta de Datos en Lectura Chip"
                        End If
                        If Mid(sDato, 4, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Numero de Tarjeta no Detectado"
                        End If
                        If Mid(sDato, 5, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Falla DDA"
                        End If
                        If Mid(sDato, 6, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Falla CDA"
                        End If
                    End If
                    ' Leaves once any bit in byte 1 has moved the outcome away from TAC_Defecto
                    ' (1). Later bytes are then not examined.
                    If nRetorno <> 1 Then Exit Do

                    ''2 Byte
                    sDato = objCadena.HEXtoBIN(Mid(sTerminalVerificationResults, 3, 2))
                    If sDato <> "" Then
                        sDato = Format(Val(sDato), "00000000")
                        If Mid(sDato, 1, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "DENEGADA - Tarjeta y Terminal tienen Diferente Numero de Aplicacion"
                        End If
                        If Mid(sDato, 2, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "DENEGADA - La Aplicacion ha Expirado"
                        End If
                        ' Bits 3 and 4 of byte 2 decline outright. Being checked after bits 1 and
                        ' 2, they override an online result from those bits.
                        If Mid(sDato, 3, 1) = "1" Then ''Denegar
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_Denegar
                            Resp = "DENEGADA - La Aplicacion de la Tarjeta todavia no es Efectiva"
                        End If
                        If Mid(sDato, 4, 1) = "1" Then ''Denegar
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_Denegar
                            Resp = "DENEGADA - Servicio Solicitado No esta Permitido en esta Tarjeta"
                        End If
                    End If
                    ' An online result or a decline from byte 2 stops the scan here.
                    If nRetorno <> 1 Then Exit Do

                    ''3 Byte
                    sDato = objCadena.HEXtoBIN(Mid(sTerminalVerificationResults, 5, 2))
                    If sDato <> "" Then
                        sDato = Format(Val(sDato), "00000000")
                        If Mid(sDato, 1, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "No se pudo Verificar Tarjeta"
                        End If
                        If Mid(sDato, 2, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "No se Reconoce CVM (Card Verification Method)"
                        End If
                        ' Bit 3 declines, but bits 4 to 6 are checked afterwards and turn the
                        ' result into TAC_OnlinePIN when any of them is set.
                        If Mid(sDato, 3, 1) = "1" Then ''Denegar
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_Denegar
                            Resp = "DENEGADA - Intento de Ingreso de PIN Excedido"
                        End If
                        If Mid(sDato, 4, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnlinePIN
                            Resp = "PIN OnLine Requirdo"
                        End If
                        If Mid(sDato, 5, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnlinePIN
                            Resp = "PIN Requerido"
                        End If
                        If Mid(sDato, 6, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnlinePIN
                            Resp = "PIN OnLine Requerido"
                        End If
                    End If
                    ' A decline, an online result or a PIN request from byte 3 stops the scan
                    ' here.
                    If nRetorno <> 1 Then Exit Do

                    ''4 Byte
                    sDato = objCadena.HEXtoBIN(Mid(sTerminalVerificationResults, 7, 2))
                    If sDato <> "" Then
                        sDato = Format(Val(sDato), "00000000")
                        ' Any set bit in positions 1 to 5 of byte 4 asks for online processing.
                        If Mid(sDato, 1, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Transaccion Excede el Monto Limite"
                        End If
                        If Mid(sDato, 2, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Limite de Transacciones OffLine Superado"
                        End If
                        If Mid(sDato, 3, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Limite de Transacciones OffLine Superado"
                        End If
                        If Mid(sDato, 4, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Transaccion Seleccionada a Procesar OnLine"
                        End If
                        If Mid(sDato, 5, 1) = "1" Then
                            nRetorno = TIPO_TERMINALACTIONCODE.TAC_OnLine ''si no esta disponible retorna de una vez Online
                            Resp = "Transaccion a Procesar OnLine"
                        End If
                    End If
                    If nRetorno <> 0 Then Exit Do
                End If
            Loop While (False)
        End If

        ' Applies even when the TVR was skipped. A cryptogram type of "00" or "03" forces a
        ' decline whatever the TVR gave, and the message gains a "DENEGADA - " prefix unless it
        ' already contains that word. For example, CID "00" with Resp "Falla SDA" ends as "ICC -
        ' DENEGADA - Falla SDA".
        Select Case sCryptogramInformationData
            Case "00", "03"  '' AAC
                nRetorno = TIPO_TERMINALACTIONCODE.TAC_Denegar
                If Resp = "" Then
                    Resp = "Transaccion DENEGADA"
                ElseIf InStr(1, Resp, "DENEGADA") = 0 Then
                    Resp = "DENEGADA - " & Resp
                End If
        End Select
        ' Any message gains the "ICC - " prefix. Resp is ByRef, so text the caller passed in is
        ' kept and prefixed as well.
        If Resp <> "" Then Resp = "ICC - " & Resp
        ' Returns one of the TIPO_TERMINALACTIONCODE values as an Integer.
        TerminalActionCode = nRetorno

    End Function

    ''*****************************************************************************************
    '' DATOS TRANSACCION
    ''*****************************************************************************************
    Public Sub CargarTAGC32(ByVal Cadena As String)
        Dim aNChar As Int64
        ' Same framing as CargarTAGC30: the reply is converted to hex and its first eight bytes
        ' are skipped.
        Cadena = objCadena.ASCIItoHEX(Cadena, "")
        Cadena = Mid(Cadena, 17)
        ' The two C2 blocks are told apart only by order: the first is the signature flag, the
        ' second the authentication status. Both are kept as hex.
        If Mid(Cadena, 1, 2) = "C2" Then
            aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
            sSignatureFlag = Mid(Cadena, 5, aNChar)
            Cadena = Mid(Cadena, 5 + aNChar)
        End If
        If Mid(Cadena, 1, 2) = "C2" Then
            aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
            sAuthenticationStatus = Mid(Cadena, 5, aNChar)
            Cadena = Mid(Cadena, 5 + aNChar)
        End If
        ' Following tags are read in a fixed order, each only if it sits at the current position,
        ' as in CargarTAGC30.
        If Mid(Cadena, 1, 2) = "95" Then
            aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
            sTerminalVerificationResults = Mid(Cadena, 5, aNChar)
            Cadena = Mid(Cadena, 5 + aNChar)
        End If
        If Mid(Cadena, 1, 2) = "9B" Then
            aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
            sTransactionStatusInformation = Mid(Cadena, 5, aNChar)
            Cadena = Mid(Cadena, 5 + aNChar)
        End If
        If Mid(Cadena, 1, 4) = "9F27" Then
            aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
            sCryptogramInformationData = Mid(Cadena, 7, aNChar)
            Cadena = Mid(Cadena, 7 + aNChar)
        End If
        If Mid(Cadena, 1, 2) = "8A" Then
            aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
            ' Tag 8A is decoded to text, so hex "3030" becomes "00".
            sAuthorizationResponseCode = objCadena.HEXtoASCII(Mid(Cadena, 5, aNChar))
            Cadena = Mid(Cadena, 5 + aNChar)
        End If
        If Mid(Cadena, 1, 4) = "9F26" Then
            aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
            sApplicationCryptogram = Mid(Cadena, 7, aNChar)
            Cadena = Mid(Cadena, 7 + aNChar)
        End If
        If Mid(Cadena, 1, 4) = "9F36" Then
            aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
            sApplicationTransactionCounter = Mid(Cadena, 7, aNChar)
            Cadena = Mid(Cadena, 7 + aNChar)
        End If
        ' E2 wraps the remaining tags, and its length can come in one of three forms.
        If Mid(Cadena, 1, 2) = "E2" Then

            Cadena = Mid(Cadena, 3)
            ' After "82", two length bytes (four hex digits) follow. After "81", one length byte
            ' follows. Otherwise the byte itself is the length. For example, "81" then "C8" means
            ' 200 bytes, so 400 hex digits are kept.
            If Mid(Cadena, 1, 2) = "82" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 4)) * 2
                ' Cadena is cut to exactly the template content, so anything after the template is
                ' discarded.
                Cadena = Mid(Cadena, 7, aNChar)
            ElseIf Mid(Cadena, 1, 2) = "81" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                Cadena = Mid(Cadena, 5, aNChar)
            Else
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 1, 2)) * 2
                Cadena = Mid(Cadena, 3, aNChar)
            End If

            ' Here "82" is the first inner tag, not a length marker, because the length bytes were
            ' consumed above.
            If Mid(Cadena, 1, 2) = "82" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                sApplicationInterchangeProfile = Mid(Cadena, 5, aNChar)
                Cadena = Mid(Cadena, 5 + aNChar)
            End If
            If Mid(Cadena, 1, 2) = "9C" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                ' Overwrites any value set earlier through TransactionType or TransactionTypeOp.
                sTransactionType = Mid(Cadena, 5, aNChar)
                Cadena = Mid(Cadena, 5 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "9F10" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                sIssuerApplicationData = Mid(Cadena, 7, aNChar)
                Cadena = Mid(Cadena, 7 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "9F33" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                sTerminalCapabilities = Mid(Cadena, 7, aNChar)
                Cadena = Mid(Cadena, 7 + aNChar)
            End If

            If Mid(Cadena, 1, 4) = "9F1A" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                sTerminalCountryCode = Mid(Cadena, 7, aNChar)
                Cadena = Mid(Cadena, 7 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "9F37" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                sUnpredictableNumber = Mid(Cadena, 7, aNChar)
                Cadena = Mid(Cadena, 7 + aNChar)
            End If
        End If
    End Sub

    ''*****************************************************************************************
    '' PARAMETROS DE SALIDA
    ''*****************************************************************************************
    Public Function CargarTAGPAR(ByVal Cadena As String) As String
        Dim aNChar As Int64
        ' Cleared first, so a reply without these tags leaves them empty instead of holding older
        ' values.
        sApplicationIdentifier = ""
        sTerminalCurrencyCode = ""
        ' Unlike the C30 and C32 parsers, no eight-byte header is skipped here, so the converted
        ' reply must start with E2.
        Cadena = objCadena.ASCIItoHEX(Cadena, "")
        If Mid(Cadena, 1, 2) = "E2" Then

            Cadena = Mid(Cadena, 3)
            ' Same three length forms as in CargarTAGC32.
            If Mid(Cadena, 1, 2) = "82" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 4)) * 2
                Cadena = Mid(Cadena, 7, aNChar)
            ElseIf Mid(Cadena, 1, 2) = "81" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                Cadena = Mid(Cadena, 5, aNChar)
            Else
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 1, 2)) * 2
                Cadena = Mid(Cadena, 3, aNChar)
            End If


            If Mid(Cadena, 1, 2) = "4F" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 3, 2)) * 2
                ' CargarTAGC30 falls back on this AID when its own reply lacks tag 4F. It also
                ' makes ChipConditionCode and TipoLectura report "1" for a chip card read by
                ' stripe.
                sApplicationIdentifier = Mid(Cadena, 5, aNChar)
                Cadena = Mid(Cadena, 5 + aNChar)
            End If
            If Mid(Cadena, 1, 4) = "5F2A" Then
                aNChar = objCadena.HEXToDEC(Mid(Cadena, 5, 2)) * 2
                sTerminalCurrencyCode = Mid(Cadena, 7, aNChar)
                Cadena = Mid(Cadena, 7 + aNChar)
            End If

        End If
    End Function

    ''*****************************************************************************************
    '' Carga datos de tipo lista tlv para retorno EstructuraInterna
    ''*****************************************************************************************
    Public Function ToTagEI() As String
        Dim sCadena As String
        ToTagEI = ""
        sCadena = ""
        ' Every card kind except 2 gets an empty string.
        If nCardId <> 2 Then ''version temporal solo para Credibanco
            Exit Function
        End If

        If bLecturaCHIP = True Then
            ' The string starts with the first character of ChipConditionCode, or "0" if that is
            ' empty, hex-encoded.
            sCadena = Mid(ChipConditionCode, 1, 1)
            If sCadena = "" Then sCadena = "0"
            sCadena = objCadena.ASCIItoHEX(sCadena, "")
            ' Each entry is tag, one length byte, then the value. The length is the byte count,
            ' found by decoding the hex value and measuring it, so 16 hex digits of cryptogram
            ' give "08".
            sCadena = sCadena & "9F26" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(sApplicationCryptogram)), 2) & sApplicationCryptogram
            ' One-byte tags are written with a leading "00" so every tag takes four hex digits.
            sCadena = sCadena & "0082" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(sApplicationInterchangeProfile)), 2) & sApplicationInterchangeProfile
            sCadena = sCadena & "9F36" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(sApplicationTransactionCounter)), 2) & sApplicationTransactionCounter
            ' The serial number is plain text, so its length is its character count and its value
            ' is hex-encoded here.
            sCadena = sCadena & "9F1E" & objCadena.DECToHEX(Len(sIFDSerialNumber), 2) & objCadena.ASCIItoHEX(sIFDSerialNumber, "")
            sCadena = sCadena & "9F10" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(sIssuerApplicationData)), 2) & sIssuerApplicationData
            sCadena = sCadena & "9F33" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(sTerminalCapabilities)), 2) & sTerminalCapabilities
            sCadena = sCadena & "9F1A" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(sTerminalCountryCode)), 2) & sTerminalCountryCode
            sCadena = sCadena & "0095" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(sTerminalVerificationResults)), 2) & sTerminalVerificationResults
            sCadena = sCadena & "9F37" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(sUnpredictableNumber)), 2) & sUnpredictableNumber
            ' Tags 9F5B and 9A are sent with zero length and no value.
            sCadena = sCadena & "9F5B00" ''VACIO
            sCadena = sCadena & "5F34" & objCadena.DECToHEX(Len(objCadena.HEXtoASCII(sApplicationSequenceNumber)), 2) & sApplicationSequenceNumber
            sCadena = sCadena & "009A00"
        Else
            ' Stripe reads send only the hex-encoded condition code, which is empty when
            ' ChipConditionCode returns "".
            sCadena = ChipConditionCode
            sCadena = objCadena.ASCIItoHEX(sCadena, "")
        End If
        ToTagEI = sCadena
    End Function

    ''*****************************************************************************************
    '' Carga datos de tipo lista tlv para retorno ToTagEIHEX devuelve la misma info pero en hex
    ''*****************************************************************************************
    Public Function ToTagEIHEX() As String
        ' Hex-encodes output that is already hex, so each hex digit of ToTagEI becomes two digits.
        ToTagEIHEX = objCadena.ASCIItoHEX(ToTagEI(), "")
    End Function

    ''' <summary>
    ''' Takes issuer response data as hex text with four-digit tags "0091", "0071" and "0072" in
    ''' that order, each followed by one length byte. It acts only for chip reads. A missing tag is
    ''' skipped, an out-of-order one blocks those after it, and unmatched fields keep earlier
    ''' values. For example, "0091" then "0A" stores 20 hex digits as issuer authentication data.
    ''' </summary>
    Public WriteOnly Property TagRI() As String
        Set(ByVal Value As String)
            Dim nLen As Long
            If bLecturaCHIP = True Then
                If Mid(Value, 1, 4) = "0091" Then
                    nLen = objCadena.HEXToDEC(Mid(Value, 5, 2)) * 2
                    sIssuerAuthenticationData = Mid(Value, 7, nLen)
                    Value = Mid(Value, 7 + nLen)
                End If
                If Mid(Value, 1, 4) = "0071" Then
                    nLen = objCadena.HEXToDEC(Mid(Value, 5, 2)) * 2
                    sIssuerScript71 = Mid(Value, 7, nLen)
                    Value = Mid(Value, 7 + nLen)
                End If
                If Mid(Value, 1, 4) = "0072" Then
                    nLen = objCadena.HEXToDEC(Mid(Value, 5, 2)) * 2
                    sIssuerScript72 = Mid(Value, 7, nLen)
                    Value = Mid(Value, 7 + nLen)
                End If
            End If
        End Set
    End Property

    ''*****************************************************************************************
    '' Carga datos de tipo lista tlv para retorno EstructuraJReversoInterface
    ''*****************************************************************************************
    Public Function ToTexto() As String
        Dim sDato As String
        Dim sCadena As String
        Dim nCodeAction As Integer
        ' Builds one labelled line per field, in a fixed order, for display or logging.
        sCadena = "ApplicationIdentifier: " + Me.sApplicationIdentifier + vbCrLf
        sCadena = sCadena + "ApplicationPreferredName: " + Me.sApplicationPreferredName + vbCrLf
        sCadena = sCadena + "ApplicationLabel: " + Me.sApplicationLabel + vbCrLf
        sCadena = sCadena + "ServiceCode: " + Me.sServiceCode + vbCrLf
        sCadena = sCadena + "CardHolderName: " + Me.sCardHolderName + vbCrLf
        sCadena = sCadena + "TrackI: " + Me.sTrackI + vbCrLf
        sCadena = sCadena + "TrackII: " + Me.sTrackII + vbCrLf
        sCadena = sCadena + "PrimaryAccountNumber: " + Me.sPrimaryAccountNumber + vbCrLf
        sCadena = sCadena + "ApplicationExpiryDate: " + Me.sApplicationExpiryDate + vbCrLf
        sCadena = sCadena + "ApplicationSequenceNumber: " + Me.sApplicationSequenceNumber + vbCrLf
        sCadena = sCadena + "ApplicationEffectiveDate: " + Me.sApplicationEffectiveDate + vbCrLf
        sCadena = sCadena + "SignatureFlag: " + Me.sSignatureFlag + vbCrLf
        sCadena = sCadena + "AuthenticationStatus: " + Me.sAuthenticationStatus + vbCrLf
        sCadena = sCadena + "TerminalVerificationResults: " + Me.sTerminalVerificationResults + vbCrLf
        sCadena = sCadena + "TransactionStatusInformation: " + Me.sTransactionStatusInformation + vbCrLf
        sCadena = sCadena + "CryptogramInformationData: " + Me.sCryptogramInformationData + vbCrLf
        sCadena = sCadena + "AuthorizationResponseCode: " + Me.sAuthorizationResponseCode + vbCrLf
        sCadena = sCadena + "ApplicationCryptogram: " + Me.sApplicationCryptogram + vbCrLf
        sCadena = sCadena + "ApplicationTransactionCounter: " + Me.sApplicationTransactionCounter + vbCrLf
        sCadena = sCadena + "ApplicationInterchangeProfile: " + Me.sApplicationInterchangeProfile + vbCrLf
        sCadena = sCadena + "TransactionType: " + Me.sTransactionType + vbCrLf
        sCadena = sCadena + "IssuerApplicationData: " + Me.sIssuerApplicationData + vbCrLf
        sCadena = sCadena + "TerminalCountryCode: " + Me.sTerminalCountryCode + vbCrLf
        sCadena = sCadena + "TransactionCurrencyCode: " + Me.sTransactionCurrencyCode + vbCrLf
        sCadena = sCadena + "UnpredictableNumber: " + Me.sUnpredictableNumber + vbCrLf
        sCadena = sCadena + "TerminalCapabilities: " + Me.sTerminalCapabilities + vbCrLf
        sCadena = sCadena + "AdditionalTerminalCapabilities: " + Me.sAdditionalTerminalCapabilities + vbCrLf
        sCadena = sCadena + "IssuerActionCode: " + Me.sIssuerActionCode + vbCrLf
        ' Reading ChipConditionCode also recomputes sChipConditionCode.
        sCadena = sCadena + "ChipConditionCode: " + Me.ChipConditionCode + vbCrLf
        ' TerminalActionCode changes no fields. It only returns the outcome and puts its message
        ' in sDato, which is appended as "code-message".
        nCodeAction = TerminalActionCode(sDato)
        sCadena = sCadena + "TerminalActionCode: " & nCodeAction & "-" & sDato & vbCrLf
        Return sCadena

    End Function
    ''*****************************************************************************************
    '' Devuelve datos para el logeo de transaccion de EI
    ''*****************************************************************************************

    Public Function ToLogEI() As String
        Dim sDato As String
        Dim nCodeAction As Integer
        Dim sCadena As String
        ' Any runtime error below jumps to Salir.
        On Error GoTo Salir

        ' Called first so the action code and its message are ready for the last field.
        nCodeAction = TerminalActionCode(sDato)

        ' Sixteen fields separated by "|". The last two come from TipoLectura and TarjetaPINON,
        ' then comes the action code with its message.
        sCadena = Me.sApplicationIdentifier + "|" + Me.sApplicationPreferredName + "|" + Me.sApplicationLabel + "|" + Me.sApplicationSequenceNumber + "|" + Me.sApplicationEffectiveDate + "|"
        sCadena = sCadena + Me.sSignatureFlag + "|" + Me.sAuthenticationStatus + "|" + Me.sTerminalVerificationResults + "|" + Me.sTransactionStatusInformation + "|" + Me.sAuthorizationResponseCode + "|"
        sCadena = sCadena + Me.sApplicationTransactionCounter + "|" + Me.sApplicationInterchangeProfile + "|" + Me.sTransactionType + "|" + Me.TipoLectura + "|"
        sCadena = sCadena & Me.TarjetaPINON & "|" & nCodeAction & " - " & sDato
        ' This is the only place the result is set, so an error before it means no built string is
        ' returned.
        ToLogEI = sCadena

Respuesta:
        ' Restores default error handling before leaving.
        On Error GoTo 0
        Exit Function

Salir:
        ' Clears only the local string and then exits through Respuesta.
        sCadena = ""
        GoTo Respuesta
    End Function

    ''' <summary>
    ''' Reading kind for the log. A chip card gives "0" when read by chip, and "1" or "2" when read
    ''' by stripe with or without an AID. A non-chip track II gives "3", and no track II gives "9".
    ''' Unlike ChipConditionCode, this does not depend on the card kind.
    ''' </summary>
    Private Function TipoLectura() As String
        TipoLectura = "9"
        If CardCHIP() = True Then
            If bLecturaCHIP = True Then
                TipoLectura = "0"
            Else
                If Trim(sApplicationIdentifier) = "" Then
                    TipoLectura = "2"
                Else
                    TipoLectura = "1"
                End If
            End If
        ElseIf Trim(sTrackII) <> "" Then
            TipoLectura = "3"
        End If
    End Function
    Private Function TarjetaPINON() As Integer
        Dim sDato As String
        Dim sTipoService As String
        Dim nCodeAction As Integer
        TarjetaPINON = 0
        If bLecturaCHIP = True Then
            ' For chip reads, an online-PIN outcome from TerminalActionCode settles the answer as
            ' 1 straight away.
            nCodeAction = TerminalActionCode(sDato)
            If nCodeAction = TIPO_TERMINALACTIONCODE.TAC_OnlinePIN Then
                TarjetaPINON = 1
                Exit Function
            End If
        End If
        If Trim(sTrackII) <> "" Then
            ' Reads the character seven places after "=", which is the third service-code digit.
            ' The values "0", "5", "6" and "7" give 1. For "=2512201", position 24 holds "1", so
            ' the result stays 0.
            sTipoService = Mid(sTrackII, InStr(sTrackII, "=") + 7, 1)
            Select Case sTipoService
                Case "0", "5", "6", "7"
                    TarjetaPINON = 1
            End Select
        End If
    End Function

    ''*****************************************************************************************
    '' Procedimiento Inicial
    ''*****************************************************************************************
    Public Sub Iniciar()
        ' Most fields return to empty, but the amount becomes "0", the currency gets its default
        ' code, and the transaction type becomes "00".
        Me.sTransactionAmountAutorized = "0"
        Me.sTransactionCurrencyCode = "0858"
        ' Each transaction starts as declined until HostProcess is set.
        Me.nHostProcess = TIPO_HOSTPROCESS.HOST_DECLINED
        Me.sAuthorizationCode = ""
        Me.sIssuerAuthenticationData = ""
        Me.sApplicationIdentifier = ""
        Me.sApplicationPreferredName = ""
        Me.sApplicationLabel = ""
        Me.sServiceCode = ""
        Me.sCardHolderName = ""
        Me.sTrackI = ""
        Me.sTrackII = ""
        Me.sTrackIII = ""
        Me.sBanda = ""
        Me.sPrimaryAccountNumber = ""
        Me.sApplicationExpiryDate = ""
        Me.sApplicationSequenceNumber = ""
        Me.sApplicationEffectiveDate = ""
        Me.sSignatureFlag = ""
        Me.sAuthenticationStatus = ""
        Me.sTerminalVerificationResults = ""
        Me.sTransactionStatusInformation = ""
        Me.sCryptogramInformationData = ""
        Me.sAuthorizationResponseCode = ""
        Me.sApplicationCryptogram = ""
        Me.sApplicationTransactionCounter = ""
        Me.sApplicationInterchangeProfile = ""
        Me.sTransactionType = "00"
        Me.sIssuerApplicationData = ""
        Me.sTerminalCapabilities = ""
        Me.sAdditionalTerminalCapabilities = ""
        Me.sTerminalCountryCode = ""
        Me.sUnpredictableNumber = ""
        Me.sIFDSerialNumber = ""
        ' Clearing the chip flag and the card kind makes ToTagEI return "" and ChipConditionCode
        ' return "" until a new card reply is parsed.
        Me.bLecturaCHIP = False
        Me.nCardId = 0
        Me.sChipConditionCode = ""
        Me.sIssuerScript71 = ""
        Me.sIssuerScript72 = ""
        Me.sIssuerActionCode = ""
    End Sub

    ''*****************************************************************************************
    '' INICIALIZAR
    ''*****************************************************************************************
    Public Sub New()
        ' Running Iniciar here means every string field starts as text rather than Nothing, and
        ' the defaults above apply from the start.
        Iniciar()
    End Sub

End Class
