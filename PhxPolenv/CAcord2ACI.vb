''' <summary>
''' Cuts one fixed-width 2ACI record into eleven untrimmed string fields by zero-based offset and
''' length, with the columns laid back to back from 11 up to 249. ParseString splits the reads into
''' a required block and a trailing optional read, and the constructor throws only when the required
''' block cannot be read.
''' </summary>
Public Class CAcord2ACI
    Implements IACORDType
    Private Const OFFSET_AGCCD = 11
    Private Const LEN_AGCCD = 15

    Private Const OFFSET_AGYNM = 26
    Private Const LEN_AGYNM = 45

    Private Const OFFSET_ADLN = 71
    Private Const LEN_ADLN = 30

    Private Const OFFSET_ADLN2 = 101
    Private Const LEN_ADLN2 = 30

    Private Const OFFSET_CITY = 131
    Private Const LEN_CITY = 19

    Private Const OFFSET_STATE = 150
    Private Const LEN_STATE = 2

    Private Const OFFSET_ZIP = 152
    Private Const LEN_ZIP = 9

    Private Const OFFSET_PHONE = 161
    Private Const LEN_PHONE = 14

    Private Const OFFSET_PHEXT = 175
    Private Const LEN_PHEXT = 10

    Private Const OFFSET_FAX = 185
    Private Const LEN_FAX = 14

    Private Const OFFSET_EMAIL = 199
    Private Const LEN_EMAIL = 50

    Private msIndCode As String
    Private msName As String
    Private msAddr1 As String
    Private msAddr2 As String
    Private msCity As String
    Private msState As String
    Private msZip As String
    Private msPhone As String
    Private msExt As String
    Private msFax As String
    Private msEmail As String


    '-----------------------------------------------------------------------------------------------------
    Public Function ParseString(ByVal sData As String) As Boolean Implements IACORDType.ParseString

        ' The required block ends with the read at 185 + 14 = 199, so a record shorter than 199
        ' characters returns False, and fields cut before the failing read keep their new values.
        Try
            msIndCode = sData.Substring(OFFSET_AGCCD, LEN_AGCCD)       'pinf59
            msName = sData.Substring(OFFSET_AGYNM, LEN_AGYNM)          'PINF59
            msAddr1 = sData.Substring(OFFSET_ADLN, LEN_ADLN)           'Address 1
            msAddr2 = sData.Substring(OFFSET_ADLN2, LEN_ADLN)          'Address 2
            msCity = sData.Substring(OFFSET_CITY, LEN_CITY)            'city
            msState = sData.Substring(OFFSET_STATE, LEN_STATE)         'state
            msZip = sData.Substring(OFFSET_ZIP, LEN_ZIP)               'Zip
            msPhone = sData.Substring(OFFSET_PHONE, LEN_PHONE)
            msExt = sData.Substring(OFFSET_PHEXT, LEN_PHEXT)
            msFax = sData.Substring(OFFSET_FAX, LEN_FAX)
        Catch ex As Exception
            Return (False)
        End Try

        ' This read sits in its own Try so that its absence is not an error: a record of 199 to
        ' 248 characters leaves msEmail as it was and still returns True, and 249 characters are
        ' needed to fill it.
        Try
            msEmail = sData.Substring(OFFSET_EMAIL, LEN_EMAIL)
        Catch ex As Exception
        End Try
        Return (True)
    End Function

    Public Function TypeName() As String Implements IACORDType.TypeName
        Return "2ACI"
    End Function

    ''' <summary>
    ''' An empty sData, the default, parses nothing; otherwise a False from ParseString becomes an
    ''' exception.
    ''' </summary>
    Public Sub New(Optional ByVal sData As String = "")
        If sData.Length > 0 Then
            If Not ParseString(sData) Then
                Throw New Exception("Parsing of 2ACI data failed")
            End If
        End If
    End Sub


    Public Function GetXML() As String Implements IACORDType.GetXML
        Return ""
    End Function
End Class
