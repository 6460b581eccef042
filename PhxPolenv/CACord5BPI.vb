' Cuts one fixed-width 5BPI record into private string fields, taking each field at a zero-based
' character offset with a fixed length. ParseString does the reading and returns False instead of
' throwing when the record is too short for its reads. The constructor turns that False into an
' exception, so a caller either gets a parsed object or an error. Values are stored exactly as
' cut, padding included, and no dates or amounts are converted.
Option Strict On
Option Explicit On

Friend Class CACord5BPI
    Implements IACORDType

    ''' <summary>
    ''' Offsets are zero-based Substring indexes, and each equals the previous offset plus its
    ''' length (30 + 25 = 55, 55 + 10 = 65, on up to 143 + 4 = 147), so the fields sit back to back;
    ''' the constants are independent, so changing one length means moving every later offset by
    ''' hand.
    ''' </summary>
    Private Const OFFSET_POLNO = 30                         'Policy number                         Natural here
    Private Const LEN_POLNO = 25
    Private Const OFFSET_BILLNO = 55                        'Billing Account #
    Private Const LEN_BILLNO = 10
    Private Const OFFSET_COCD = 65                          'Company Code
    Private Const LEN_COCD = 6
    Private Const OFFSET_LOBCD = 71                         'LOB Code
    Private Const LEN_LOBCD = 5
    Private Const OFFSET_LOBSC = 76                         'LOB Sub Code
    Private Const LEN_LOBSC = 4
    Private Const OFFSET_EFFDT = 80                         'Effective Date
    Private Const LEN_EFFDT = 6
    Private Const OFFSET_EXPDT = 86                         'Expiration Date
    Private Const LEN_EXPDT = 6
    Private Const OFFSET_PRDSC = 92                         'Producer SubCode
    Private Const LEN_PRDSC = 8
    Private Const OFFSET_OPIDT = 100                        'Original policy incept date
    Private Const LEN_OPIDT = 8
    Private Const OFFSET_RTERM = 108                        'Term
    Private Const LEN_RTERM = 3
    Private Const OFFSET_FPREM = 111                        '  first policy premium
    Private Const LEN_FPREM = 12
    Private Const OFFSET_CPREM = 123                        'Current Term Amount
    Private Const LEN_CPREM = 12
    Private Const OFFSET_OTINS = 135                        'Other Code
    Private Const LEN_OTINS = 1
    Private Const OFFSET_SGNBY = 136                        'Signed By Code
    Private Const LEN_SGNBY = 1
    Private Const OFFSET_STERM = 137                        'Short Term Premium Method Code
    Private Const LEN_STERM = 1
    Private Const OFFSET_BLMCD = 138                        'Billing Method Code
    Private Const LEN_BLMCD = 1
    Private Const OFFSET_PAYOR = 139                        'Payor Code
    Private Const LEN_PAYOR = 2
    Private Const OFFSET_NWIND = 141                        'New Account Indicator
    Private Const LEN_NWIND = 1
    Private Const OFFSET_LNGCD = 142                        'Language Code
    Private Const LEN_LNGCD = 1
    Private Const OFFSET_COPRD = 143                        'Composite Product Code
    Private Const LEN_COPRD = 4

    ''' <summary>
    ''' Fields start as Nothing and receive untrimmed text only from ParseString, so an object built
    ''' with no data holds no values.
    ''' </summary>
    Private msPolNo As String
    Private msBillingNo As String
    Private msCompanyCode As String
    Private msLOBCode As String
    Private msLOBSubCode As String
    Private msEffDate As String
    Private msExpDate As String
    Private msProducerSubCode As String
    Private msOrigPolInceptDate As String
    Private msRenewalTerm As String
    Private msCurrentTermAmt As String
    Private msNetChangeAmt As String
    Private msOtherCode As String
    Private msShortTermPremMethCode As String
    Private msSignedByCode As String
    Private msBillingMethodCode As String
    Private msPayorCode As String
    Private msNewAcctind As String                          'NEW - NEW Account Indicator
    Private msLangCode As String                            'NEW - Langugage Code
    Private msCompProdCode As String                        'NEW - Composite Product Code


    '--------------------------------------------------------------------------------------------
    Public Function GetXML() As String Implements IACORDType.GetXML
        Return ""
    End Function

    '--------------------------------------------------------------------------------------------
    Public Function TypeName() As String Implements IACORDType.TypeName
        Return "5BPI"
    End Function

    '--------------------------------------------------------------------------------------------
    Public Function ParseString(ByVal sData As String) As Boolean Implements IACORDType.ParseString
        ' Substring throws when offset plus length passes the end of sData, and the catch maps
        ' that to False. The last read ends at 138 + 1 = 139, so a 138-character record gets
        ' through the code at 137 and fails on the one at 138. Fields assigned before the failing
        ' read keep their new values.
        Try
            msPolNo = sData.Substring(OFFSET_POLNO, LEN_POLNO)
            msBillingNo = sData.Substring(OFFSET_BILLNO, LEN_BILLNO)
            msCompanyCode = sData.Substring(OFFSET_COCD, LEN_COCD)

            msLOBCode = sData.Substring(OFFSET_LOBCD, LEN_LOBCD)
            msLOBSubCode = sData.Substring(OFFSET_LOBSC, LEN_LOBSC)
            msEffDate = sData.Substring(OFFSET_EFFDT, LEN_EFFDT)
            msExpDate = sData.Substring(OFFSET_EXPDT, LEN_EXPDT)
            msProducerSubCode = sData.Substring(OFFSET_PRDSC, LEN_PRDSC)
            msOrigPolInceptDate = sData.Substring(OFFSET_OPIDT, LEN_OPIDT)
            msRenewalTerm = sData.Substring(OFFSET_RTERM, LEN_RTERM)
            ' This field takes the 12 characters at 111 and the next one takes the 12 at 123; the
            ' offsets used decide the content, not the field names.
            msCurrentTermAmt = sData.Substring(OFFSET_FPREM, LEN_FPREM)
            msNetChangeAmt = sData.Substring(OFFSET_CPREM, LEN_CPREM)                       'added for PINF61
            msOtherCode = sData.Substring(OFFSET_OTINS, LEN_OTINS)
            msShortTermPremMethCode = sData.Substring(OFFSET_STERM, LEN_STERM)
            msBillingMethodCode = sData.Substring(OFFSET_BLMCD, LEN_BLMCD)
        Catch ex As Exception
            Return (False)
        End Try

        Return (True)
    End Function

    ''' <summary>
    ''' An empty sData, the default, skips parsing and leaves every field Nothing; any other string
    ''' is parsed at once, and a False result becomes an exception naming the record type.
    ''' </summary>
    Public Sub New(Optional ByVal sData As String = "")
        If sData.Length > 0 Then
            If Not ParseString(sData) Then
                Throw New Exception("Parsing of 5BPI data failed")
            End If
        End If
    End Sub

End Class
