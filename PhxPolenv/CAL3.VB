Option Explicit On

Imports PhxLibS.CAgency
Imports System.Text

Public Class CAL3

    Const CLASS_NAME As String = "PhxPolEnv.CAL3"

    Private mclsAgency As PhxLibS.CAgency
    Private miEmployeeID As Integer
    '********************************************************************************
    '*
    '* Description: Constructor
    '*
    '********************************************************************************
    Public Sub New(ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeID As Integer)
        mclsAgency = clsAgency
        miEmployeeID = iEmployeeID
    End Sub

    Public Function GetAL3(ByVal iPolicyID As Integer, ByVal sTransactionFunction As String) As String
        Dim sSQL As String
        Dim rsPolicy As ADODB.Recordset
        Dim iTrackingID As Integer
        Dim byDoc As Byte()
        Dim sAL3BG, sAL3Header, sAL3Footer As String
        Dim clsPolicyDocuments As CPolicyDocuments


        sSQL = "SELECT PolTrackingId FROM Policy WHERE PolicyId = " & iPolicyID

        rsPolicy = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
        iTrackingID = CInt(rsPolicy.Fields("PolTrackingId").Value)

        sAL3Header = Me.GetAL3Header(iPolicyID, sTransactionFunction)

        clsPolicyDocuments = New CPolicyDocuments(mclsAgency, miEmployeeID)
        byDoc = clsPolicyDocuments.GetAL3(iTrackingID)
        sAL3BG = System.Text.Encoding.ASCII.GetString(byDoc)

        sAL3Footer = Me.GetAL3Footer(iPolicyID, sAL3BG)

        GetAL3 = sAL3Header & sAL3BG & sAL3Footer

    End Function

    Public Function GetPartialAL3(ByVal iPolicyID As Integer, ByVal sTransactionFunction As String) As String
        Dim sSQL As String
        Dim rsPolicy As ADODB.Recordset
        Dim iTrackingID As Integer
        Dim byDoc As Byte()
        Dim sAL3BG, sAL3Header, sAL3Footer As String
        Dim clsPolicyDocuments As CPolicyDocuments


        sSQL = "SELECT PolTrackingId FROM Policy WHERE PolicyId = " & iPolicyID

        rsPolicy = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
        iTrackingID = CInt(rsPolicy.Fields("PolTrackingId").Value)

        sAL3Header = Me.GetAL3Header(iPolicyID, sTransactionFunction)

        clsPolicyDocuments = New CPolicyDocuments(mclsAgency, miEmployeeID)
        byDoc = clsPolicyDocuments.GetPartialAL3(iTrackingID)
        sAL3BG = System.Text.Encoding.ASCII.GetString(byDoc)

        sAL3Footer = Me.GetAL3Footer(iPolicyID, sAL3BG)

        GetPartialAL3 = sAL3Header & sAL3BG & sAL3Footer

    End Function


    '********************************************************************************
    '*
    '* Description: This function calls the stored procedures and populates the file
    '*
    '********************************************************************************
    Public Function GetAL3Header(ByVal iPolicyID As Integer, ByVal sTransactionFunction As String) As String
        Dim sAL3Header1, sAL3Header2 As String
        sAL3Header1 = ""
        sAL3Header2 = ""

        sAL3Header1 = sAL3Header1 & (Mid(("1MHG" & Strings.Format(176, "000") & "   " & Me.GetAL3Group(iPolicyID, "1MHG") & Space(176)), 1, 176)) & vbNewLine
        sAL3Header2 = sAL3Header2 & (Mid(("2TRG" & Strings.Format(212, "000") & "   " & Me.GetAL3Group(iPolicyID, "2TRG") & Space(212)), 1, 212))
        sAL3Header2 = (Mid(sAL3Header2, 1, 30) & (Mid((sTransactionFunction & "   "), 1, 3)) & (Mid(sAL3Header2, 34, 134)) & (Mid((sTransactionFunction & "   "), 1, 3)) & Mid(sAL3Header2, 171) & vbNewLine)
        sAL3Header1 = sAL3Header1 & (sAL3Header2)
        sAL3Header1 = sAL3Header1 & Get2TCG(iPolicyID) & vbNewLine
        sAL3Header1 = sAL3Header1 & (Mid(("2TAG" & Strings.Format(212, "000") & "   " & Me.GetAL3Group(iPolicyID, "2TAG") & Space(212)), 1, 212)) & vbNewLine
        sAL3Header1 = sAL3Header1 & (Mid(("2ACI" & Strings.Format(200, "000") & "   " & Me.GetAL3Group(iPolicyID, "2ACI") & Space(200)), 1, 200)) & vbNewLine

        GetAL3Header = sAL3Header1

    End Function


    Protected Function GetAL3Group(ByVal iPolicyID As Integer, ByVal sGroupName As String) As String

        Dim sSQL As String
        Dim prstrArray(0) As ADODB.Parameter
        Dim rsData As ADODB.Recordset

        sSQL = "sPOL_Get" & Trim(sGroupName)

        prstrArray(0) = PhxPolenv.CPolicyUtility.CreateADOParameter("@PolicyID", ADODB.DataTypeEnum.adInteger, 4, iPolicyID)

        Try
            rsData = mclsAgency.DatabaseProxy.OpenADOSproc(sSQL, prstrArray, True)

            If sGroupName = "1MHG" Then
                Dim myAssembly As System.Reflection.Assembly
                Dim myAttribute As System.Reflection.AssemblyDescriptionAttribute

                myAssembly = System.Reflection.Assembly.GetExecutingAssembly

                myAttribute = CType(System.Attribute.GetCustomAttribute(myAssembly, GetType(System.Reflection.AssemblyDescriptionAttribute)), System.Reflection.AssemblyDescriptionAttribute)

                rsData.Fields("1MHG06").Value = myAttribute.Description.ToString.Substring(0, 4)

            End If
        Catch ex As Exception
            Throw New Exception("PhxPolEnv.CAL3.GetAL3Group: Unable to generate " & sGroupName & " for policy '" & iPolicyID & "'" & vbNewLine & ex.ToString, ex)
        End Try

        'Return the value from the stored procedure
        GetAL3Group = GetString(rsData)

    End Function


    Protected Function Get2TCG(ByVal iPolicyID As Integer) As String

        Get2TCG = Mid(("2TCG" & Strings.Format(135, "000") & "   " & "1104091070920403023032030" & Space(135)), 1, 135)

    End Function

    Private Function GetString(ByVal rsData As ADODB.Recordset) As String

        Dim lIndex As Integer
        Dim strRecord As String = ""

        Try

            If Not (rsData Is Nothing) Then


                rsData.MoveFirst()


                For lIndex = 0 To rsData.Fields.Count - 1


                    strRecord = strRecord & rsData.Fields(lIndex).Value

                Next lIndex


            End If

        Catch ex As Exception

        End Try


        Return strRecord

    End Function


    Public Function GetAL3Footer(ByVal iPolicyID As Integer, ByVal sAL3 As String) As String
        Dim sSQL As String
        Dim prstrArray(0) As ADODB.Parameter
        Dim rsData As ADODB.Recordset
        Dim sLine As String
        Dim MyArr() As String

        sSQL = "sPOL_Get3MTG"

        prstrArray(0) = PhxPolenv.CPolicyUtility.CreateADOParameter("@PolicyID", ADODB.DataTypeEnum.adInteger, 4, iPolicyID)

        Try
            rsData = mclsAgency.DatabaseProxy.OpenADOSproc(sSQL, prstrArray, False)
        Catch ex As Exception
            Throw New Exception("PhxPolEnv.CAL3.Get3MTG: Unable to generate 3MTG for policy '" & iPolicyID & "'" & vbNewLine & ex.ToString, ex)
        End Try

        sLine = ("3MTG" & Strings.Format(240, "000") & "   ")

        Try
            If Not (rsData Is Nothing) Then
                rsData.MoveFirst()
                'Page Count
                If rsData.Fields("3MTG01").Value = 0 Then
                    MyArr = sAL3.Split(vbCrLf)
                    sLine = (sLine & (Mid((Strings.Format(UBound(MyArr, 1), "00000000") & Space(8)), 1, 8)))
                ElseIf rsData.Fields("3MTG01").Value = 1 Then
                    sLine = (sLine & (Mid((Strings.Format(sAL3.Length, "00000000") & Space(8)), 1, 8)))
                End If
            End If

            sLine = sLine & rsData.Fields("3MTG02").Value
            sLine = sLine & rsData.Fields("3MTG03").Value
            sLine = sLine & rsData.Fields("3MTG04").Value
        Catch ex As Exception

        End Try

        sLine = (Mid((sLine + Space(240)), 1, 240)) & vbNewLine
        GetAL3Footer = sLine

    End Function

End Class
