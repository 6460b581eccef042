''' <summary>
''' Cuts one fixed-width 2TAG record into two parallel groups of four untrimmed string fields, each
''' group being 30, 25, 6 and 40 characters wide. The first group starts at 10 and the second at
''' 111, and only the first three fields of the first group are required.
''' </summary>
Public Class CAcord2Tag
    Implements IACORDType

    Private Const OFFSET_IIDAM = 10
    Private Const LEN_IIDAM = 30
    Private Const OFFSET_POLNO = 40
    Private Const LEN_POLNO = 25
    Private Const OFFSET_WRTCO = 65
    Private Const LEN_WRTCO = 6
    Private Const OFFSET_GENRL = 71
    Private Const LEN_GENRL = 40
    Private Const OFFSET_IIDOV = 111
    Private Const LEN_IIDOV = 30
    Private Const OFFSET_POLNO2 = 141
    Private Const LEN_POLNO2 = 25
    Private Const OFFSET_WRTCO2 = 166
    Private Const LEN_WRTCO2 = 6
    Private Const OFFSET_GENRL2 = 172
    Private Const LEN_GENRL2 = 40
    Private msAmsInsId As String
    Private msAmsPolId As String
    Private msAmsWriteCoId As String
    Private msAmsGenData As String
    Private msOvsInsId As String
    Private msOvsPolId As String
    Private msOvsWriteCoId As String
    Private msOvsGenData As String


    Public Function TypeName() As String Implements IACORDType.TypeName
        Return "2TAG"
    End Function

    Public Function ParseString(ByVal sData As String) As Boolean Implements IACORDType.ParseString
        ' These three reads end at 65 + 6 = 71, so a record shorter than 71 characters returns
        ' False and the constructor throws.
        Try
            'AMSINS
            'AMSPOL 

            msAmsInsId = sData.Substring(OFFSET_IIDAM, LEN_IIDAM)
            msAmsPolId = sData.Substring(OFFSET_POLNO, LEN_POLNO)
            msAmsWriteCoId = sData.Substring(OFFSET_WRTCO, LEN_WRTCO)
        Catch ex As Exception
            Return (False)
        End Try

        ' The remaining reads are optional and run left to right, stopping at the first one past
        ' the end with True still returned; a 150-character record, for example, fills the 40
        ' characters at 71 and the 30 at 111, which end at 141, but not the 25 at 141, which need
        ' 166.
        Try
            msAmsGenData = sData.Substring(OFFSET_GENRL, LEN_GENRL)
            msOvsInsId = sData.Substring(OFFSET_IIDOV, LEN_IIDOV)
            msOvsPolId = sData.Substring(OFFSET_POLNO2, LEN_POLNO2)
            msOvsWriteCoId = sData.Substring(OFFSET_WRTCO2, LEN_WRTCO2)
            msOvsGenData = sData.Substring(OFFSET_GENRL2, LEN_GENRL2)
        Catch ex As Exception
            Return (True)
        End Try

        Return True
    End Function

    Public Sub New(Optional ByVal sData As String = "")
        If sData.Length > 0 Then
            If Not ParseString(sData) Then
                Throw New Exception("Parsing of 2TAG data failed")
            End If
        End If
    End Sub

    Public Function GetXML() As String Implements IACORDType.GetXML
        Return ""
    End Function
End Class
