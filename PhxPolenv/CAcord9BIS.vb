''' <summary>
''' Cuts one fixed-width 9BIS record into address, phone, county, tax, country and phone-type
''' fields, removing trailing padding from each with TrimEnd. ParseString reads six leading fields
''' as required and the rest as optional. The constructor throws only when the required ones cannot
''' be read.
''' </summary>
Public Class CAcord9BIS
    Implements IACORDType

    ''' <summary>
    ''' Offsets are zero-based Substring indexes; the optional columns from 135 onward are laid back
    ''' to back (135 + 14 = 149, 149 + 19 = 168, and on to 249 + 10 = 259).
    ''' </summary>
    Private Const OFFSET_STREET1 = 31
    Private Const LEN_STREET1 = 30
    Private Const OFFSET_STREET2 = 61
    Private Const LEN_STREET2 = 30
    Private Const OFFSET_CITY = 90
    Private Const LEN_CITY = 19
    Private Const OFFSET_STATE = 109
    Private Const LEN_STATE = 2
    Private Const OFFSET_ZIP = 111
    Private Const LEN_ZIP = 9
    Private Const OFFSET_PHONE1 = 120
    Private Const LEN_PHONE1 = 14
    Private Const OFFSET_PHONE2 = 135
    Private Const LEN_PHONE2 = 14
    Private Const OFFSET_CNTYN = 149
    Private Const LEN_CNTYN = 19
    Private Const OFFSET_TAXCE = 168
    Private Const LEN_TAXCE = 6
    Private Const OFFSET_CRYCD = 174
    Private Const LEN_CRYD = 3
    Private Const OFFSET_ITNTC1 = 177
    Private Const LEN_ITNTC1 = 1
    Private Const OFFSET_STREET3 = 178
    Private Const LEN_STREET3 = 30
    Private Const OFFSET_STREET4 = 208
    Private Const LEN_STREET4 = 30
    Private Const OFFSET_ITNTC2 = 238
    Private Const LEN_ITNTC2 = 1
    Private Const OFFSET_PHEXT1 = 239
    Private Const LEN_PHEXT1 = 10
    Private Const OFFSET_PHEXT2 = 249
    Private Const LEN_PHEXT2 = 10


    ''' <summary>
    ''' Every field stays Nothing until ParseString reaches its read, so an optional field past the
    ''' end of a short record remains Nothing rather than becoming empty.
    ''' </summary>
    Private msStreet1 As String
    Private msStreet2 As String
    Private msStreet3 As String
    Private msStreet4 As String

    Private msCity As String
    Private msState As String

    Private msZip As String
    Private msPhone1 As String
    Private msPhone2 As String

    Private msCounty As String
    Private msTaxCode As String
    Private msCountry As String

    Private msPhoneTypeCode1 As String
    Private msPhoneTypeCode2 As String

    Private msPhoneExt1 As String
    Private msPhoneExt2 As String

    Public Function TypeName() As String Implements IACORDType.TypeName
        Return "9BIS"
    End Function

    Public Function ParseString(ByVal sData As String) As Boolean Implements IACORDType.ParseString
        ' The required block ends with the read at 120 + 14 = 134, so a record shorter than 134
        ' characters returns False. TrimEnd keeps leading spaces but drops trailing ones, so a
        ' state column of two spaces becomes an empty string.
        Try
            'Street1
            'City
            'State
            'Zip
            'Phone 1
            msStreet1 = sData.Substring(OFFSET_STREET1, LEN_STREET1).TrimEnd()
            msStreet2 = sData.Substring(OFFSET_STREET2, LEN_STREET2).TrimEnd()
            msCity = sData.Substring(OFFSET_CITY, LEN_CITY).TrimEnd()
            msState = sData.Substring(OFFSET_STATE, LEN_STATE).TrimEnd()
            msZip = sData.Substring(OFFSET_ZIP, LEN_ZIP).TrimEnd()
            msPhone1 = sData.Substring(OFFSET_PHONE1, LEN_PHONE1).TrimEnd()
        Catch ex As Exception
            Return (False)
        End Try

        ' These fields are optional. They are read in column order and reads stop at the first
        ' one past the end, with True still returned, so a shorter record sets every field it
        ' holds in full. For example, a 220-character record sets everything through street 3,
        ' which ends at 208. Reading every field needs 259 characters.
        Try
            msPhone2 = sData.Substring(OFFSET_PHONE2, LEN_PHONE2).TrimEnd()
            msCounty = sData.Substring(OFFSET_CNTYN, LEN_CNTYN).TrimEnd()
            msTaxCode = sData.Substring(OFFSET_TAXCE, LEN_TAXCE).TrimEnd()
            msCountry = sData.Substring(OFFSET_CRYCD, LEN_CRYD).TrimEnd()
            ' A blank one-character code trims to an empty string, which differs from the Nothing
            ' left when the record ends before 178.
            msPhoneTypeCode1 = sData.Substring(OFFSET_ITNTC1, LEN_ITNTC1).TrimEnd()
            msStreet3 = sData.Substring(OFFSET_STREET3, LEN_STREET3).TrimEnd()


            msStreet4 = sData.Substring(OFFSET_STREET4, LEN_STREET4).TrimEnd()
            msPhoneTypeCode2 = sData.Substring(OFFSET_ITNTC2, LEN_ITNTC2).TrimEnd()
            msPhoneExt1 = sData.Substring(OFFSET_PHEXT1, LEN_PHEXT1).TrimEnd()
            msPhoneExt2 = sData.Substring(OFFSET_PHEXT2, LEN_PHEXT2).TrimEnd()
        Catch ex As Exception
            Return (True)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' An empty sData, the default, leaves all fields Nothing; a nonempty record shorter than 134
    ''' characters makes ParseString return False, and this throws.
    ''' </summary>
    Public Sub New(Optional ByVal sData As String = "")
        If sData.Length > 0 Then
            If Not ParseString(sData) Then
                Throw New Exception("Parsing of 9BIS data failed")
            End If
        End If
    End Sub

    Public Function GetXML() As String Implements IACORDType.GetXML
        Return ""
    End Function
End Class
