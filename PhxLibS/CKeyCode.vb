''' <summary>
''' Create License and CD Keys
''' </summary>
''' <remarks></remarks>
Public Class CKeyCode

    ''' <summary>
    ''' Values 1 to 3 are written as the fourth digit of the first segment. The KeyCode setter casts
    ''' that digit straight back to this enum, so the order of these members must not change.
    ''' </summary>
    Public Enum enumKeyCodeTypes
        kycdNotSpecified
        kycdLicenseKey
        kycdCDKey
        kycdLICKEY
    End Enum
    ''' <summary>
    ''' Each key stores the combined flags as a two-digit number, so any combination must stay at or
    ''' below 99.
    ''' </summary>
    Public Enum enumKeyCodeFlags
        kyflAPSServerKey = 1
        kyflActivateAccounting = 2
        kyflOverrideGlobalDirectory = 4
        kyflMultipleEntities = 8
        kyflActivateBranchAccounting = 16
        kyflMobileApp = 32
        ' Abilities of the server's own admin session key (distinct bits; the key holds the flags in two digits).
        kyabtAdmin = 1
        kyabtMultiAgency = 2
        kyabtUser = 4
        kyabtAudit = 8
        kyabtDoc = 16
        kyabtService = 32
    End Enum

    ''' <summary>
    ''' The 32 symbols leave out I, L, O and S. Decode reads those letters as 1, 1, 0 and 5, so a
    ''' mistyped look-alike still decodes.
    ''' </summary>
    Const BASE32_ALPHABET As String = "0123456789ABCDEFGHJKMNPQRTUVWXYZ"
    Const BASE_VALUE As Double = 32

    ''' <summary>
    ''' The KeyCode setter stores this, but the getter never reads it. The getter always rebuilds
    ''' the text from the fields below.
    ''' </summary>
    Private msKeyCode As String
    Private meKeyCodeType As enumKeyCodeTypes
    Private msVELTEVIKServerID As String
    Private meFunctionFlags As enumKeyCodeFlags
    Private mdtExpireDate As Date
    Private mlLicense As Long
    Private mlTrialPeriod As Long

    ' Product Activation
    Private msAgencyID As String
    Private msServerCode As String
    Private mlSlotNumber As Long

#Region " Properties "
    ''' <summary>
    ''' Each key type packs its fields as decimal digits into three nine-digit strings, spreading
    ''' each field across the segments. A checksum digit is put in front of each, and the three
    ''' ten-digit strings are encoded as seven base-32 symbols each. Fields are cut at fixed widths,
    ''' so ExpireDate needs a four-digit year and IDs must be numeric and fit nine or six digits.
    ''' </summary>
    Public Property KeyCode() As String
        Get
            Dim sPart1 As String
            Dim sPart2 As String
            Dim sPart3 As String

            Dim sDateLic As String
            Dim sLicense As String
            Dim sTrial As String
            Dim sAgency As String
            Dim sServerID As String

            Select Case meKeyCodeType
                Case enumKeyCodeTypes.kycdLicenseKey
                    ' Example: FunctionFlags 2, ExpireDate 12/31/2030, Licenses 5 and AgencyID
                    ' 123456789 give sPart1 "021123012", sPart2 "001234560" and sPart3
                    ' "597890309".
                    sDateLic = Format(ExpireDate, "MMddyyyy")
                    sLicense = Format(Licenses, "000")
                    sAgency = Format(CLng(AgencyID), "000000000")
                    sPart1 = Format(CLng(FunctionFlags), "00") & Format(1, "0") & sDateLic.Substring(0, 3) & sLicense.Substring(0, 1) & sAgency.Substring(0, 2)
                    ' The leading "00" holds the place for the two-digit total checksum, which can
                    ' only be worked out once all three segments are known.
                    sPart2 = "00" & sDateLic.Substring(3, 2) & sAgency.Substring(2, 4) & sLicense.Substring(1, 1)
                    sPart3 = sLicense.Substring(2, 1) & "9" & sAgency.Substring(6, 3) & sDateLic.Substring(5, 3) & "9"

                Case enumKeyCodeTypes.kycdCDKey
                    sAgency = Format(CLng(ServerID), "000000000")
                    sDateLic = Format(ExpireDate, "MMddyyyy")
                    sTrial = Format(TrialPeriod, "00")
                    ' For a CD key, ServerID supplies the nine ID digits, Licenses has only two
                    ' digits, and a fixed "9" follows the type digit.
                    sPart1 = Format(CLng(FunctionFlags), "00") & Format(2, "0") & "9"
                    sPart1 += sDateLic.Substring(0, 1)
                    sPart1 += Format(Licenses, "00")
                    sPart1 += sAgency.Substring(0, 2)
                    sPart2 = "00" & sDateLic.Substring(1, 2) & sAgency.Substring(2, 3) & sDateLic.Substring(3, 2)
                    sPart3 = sTrial.Substring(0, 2) & sAgency.Substring(5, 4) & sDateLic.Substring(5, 3)

                Case enumKeyCodeTypes.kycdLICKEY
                    sServerID = Format(CLng(ServerID), "000000000")
                    ' ServerCode fills six digits and SlotNumber four, so both must be numeric and
                    ' fit those widths.
                    sTrial = Format(CLng(ServerCode), "000000")
                    sLicense = Format(SlotNumber, "0000")
                    sPart1 = Format(CLng(FunctionFlags), "00") & Format(3, "0") & sServerID.Substring(0, 2) & sLicense.Substring(0, 2) & sTrial.Substring(0, 2)
                    sPart2 = "0099" & sServerID.Substring(2, 3) & sTrial.Substring(2, 2)
                    sPart3 = "9" & sServerID.Substring(5, 4) & sLicense.Substring(2, 2) & sTrial.Substring(4, 2)

                Case Else
                    ' An unset or unknown type gives an empty key.
                    Return ""
            End Select

            ' Each checksum is the digit sum mod 10, put in front. In the example the sums 12, 21
            ' and 50 give "2021123012", "1001234560" and "0597890309".
            sPart1 = CheckSum(sPart1, 1) & sPart1
            sPart2 = CheckSum(sPart2, 1) & sPart2
            sPart3 = CheckSum(sPart3, 1) & sPart3
            ' The total is the sum of all thirty digits mod 100, counting the checksums and the
            ' zero placeholder. In the example, 14 + 22 + 50 = 86, so sPart2 becomes "1861234560".
            ' Segment 2's own checksum was computed while the placeholder was "00", which is why
            ' ValidSegment starts that segment at its fourth digit.
            sTrial = Format(CLng(CheckSum(sPart1 & sPart2 & sPart3, 2)), "00")
            sPart2 = sPart2.Substring(0, 1) & sTrial & sPart2.Substring(3)

            ' Encode works on the numeric value, so leading zeros such as the "0" of "0597890309"
            ' are dropped here. The setter's ten-digit formatting puts them back.
            sPart1 = Encode(sPart1)
            sPart2 = Encode(sPart2)
            sPart3 = Encode(sPart3)
            Return sPart1 & "-" & sPart2 & "-" & sPart3

        End Get
        Set(ByVal sKeyValue As String)
            ' The text is split by position into symbols 1-7, 9-15 and 17-23. Positions 8 and 16,
            ' where the getter writes dashes, are ignored.
            msKeyCode = sKeyValue

            ' Padding to ten digits restores zeros lost in the numeric round trip, so every index
            ' below points at the digit the getter wrote there.
            Dim sPart1 As String = Format(CLng(Decode(Mid(msKeyCode, 1, 7))), "0000000000")
            Dim sPart2 As String = Format(CLng(Decode(Mid(msKeyCode, 9, 7))), "0000000000")
            Dim sPart3 As String = Format(CLng(Decode(Mid(msKeyCode, 17, 7))), "0000000000")
            ' Position 4 is the type digit, after the checksum digit and the two flag digits.
            Dim sKeyType As String = Mid(sPart1, 4, 1)

            Select Case Val(sKeyType)
                Case 1, 2, 3
                    meKeyCodeType = CInt(Val(sKeyType))
                Case Else
                    meKeyCodeType = enumKeyCodeTypes.kycdNotSpecified
            End Select
            If meKeyCodeType = enumKeyCodeTypes.kycdNotSpecified Then Exit Property

            ' Segments 1 and 3 are checked from their second digit. Segment 2 is checked from its
            ' fourth, leaving out the two total-checksum digits.
            If Not ValidSegment(sPart1, 2) Then
                meKeyCodeType = enumKeyCodeTypes.kycdNotSpecified
            ElseIf Not ValidSegment(sPart2, 4) Then
                meKeyCodeType = enumKeyCodeTypes.kycdNotSpecified
            ElseIf Not ValidSegment(sPart3, 2) Then
                meKeyCodeType = enumKeyCodeTypes.kycdNotSpecified
            ElseIf ValidSegmentTotal(sPart1, sPart2, sPart3) Then
                Select Case meKeyCodeType
                    Case enumKeyCodeTypes.kycdLicenseKey
                        ' The indices mirror the getter's layout. In the example, "12" + "3456" +
                        ' "789" give AgencyID "123456789", and "12" / "3" + "1" / "2" + "030" give
                        ' the date 12/31/2030.
                        AgencyID = sPart1.Substring(8, 2) & sPart2.Substring(5, 4) & sPart3.Substring(3, 3)
                        Licenses = CLng(Val(sPart1.Substring(7, 1) & sPart2.Substring(9, 1) & sPart3.Substring(1, 1)))
                        ExpireDate = CDate(sPart1.Substring(4, 2) & "/" & sPart1.Substring(6, 1) & sPart2.Substring(3, 1) & "/" & sPart2.Substring(4, 1) & sPart3.Substring(6, 3))
                        FunctionFlags = CInt(Val(sPart1.Substring(1, 2)))

                    Case enumKeyCodeTypes.kycdCDKey
                        ' Mid is 1-based, so Mid(sPart1, 9, 2) takes the same two digits as
                        ' Substring(8, 2) elsewhere.
                        ServerID = Mid(sPart1, 9, 2) & Mid(sPart2, 6, 3) & Mid(sPart3, 4, 4)
                        FunctionFlags = CInt(Val(Mid(sPart1, 2, 2)))
                        ExpireDate = CDate(sPart1.Substring(5, 1) & sPart2.Substring(3, 1) & "/" & sPart2.Substring(4, 1) & sPart2.Substring(8, 1) & "/" & sPart2.Substring(9, 1) & sPart3.Substring(7, 3))
                        Licenses = CLng(Val(sPart1.Substring(6, 2)))
                        TrialPeriod = CLng(Val(sPart3.Substring(1, 2)))

                    Case enumKeyCodeTypes.kycdLICKEY
                        ServerID = sPart1.Substring(4, 2) & sPart2.Substring(5, 3) & sPart3.Substring(2, 4)
                        ' ServerID and ServerCode come back as digit strings that keep their
                        ' leading zeros, while SlotNumber comes back as a number.
                        ServerCode = sPart1.Substring(8, 2) & sPart2.Substring(8, 2) & sPart3.Substring(8, 2)
                        SlotNumber = CLng(Val(sPart1.Substring(6, 2) & sPart3.Substring(6, 2)))
                        FunctionFlags = CInt(Val(sPart1.Substring(1, 2)))

                    Case Else
                        ' Do Nothing
                End Select
            End If

        End Set
    End Property

    Public Property KeyType() As enumKeyCodeTypes
        Get
            Return meKeyCodeType
        End Get
        Set(ByVal meKeyValue As enumKeyCodeTypes)
            meKeyCodeType = meKeyValue
        End Set
    End Property
    Public Property ServerID() As String
        Get
            Return msVELTEVIKServerID
        End Get
        Set(ByVal msValue As String)
            msVELTEVIKServerID = msValue
        End Set
    End Property
    Public Property FunctionFlags() As enumKeyCodeFlags
        Get
            Return meFunctionFlags
        End Get
        Set(ByVal nValue As enumKeyCodeFlags)
            meFunctionFlags = nValue
        End Set
    End Property
    Public Property ExpireDate() As Date
        Get
            Return mdtExpireDate
        End Get
        Set(ByVal dtValue As Date)
            mdtExpireDate = dtValue
        End Set
    End Property
    Public Property Licenses() As Long
        Get
            Return mlLicense
        End Get
        Set(ByVal lValue As Long)
            mlLicense = lValue
        End Set
    End Property
    Public Property TrialPeriod() As Long
        Get
            Return mlTrialPeriod
        End Get
        Set(ByVal lValue As Long)
            mlTrialPeriod = lValue
        End Set
    End Property
    Public Property AgencyID() As String
        Get
            Return msAgencyID
        End Get
        Set(ByVal sValue As String)
            msAgencyID = sValue
        End Set
    End Property
    Public Property ServerCode() As String
        Get
            Return msServerCode
        End Get
        Set(ByVal sValue As String)
            msServerCode = sValue
        End Set
    End Property
    Public Property SlotNumber() As Long
        Get
            Return mlSlotNumber
        End Get
        Set(ByVal lValue As Long)
            mlSlotNumber = lValue
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Builds a new LICKEY object carrying this key's flags and either its ServerID (for a CD key)
    ''' or its AgencyID, leaving this object unchanged. The caller reads the new object's KeyCode to
    ''' get the text.
    ''' </summary>
    Public Function GenerateLicKey() As CKeyCode
        Dim cLic As CKeyCode = New CKeyCode
        cLic.KeyType = enumKeyCodeTypes.kycdLICKEY
        cLic.FunctionFlags = FunctionFlags
        ' Today's date as MMddyy fills the six ServerCode digits. The current time as HHmm fills
        ' the four SlotNumber digits, so 14:05 gives 1405.
        cLic.ServerCode = Date.Now.ToString("MMddyy")
        If KeyType = enumKeyCodeTypes.kycdCDKey Then
            cLic.ServerID = ServerID
        Else
            cLic.ServerID = AgencyID
        End If
        cLic.SlotNumber = CLng(Date.Now.ToString("HHmm"))

        Return cLic
    End Function

#Region " Private Functions "

    ''' <summary>
    ''' Reads the symbols right to left, multiplying each value by a power of 32 that grows by one
    ''' step per position, and returns the total as a decimal string. For example, "34" gives 3*32 +
    ''' 4 = 100.
    ''' </summary>
    Private Function Decode(ByVal sValue As String) As String

        Dim lDecimalValue As Long
        Dim sChar As String
        Dim dctTotal As Double
        Dim dctCurrent As Double
        Dim lPos As Long
        Dim lLen As Long

        lLen = Len(sValue)
        Try
            dctCurrent = 1
            For lPos = lLen To 1 Step -1
                sChar = UCase(Mid(sValue, CInt(lPos), 1))
                Select Case sChar
                    Case "0" To "9" : lDecimalValue = CLng(Val(sChar))
                    Case "A" To "H" : lDecimalValue = Asc(sChar) - 55
                    Case "J" To "K" : lDecimalValue = Asc(sChar) - 56
                    Case "M" To "N" : lDecimalValue = Asc(sChar) - 57
                    Case "P" To "R" : lDecimalValue = Asc(sChar) - 58
                    Case "T" To "Z" : lDecimalValue = Asc(sChar) - 59
                    Case "I" : lDecimalValue = 1
                    Case "L" : lDecimalValue = 1
                    Case "O" : lDecimalValue = 0
                    Case "S" : lDecimalValue = 5
                End Select
                dctTotal += lDecimalValue * dctCurrent
                dctCurrent *= BASE_VALUE
            Next
            Decode = CStr(dctTotal)
        Catch
            Decode = ""
        End Try


    End Function

    ''' <summary>
    ''' Divides by 32 repeatedly, each remainder picking a symbol, then left-pads with "0" to
    ''' lLength symbols. For example, 100 gives remainders 4 then 3, so the result is "0000034".
    ''' Zero yields "0000000" and non-numeric input yields "". Seven symbols hold up to 32^7 - 1,
    ''' which is more than any ten-digit segment.
    ''' </summary>
    Private Function Encode(ByVal sValue As String, Optional ByVal lLength As Long = 7) As String

        Dim dctCurrent As Double
        Dim dctTotal As Double
        Dim sEncoded As String = ""
        Dim sAlphabet As String
        sAlphabet = BASE32_ALPHABET

        If Not IsNumeric(sValue) Then
            Encode = ""
        Else
            Try
                dctTotal = Val(sValue)
                Do While dctTotal > 0
                    dctCurrent = dctTotal Mod BASE_VALUE
                    dctTotal = Int(dctTotal / BASE_VALUE)
                    sEncoded = Mid(sAlphabet, CInt(dctCurrent + 1), 1) & sEncoded
                Loop
                Encode = Right(StrDup(CInt(lLength), "0") & sEncoded, CInt(lLength))
            Catch
                Encode = ""
            End Try
        End If
    End Function

    ''' <summary>
    ''' Passes when the first digit equals the sum of the digits from position lStartAt on, mod 10.
    ''' This matches what CheckSum produced with a length of 1. For example, "2021123012" sums to 12
    ''' from position 2, so its leading 2 passes.
    ''' </summary>
    Private Function ValidSegment(ByVal sSegment As String, Optional ByVal lStartAt As Long = 2) As Boolean
        Dim lTotal As Long
        Dim lPos As Long
        Dim lDigit As Long

        lDigit = CLng(Val(Left(sSegment, 1)))
        For lPos = lStartAt To sSegment.Length
            lTotal += Val(sSegment.Chars(CInt(lPos - 1)))
        Next
        If lDigit = lTotal Mod 10 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Adds every digit of segments 1 and 3, and every digit of segment 2 except positions 2-3. The
    ''' sum mod 100 must equal those two digits; in the example, 14 + 22 + 50 = 86 matches "86".
    ''' </summary>
    Private Function ValidSegmentTotal(ByVal sSeg1 As String, ByVal sSeg2 As String, ByVal sSeg3 As String) As Boolean
        Dim lTotal As Long
        Dim iPos As Long
        Dim lDigit As Long

        For iPos = 1 To Len(sSeg1)
            lTotal += Val(sSeg1.Chars(CInt(iPos - 1)))
        Next
        For iPos = 1 To Len(sSeg2)
            If iPos = 1 Or iPos > 3 Then lTotal += Val(sSeg2.Chars(CInt(iPos - 1)))
        Next
        For iPos = 1 To Len(sSeg3)
            lTotal += Val(sSeg3.Chars(CInt(iPos - 1)))
        Next

        lDigit = CLng(Val(sSeg2.Substring(1, 2)))
        If lDigit = lTotal Mod 100 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the digit sum modulo 10^lLength as text without padding. A two-digit checksum under
    ''' 10 therefore comes back as one character, which is why the getter reformats it with "00".
    ''' </summary>
    Private Function CheckSum(ByVal sDigits As String, ByVal lLength As Long) As String
        Dim lPos As Long, lTotal As Long
        For lPos = 1 To Len(sDigits)
            lTotal += Val(sDigits.Chars(CInt(lPos - 1)))
        Next
        CheckSum = CStr(lTotal Mod (10 ^ lLength))
    End Function

#End Region

End Class
