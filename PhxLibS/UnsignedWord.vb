''' <summary>
''' Treats values in the signed 32-bit range as unsigned 32-bit words: packing and splitting bytes,
''' shifting left by a byte, and adding or subtracting modulo 2^32. Addition and subtraction convert
''' through LongToUnsigned to Double, wrap once, and convert back through UnsignedToLong, so both
''' inputs must already be in that range.
''' </summary>
Module UnsignedWord

    '=====================================================
    ' Purpose:  Support Routines for Manipulating 32-Bit Unsigned Words
    '=====================================================

    Private Const OFFSET_4 As Double = 4294967296.0#
    Private Const MAXINT_4 As Integer = 2147483647

    Public Function uwJoin(ByVal a As Byte, ByVal b As Byte, ByVal c As Byte, ByVal d As Byte) As Long
        Dim bytWord As Long
        ' Bit 7 of a is masked off and set afterwards as the sign bit so the product stays in
        ' range; a=&HFF with zeros elsewhere gives &H7F000000 Or &H80000000, which is -16777216.
        bytWord = (((a And &H7F) * &H1000000) Or (b * &H10000) Or (c * &H100&)) Or d
        If (a And &H80) Then bytWord = bytWord Or &H80000000
        uwJoin = bytWord
    End Function

    Public Sub uwSplit(ByVal w As Long, ByRef a As Byte, ByRef b As Byte, ByRef c As Byte, ByRef d As Byte)
        ' For a negative word the masked value divides to a negative quotient, and the final And
        ' &HFF keeps its low byte, so -1 yields 255.
        a = CByte((w And &HFF000000) \ &H1000000 And &HFF)
        b = CByte((w And &HFF0000) \ &H10000 And &HFF)
        c = CByte((w And &HFF00&) \ &H100& And &HFF)
        d = CByte(w And &HFF& And &HFF)
    End Sub

    Public Function uw_ShiftLeftBy8(ByVal wordX As Long) As Long
        Dim bytWord As Long
        ' Bits 24 to 31 are dropped and bit 23 becomes the sign bit, so &H800001 becomes
        ' &H80000100.
        bytWord = (wordX And &H7FFFFF) * &H100
        If (wordX And &H800000) Then bytWord = bytWord Or &H80000000
        uw_ShiftLeftBy8 = bytWord
    End Function

    Public Function uw_WordAdd(ByVal wordA As Long, ByVal wordB As Long) As Long
        Dim fA As Double
        fA = LongToUnsigned(wordA) + LongToUnsigned(wordB)
        If (fA >= OFFSET_4) Then fA = fA - OFFSET_4
        uw_WordAdd = UnsignedToLong(fA)
    End Function

    Public Function uw_WordSub(ByVal wordA As Long, ByVal wordB As Long) As Long
        Dim fA As Double
        fA = LongToUnsigned(wordA) - LongToUnsigned(wordB)
        If (fA < 0) Then fA = fA + OFFSET_4
        uw_WordSub = UnsignedToLong(fA)
    End Function

    Public Function UnsignedToLong(ByVal value As Double) As Long
        If (value < 0) Or (value >= OFFSET_4) Then Error 6 ' Overflow
        If (value <= MAXINT_4) Then
            UnsignedToLong = value
        Else
            ' Values above MAXINT_4 map to negatives, so 4294967295 becomes -1.
            UnsignedToLong = value - OFFSET_4
        End If
    End Function

    Public Function LongToUnsigned(ByVal value As Long) As Double
        If (value < 0) Then
            LongToUnsigned = value + OFFSET_4
        Else
            LongToUnsigned = value
        End If
    End Function

End Module
