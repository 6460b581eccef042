''' <summary>
''' Holds three values cut from a fixed-width 5BIS record, lets callers read or replace them through
''' properties, and renders them as one XML element. ParseString trims each value, and GetXML
''' escapes the values so they stay valid attribute text.
''' </summary>
Public Class CAcord5BIS
    Implements IACORDType

    Private Const OFFSET_NAME = 31
    Private Const LEN_NAME = 60

    Private Const OFFSET_CID = 90
    Private Const LEN_CID = 30

    Private Const OFFSET_AID = 120
    Private Const LEN_AID = 30

    Private msInsuredName As String
    Private msCompanyID As String
    Private msAgencyID As String

    Public Property InsuredName() As String
        Get
            Return msInsuredName
        End Get
        Set(ByVal Value As String)
            msInsuredName = Value
        End Set
    End Property

    Public Property CompanyID() As String
        Get
            Return msCompanyID
        End Get
        Set(ByVal Value As String)
            msCompanyID = Value
        End Set
    End Property

    Public Property AgencyID() As String
        Get
            Return msAgencyID
        End Get
        Set(ByVal Value As String)
            msAgencyID = Value
        End Set
    End Property

    Public Function ParseString(ByVal sData As String) As Boolean Implements IACORDType.ParseString
        ' The last read ends at 120 + 30 = 150, so a shorter record returns False. Trim removes
        ' both leading and trailing whitespace, so an all-blank column becomes an empty string.
        Try
            msInsuredName = sData.Substring(OFFSET_NAME, LEN_NAME).Trim
            msCompanyID = sData.Substring(OFFSET_CID, 30).Trim
            msAgencyID = sData.Substring(OFFSET_AID, 30).Trim
        Catch ex As Exception
            Return (False)
        End Try

        Return True
    End Function

    Public Sub New(Optional ByVal sData As String = "")
        If sData.Length > 0 Then
            If Not ParseString(sData) Then
                Throw New Exception("Parsing of 5BIS data failed.")
            End If
        End If
    End Sub

    Public Function TypeName() As String Implements IACORDType.TypeName
        Return "5BIS"
    End Function

    ''' <summary>
    ''' SecurityElement.Escape replaces &lt;, &gt;, &amp;, quote and apostrophe with XML entities,
    ''' so an insured name of A &amp; B is written as InsuredName="A &amp;amp; B".
    ''' </summary>
    Public Function GetXML() As String Implements IACORDType.GetXML
        Return String.Format("<ACORDType type=""5BIS"" InsuredName=""{0}"" CompanyID=""{1}"" AgencyID=""{2}"" />", System.Security.SecurityElement.Escape(msInsuredName), System.Security.SecurityElement.Escape(msCompanyID), System.Security.SecurityElement.Escape(msAgencyID))
    End Function
End Class
