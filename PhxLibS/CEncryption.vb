Public Class CEncryption

    'List of legit hex characters [for validating data]
    Private Const HEX_DIGITS = "0123456789ABCDEF"

    '-----------------------------------------------------------------------------------
    '	Name:		DecVal
    '	Purpose:	Turns a two hex digits into an Int
    '				Str = FF returns 255
    '-----------------------------------------------------------------------------------
    Private Function DecVal(ByVal sMSN As String, ByVal sLSN As String, Optional ByVal bFlip As Boolean = False) As Long

        Dim lMSN As Long
        Dim lLSN As Long

        ' InStr returns 0 for a character outside HEX_DIGITS, so such a nibble becomes -1 rather
        ' than raising an error.
        lMSN = InStr(HEX_DIGITS, UCase(sMSN)) - 1
        lLSN = InStr(HEX_DIGITS, UCase(sLSN)) - 1

        If bFlip = True Then
            'Flip the two nibbles (16's and 1's Hex digit positions)
            Dim lTemp As Long
            lTemp = lMSN
            lMSN = lLSN
            lLSN = lTemp
        End If

        ' ("1","A") gives 26. With bFlip it gives &HA1, 161.
        DecVal = lMSN * &H10 + lLSN
    End Function

    '-----------------------------------------------------------------------------------
    '	Name:		DescrambleWord
    '	Purpose:	Decrypts a string using a KEY.
    '				lLength sets the end of text (preceeding known padding)
    '-----------------------------------------------------------------------------------
    Private Function DescrambleWord(ByVal sWord As String, ByVal lLength As Long, ByVal lKey As Long)
        ' A runtime error leaves through ExitRoutine without running the checksum test.
        On Error GoTo ExitRoutine

        Dim intPos As Long
        Dim lChkSUM As Long

        Dim NoWordLen As Long
        Dim bFlip As Boolean

        Dim sLSN As String
        Dim sMSN As String
        Dim lValue As Long

        NoWordLen = Len(sWord)
        bFlip = False
        DescrambleWord = ""

        lChkSUM = 0

        ' Character intPos from the front and its mirror from the back form one byte. The front
        ' one is the high nibble unless bFlip is set, and bFlip alternates each character.
        For intPos = 1 To lLength

            sLSN = Mid(sWord, intPos, 1)
            sMSN = Mid(sWord, NoWordLen - intPos + 1, 1)

            lValue = (DecVal(sLSN, sMSN, bFlip) Xor lKey)

            lChkSUM = lChkSUM + lValue

            DescrambleWord = DescrambleWord & Chr(lValue)

            bFlip = Not (bFlip)
        Next 'Each Character

        ''''''''''''''''''''''''''''''''''''
        '	DO CHECK SUM INTEGRITY CHECK
        ''''''''''''''''''''''''''''''''''''
        sLSN = Mid(sWord, Int(NoWordLen / 2), 1)
        sMSN = Mid(sWord, Int(NoWordLen / 2) + 1, 1)

        ' The checksum byte is the middle pair XORed with the key, e.g. characters 5 and 6 of a
        ' 10-character sWord.
        lValue = DecVal(sLSN, sMSN, False)
        lValue = lValue Xor lKey

        ' Only the low byte of the sum is compared. Bytes 200 and 100 sum to 300, which checks
        ' against 44.
        lChkSUM = lChkSUM And &HFF

        ' A mismatch returns Nothing instead of the decoded text.
        If (lChkSUM <> lValue) Then DescrambleWord = Nothing

        Exit Function
ExitRoutine:

    End Function

    Public Enum enumDecodeMethod
        dcry_SelfKeyDecode
        dcry_KeySupplied
        ' Names the callers use for the ACL list, whose key is held in the string
        pacl = dcry_SelfKeyDecode
        [Default] = dcry_SelfKeyDecode
        edmString = dcry_SelfKeyDecode
    End Enum

    Public Function Decode(ByVal eCodeType As enumDecodeMethod, ByVal vValue As Object) As Object
        Return Decode(eCodeType, vValue, Nothing)
    End Function

    Public Function Decode(ByVal eCodeType As enumDecodeMethod, ByVal vValue As Object, ByVal vKey As Object, _
        ByVal ParamArray vOptions() As VariantType) As Object
        ' Any error here returns Nothing, such as Mid given a negative length when vValue is too
        ' short.
        On Error GoTo ExitInit
        Dim lKey As Long
        Dim lValue As Long
        Dim lLen As Long
        Dim sLSN As String
        Dim sMSN As String

        Decode = Nothing

        Select Case eCodeType

            Case enumDecodeMethod.dcry_KeySupplied
                ''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                'Decode A string using given key
                'Key also marks end of string before padding
                If IsNumeric(vKey) Then
                    ' A non-numeric key, or one outside 0 to 255, leaves the result Nothing.
                    If (vKey < 256) And (vKey >= 0) Then
                        'VKey IS A SINGLE BYTE
                        lLen = Len("" & vValue)
                        sMSN = Mid(vValue, 1, 1)
                        sLSN = Mid(vValue, lLen, 1)
                        lValue = DecVal(sMSN, sLSN)
                        ' The first and last characters XORed with the key give the number of
                        ' characters to decode. lKey is passed as that length and vKey as the XOR
                        ' key, and the body excludes the first and last characters.
                        lKey = lValue Xor vKey
                        Decode = DescrambleWord(Mid("" & vValue, 2, lLen - 2), lKey, vKey)
                    End If
                End If

            Case enumDecodeMethod.dcry_SelfKeyDecode
                ''''''''''''''''''''''''''''''''''''''''''''''''''''' 
                'Decode a string with Key in the string
                lLen = Len("" & vValue)
                'FIRST DETERMINE KEY (2nd byte)
                sMSN = Mid(vValue, 2, 1)
                ' The key is the 2nd character (high nibble) and the second-to-last character (low
                ' nibble).
                sLSN = Mid(vValue, lLen - 1, 1)
                vKey = DecVal(sMSN, sLSN, False)
                '-----------------------------

                sLSN = Mid(vValue, 1, 1)
                sMSN = Mid(vValue, lLen, 1)

                ' Here the last character is the high nibble, the reverse of the KeySupplied case.
                lValue = DecVal(sMSN, sLSN, False)
                lKey = lValue Xor vKey
                ' Two characters are dropped from each end, so a vValue shorter than 4 characters
                ' ends in Nothing through ExitInit.
                Decode = DescrambleWord(Mid("" & vValue, 3, lLen - 4), lKey, vKey)
        End Select

ExitInit:
    End Function

End Class
