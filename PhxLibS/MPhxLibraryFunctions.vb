' Shared helpers. A delimiter-based field extractor lets the dispatcher read the first part of a
' class name, SQL literal builders quote dates and strings for statement text, and a path helper
' ensures a trailing backslash.
Option Strict On
Option Explicit On

Imports System.String
Imports System.io
Imports System.Security.Cryptography
Imports System.Reflection

Public Module MPhxLibraryFunctions

    ''' <summary>
    ''' Fields are numbered from 1. For "a.b.c" with ".", field 2 traces as lStart 0, first
    ''' delimiter at 2, next at 4, so Mid(s, 3, 1) gives "b". A field past the last delimiter, or
    ''' any runtime error, returns "".
    ''' </summary>
    Public Function ExtractField(ByRef sText As String, _
                                  ByVal lField As Integer, _
                                  ByRef sDelimeter As String) As String

        'This function extracts a field from sText that is located
        'in the lField position and is separated by the strings in sDelemeters

        On Error GoTo L0

        Dim lStart As Integer
        Dim lIndex As Long
        Dim lEnd As Long
        Dim lDelimeterLen As Int32

        lDelimeterLen = Len(sDelimeter)
        lStart = 1 - lDelimeterLen

        For lIndex = 1 To lField - 1

            lEnd = InStr(lStart + lDelimeterLen, sText, sDelimeter)

            If lEnd = 0 Then
                Return ""
            End If

            lStart = CInt(lEnd)

        Next

        lEnd = InStr(lStart + lDelimeterLen, sText, sDelimeter)
        If lEnd = 0 Then
            lEnd = Len(sText) + 1
        End If

        ExtractField = Mid(sText, lStart + lDelimeterLen, CInt(lEnd - lStart - lDelimeterLen))
        Exit Function

L0:
        Return ""

    End Function

    ''' <summary>
    ''' Nothing is Date.MinValue, which gives NULL; other dates are written as yyyy-MM-ddTHH:mm:ss.
    ''' </summary>
    Public Function DBDate(ByVal dtValue As Date) As String
        If dtValue = Nothing Then
            Return "NULL"
        End If
        Return "'" & dtValue.ToString("s", Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>
    ''' Empty input becomes NULL, or '' when bAllowNULL is False. Embedded quotes are doubled, so
    ''' it's becomes 'it''s'.
    ''' </summary>
    Public Function DBString(ByRef sValue As String, Optional ByVal bAllowNULL As Boolean = True) As String

        If sValue.Length = 0 Then
            If bAllowNULL Then
                Return "NULL"
            Else
                Return "''"
            End If
        ElseIf InStr(sValue, "'") > 0 Then
            Return "'" & Strings.Replace(sValue, "'", "''") & "'"
        Else
            Return "'" & sValue & "'"
        End If

    End Function

    ''' <summary>
    ''' Appends a backslash only when one is missing, so "logs" and "logs\" both give "logs\".
    ''' </summary>
    Public Function FormatPath(ByVal sPath As String) As String

        If Right(sPath, 1) = "\" Then Return sPath

        Return (sPath & "\")

    End Function


End Module
