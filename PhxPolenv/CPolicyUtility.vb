' Holds shared helpers for the policy code. They build ADO parameters and one-row byte recordsets,
' serialize and restore CXSet objects against the node definition from a CPolConfig, and turn
' AL3-style date and currency text into values or SQL literal text. They also make unique temp and
' versioned file names that the move and save helpers rely on. No state is kept between calls, so
' the methods can be used in any order.
Option Explicit On
Option Strict On
Imports ADODB
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO


Public Class CPolicyUtility
    Private Const CLASS_NAME As String = "CPolicyUtility"
    'SQL formatting constants
    Private Const SQL_QUOTE As String = "'"
    Private Const SQL_DOUBLE_QUOTE As String = "''"

    ''' <summary>
    ''' Managed in place of the Win32 GetTempFileName that the Shared function of the same name
    ''' calls: picks a unique name (up to 3 prefix characters, 4 hex digits, ".tmp"), creates the
    ''' empty file and writes the full path into the buffer.
    ''' </summary>
    Private Shared Function GetTempFileName _
        (ByVal lpPathName As String, ByVal lpPrefixString As String, _
        ByVal uUnique As UInt32, <Out()> ByVal lpTempFileName As System.Text.StringBuilder) As UInt32
        ' A new Random per call picks the candidate numbers. Creating the file with
        ' FileMode.CreateNew both reserves the name and tests it. If the name is already taken,
        ' the IOException is swallowed by the filter and the loop draws again. Any IOException
        ' raised while the file is still absent escapes to the caller.
        Dim clsRandom As New Random
        Do
            Dim uNumber As UInt32 = CUInt(clsRandom.Next(1, &H10000))
            ' With prefix "XE" and number 0x1A2F, the name is "XE1A2F.tmp" inside lpPathName.
            ' uUnique is not used.
            Dim sFile As String = Path.Combine(lpPathName, lpPrefixString.Substring(0, Math.Min(3, lpPrefixString.Length)) & uNumber.ToString("X4") & ".tmp")
            Try
                File.Open(sFile, FileMode.CreateNew).Close()
                lpTempFileName.Append(sFile)
                Return uNumber
            Catch ex As IOException When File.Exists(sFile)
            End Try
        Loop
    End Function

    ' Check to see if an argument recordset is null. Throw an error if it is.

    <CLSCompliant(False)> _
    Public Shared Sub CheckRsArgument(ByVal rs As ADODB.Recordset, ByVal sFieldName As String)
        ' If rs is not initialized, it won't have a field. If it is, test the value.
        If rs.Fields(sFieldName).Value Is Nothing OrElse Convert.IsDBNull(rs.Fields(sFieldName).Value) Then Throw New ArgumentNullException(sFieldName)
    End Sub

    ''' <summary>
    ''' Returns Nothing when a character's Asc code cannot be converted by CByte, because the
    ''' resulting exception is caught below.
    ''' </summary>
    Public Shared Function ConvertStringToBytes(ByVal sString As String) As Byte()
        Dim i As Integer ' loop variable
        Dim bRslt() As Byte   ' Initialize a result array

        Try
            ReDim bRslt(sString.Length - 1)

            For i = 0 To sString.Length - 1 ' go thru each character in the string
                ' Asc gives the character's code in the current ANSI code page, so each character
                ' fills exactly one byte of the result.
                bRslt(i) = CByte(Asc(sString.Chars(i)))
            Next
            Return bRslt
        Catch
            ReDim bRslt(sString.Length - 1)
            bRslt = Nothing
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Copies the field's name, type, defined size and current value into a new input parameter.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function CreateADOParameter(ByVal oSourceField As Field) As Parameter
        Dim p As Parameter
        p = New Parameter
        p.Name = oSourceField.Name
        p.Type = oSourceField.Type
        p.Size = oSourceField.DefinedSize
        p.Direction = ParameterDirectionEnum.adParamInput
        p.Value = oSourceField.Value
        Return p
    End Function

    <CLSCompliant(False)> _
    Public Shared Function CreateADOParameter(ByVal sName As String, ByVal eType As DataTypeEnum, ByVal iSize As Integer, ByVal oValue As Object) As Parameter
        Dim p As Parameter
        p = New Parameter
        p.Name = sName
        p.Type = eType
        p.Size = iSize
        p.Direction = ParameterDirectionEnum.adParamInput
        p.Value = oValue
        Return p
    End Function

    ''' <summary>
    ''' Unlike the overload above, this one lets the caller set the direction, for example for
    ''' output parameters.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function CreateADOParameter(ByVal sName As String, ByVal eType As DataTypeEnum, ByVal eDirection As ParameterDirectionEnum, ByVal iSize As Integer, ByVal objValue As Object) As Parameter
        Dim oParam As New Parameter

        oParam.Name = sName
        oParam.Type = eType
        oParam.Direction = eDirection
        oParam.Size = iSize
        oParam.Value = objValue
        Return oParam

    End Function

    ''' <summary>
    ''' SerializeXSet must be given the same node definition as this method, because both prime a
    ''' fresh CXDB with clsPolConfig.GetNodeDef before converting.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function DeSerializeXSet(ByVal clsPolConfig As PHXPolicyCfg.CPolConfig, ByVal bXSet() As Byte) As TalleVo.CXSet
        Dim clsXDB As New TalleVo.CXDB
        Dim clsXSet As TalleVo.CXSet

        clsXDB.Initialize(clsPolConfig.GetNodeDef)
        clsXSet = clsXDB.BytesToXSet(bXSet)

        Return clsXSet
    End Function

    <CLSCompliant(False)> _
    Public Shared Function GetNodeDefAsBytes(ByVal clsPolConfig As PHXPolicyCfg.CPolConfig) As Byte()
        Dim rsNodeDef As Recordset

        rsNodeDef = clsPolConfig.GetNodeDef
        ' Sends the node-definition recordset to the CADOConverter helper so it can travel as a
        ' byte array.
        Return MelviVan.CADOConverter.RecordsetToAdtgBytes(rsNodeDef)
    End Function

    ''' <summary>
    ''' Creates the folder if it is missing, then returns the full path of a new empty file named
    ''' with the "XE" prefix.
    ''' </summary>
    Public Shared Function GetTempFileName(ByVal sTempPath As String) As String
        Dim sTempFileName As New System.Text.StringBuilder(260)

        If Not Directory.Exists(sTempPath) Then
            Directory.CreateDirectory(sTempPath)
        End If

        ' The call resolves to the private overload, which always returns after appending a path.
        ' The 260 passed above is only the builder's starting capacity.
        GetTempFileName(sTempPath, "XE", 0, sTempFileName)
        GetTempFileName = sTempFileName.ToString

    End Function


    ''' <summary>
    ''' Builds a disconnected recordset with one row. The row holds the bytes, their count and a
    ''' name of up to 20 characters. Any failure, including a Nothing array, is rethrown as a new
    ''' Exception that wraps the original text.
    ''' </summary>
    <CLSCompliant(False)> _
        Public Shared Function PackBytesInRecordset(ByVal bData() As Byte, Optional ByVal sRecordSetName As String = "") As Recordset
        Dim rs As Recordset
        Dim lLength As Long

        Try

            rs = New Recordset
            lLength = bData.GetLength(0)
            With rs
                'add a chunk; add size of chunk; and x byes for overhead
                If lLength > 0 Then
                    ' The field is sized to the data. An empty array still gets a size of 1, so a
                    ' zero field size is never passed to Append.
                    .Fields.Append("mBinary", DataTypeEnum.adLongVarBinary, CInt(lLength))
                Else
                    .Fields.Append("mBinary", DataTypeEnum.adLongVarBinary, 1)
                End If
                .Fields.Append("bSize", DataTypeEnum.adInteger)
                .Fields.Append("RecordsetName", DataTypeEnum.adVarChar, 20)
                .Open()
                .AddNew()
                .Fields("mBinary").AppendChunk(bData)
                .Fields("bSize").Value = lLength
                .Fields("RecordsetName").Value = sRecordSetName
                .Update()

            End With

            Return rs

        Catch ex As Exception
            Throw New Exception("CPolicyUtility.ConvertByteToRs: Unable to convert byte to recordset:" & vbCrLf & ex.ToString)
        End Try
    End Function


    <CLSCompliant(False)> _
    Public Shared Function SerializeXSet(ByVal clsPolConfig As PHXPolicyCfg.CPolConfig, ByVal oXSet As TalleVo.CXSet) As Byte()
        Dim clsXDB As New TalleVo.CXDB
        clsXDB.Initialize(clsPolConfig.GetNodeDef)
        Return clsXDB.XSetToBytes(oXSet)
    End Function

    ''' <summary>
    ''' A Nothing notifier is allowed; the status is then dropped.
    ''' </summary>
    Public Shared Sub SetTaskStatus(ByVal clsTask As MelviVan.ITaskStatusNotify, ByVal sStatus As String)
        If clsTask IsNot Nothing Then
            clsTask.UpdateStatus(sStatus)
        End If
    End Sub

    ''' <summary>
    ''' Adds ".1", ".2", and so on until the name is free. For example, if "out.txt" and "out.txt.1"
    ''' both exist, the result is "out.txt.1" + 1, that is "out.txt.2". The path is returned
    ''' unchanged when it does not exist.
    ''' </summary>
    Public Shared Function GetNextFileName(ByVal sFilePath As String) As String
        Dim sFileName As String
        Dim intVerNo As Integer

        sFileName = ""
        intVerNo = 0

        While File.Exists(sFilePath & sFileName)
            intVerNo += 1
            sFileName = "." & intVerNo.ToString
        End While

        Return sFilePath & sFileName

    End Function


    ''' <summary>
    ''' Moves by copying and then deleting, so an existing file at the destination is never
    ''' overwritten. Every exception is swallowed. If the copy succeeds but the delete fails, the
    ''' file is left in both places.
    ''' </summary>
    Public Shared Sub TryMoveFile(ByVal sSourceFile As String, ByVal sDestFile As String)
        Try
            If File.Exists(sSourceFile) Then
                File.Copy(sSourceFile, GetNextFileName(sDestFile))
                File.Delete(sSourceFile)
            End If
        Catch ex As Exception
            'can't move the file, so do nothing
        End Try
    End Sub


    ''' <summary>
    ''' strFileName is ByRef, so the caller gets back the versioned name that was actually written.
    ''' </summary>
    Public Shared Sub SaveStringToFile(ByVal strString As String, ByRef strFileName As String)
        Dim tw As TextWriter

        'make sure the file name is unique
        strFileName = GetNextFileName(strFileName)

        'Open the file for writing
        tw = File.CreateText(strFileName)
        ' File.CreateText writes UTF-8, and Close flushes the text to disk.
        tw.Write(strString)
        tw.Close()

    End Sub


    ''' <summary>
    ''' Nothing, empty text and "00000000" give the default Date value. Text of length 8 is read as
    ''' year (4), month (2), day (2). Other text must have at least 6 characters, read as a 2-digit
    ''' year then month and day; shorter text makes Substring throw.
    ''' </summary>
    Public Shared Function Al3DateToDate(ByVal strAL3Date As String) As Date
        Dim DateStr As String

        If strAL3Date Is Nothing OrElse strAL3Date = "" OrElse strAL3Date = "00000000" Then Return Nothing
        If strAL3Date.Length = 8 Then
            ' The month/day/year text is parsed with the invariant culture.
            Return System.DateTime.Parse(strAL3Date.Substring(4, 2) & "/" & strAL3Date.Substring(6, 2) & "/" & strAL3Date.Substring(0, 4), System.Globalization.CultureInfo.InvariantCulture)
        Else
            DateStr = strAL3Date.Substring(0, 2)
            ' This is an ordinal string compare of the two year digits. "49" gets the "20" century
            ' and "50" gets "19".
            If DateStr < "50" Then
                DateStr = "20" & DateStr
            Else
                DateStr = "19" & DateStr
            End If
            Return System.DateTime.Parse(strAL3Date.Substring(2, 2) & "/" & strAL3Date.Substring(4, 2) & "/" & DateStr, System.Globalization.CultureInfo.InvariantCulture)
        End If
    End Function

    ''' <summary>
    ''' Only Nothing or empty text maps to SQL Null. "00000000" instead quotes the default Date,
    ''' which is turned into text by VB's normal Date-to-String conversion.
    ''' </summary>
    Public Shared Function Al3DateToSQLParameter(ByVal strAL3Date As String) As String

        If strAL3Date Is Nothing OrElse strAL3Date = "" Then Return "Null"
        Return SQL_QUOTE & Al3DateToDate(strAL3Date) & SQL_QUOTE
    End Function


    ''' <summary>
    ''' Doubles every embedded quote, so "it's" becomes 'it''s'. Nothing yields '', the empty SQL
    ''' string literal.
    ''' </summary>
    Public Shared Function StringToSQLParameter(ByVal sInput As String) As String
        If IsNothing(sInput) Then
            Return SQL_DOUBLE_QUOTE
        Else
            Return SQL_QUOTE & sInput.Replace(SQL_QUOTE, SQL_DOUBLE_QUOTE) & SQL_QUOTE
        End If
    End Function

    Public Shared Function BooleanToSQLParameter(ByVal bInput As Boolean) As String
        'Convert boolean value into integer value for storage in SQL Server bit field
        If bInput Then
            Return "1"
        Else
            Return "0"
        End If
    End Function


    ''' <summary>
    ''' The text holds whole cents, so "12345" becomes 123.45. Empty text, Nothing, or any "?" in it
    ''' gives 0. Other non-numeric text makes Decimal.Parse throw.
    ''' </summary>
    Public Shared Function Al3CurrencyToDecimal(ByVal sValue As String) As Decimal
        If sValue Is Nothing OrElse sValue = "" Then Return 0
        If sValue.IndexOf("?") >= 0 Then Return 0
        Return Decimal.Parse(sValue) / 100
    End Function


    Public Shared Function ConvertStringToPCase(ByVal sValue As String) As String
        'We are going to try to resolve the issue of case.  In particular, *handle persons.
        'I'm going to start with a complete words; first letter capital; rest lower initially.
        'There are probably exceptions to be taken into account; we'll see.
        Dim i As Integer
        Dim sPiece As String
        Dim first As Boolean
        Dim r As New System.Text.StringBuilder

        ' The first character, and any character after a space, comma or period, is upper-cased;
        ' all others are lower-cased. For example, "ab CD.ef" becomes "Ab Cd.Ef". Nothing gives an
        ' empty string.
        first = True
        If sValue IsNot Nothing Then

            For i = 0 To sValue.Length - 1
                sPiece = sValue.Substring(i, 1)
                If first Then
                    r.Append(sPiece.ToUpper)
                    first = False
                Else
                    r.Append(sPiece.ToLower)
                End If
                Select Case sPiece
                    Case " ", ",", "."
                        first = True
                    Case Else
                End Select
            Next
        Else
            r.Append("".ToUpper)
        End If

        Return r.ToString

    End Function

End Class
