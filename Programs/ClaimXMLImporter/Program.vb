Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Xml
Imports PhxPolenv

''' <summary>
''' ClaimXMLImporter.exe, which 009 CPolicy.LaunchImportXMLClaimFile runs from the server's folder:
''' imports the claims of an ACORD XML claim file. Each ClaimsOccurrence is one claim (the company's
''' number ItemIdInfo/InsurerId, LossDt, ClaimsReported/ReportedDt, IncidentDesc, ClaimStatusCd) of the
''' policy that the Policy beside it names (PolicyNumber, NAICCd): stored on the policy of the group's
''' company (sPOL_ImportClaim: the policy's claim of that number updated, else a new claim), and
''' written to the claims' communication history (CActivities.InsertClaimActivity), a claim of no
''' policy on file as a failure. The file is archived when all were imported, else moved to the error
''' folder.
'''   usage: ClaimXMLImporter.exe -file "F" -agencyid N ... (CImportRun)
''' </summary>
Module Program

    Private mclsLog As New CLog(GetType(Program))

    Function Main(ByVal saArgs() As String) As Integer
        Return CImportRun.Main(saArgs, AddressOf Import)
    End Function

    Private Function Import(ByVal clsRun As CImportRun) As enumImportAL3PolicyFileResults
        Dim iImported, iErrors As Integer
        Dim bAborted As Boolean

        clsRun.UpdateStatus("1|Verifying input file")
        Dim clsXml As New XmlDocument
        Try
            clsXml.Load(clsRun.File)
        Catch ex As XmlException
            LogActivity(clsRun, Nothing, "", "", 0, 0, ex.Message)
            Return clsRun.Finish(0, 0, False, "claims")
        End Try

        Dim clsClaims As XmlNodeList = clsXml.SelectNodes("//ClaimsOccurrence")
        For i As Integer = 0 To clsClaims.Count - 1
            If clsRun.AbortRequests > 0 Then
                bAborted = True
                Exit For
            End If
            Dim elClaim As XmlElement = CType(clsClaims(i), XmlElement)
            Dim sCoClaimCode As String = Text(elClaim, "ItemIdInfo/InsurerId")
            clsRun.UpdateStatus("2|" & i & "|" & clsClaims.Count & "|Processing claim #" & sCoClaimCode)
            Try
                Dim cmd As New SqlCommand("sPOL_ImportClaim")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@EntityID", clsRun.EntityID)
                cmd.Parameters.AddWithValue("@CompanyGroupProfileID", clsRun.GroupProfileID)
                cmd.Parameters.AddWithValue("@NAICCd", Text(elClaim, "../Policy/NAICCd"))
                cmd.Parameters.AddWithValue("@PolicyNo", Text(elClaim, "../Policy/PolicyNumber"))
                cmd.Parameters.AddWithValue("@CoClaimCode", sCoClaimCode)
                cmd.Parameters.AddWithValue("@LossDt", DateOf(elClaim, "LossDt"))
                cmd.Parameters.AddWithValue("@ReportDt", DateOf(elClaim, "ClaimsReported/ReportedDt"))
                cmd.Parameters.AddWithValue("@LossDesc", Text(elClaim, "IncidentDesc"))
                cmd.Parameters.AddWithValue("@Status", Text(elClaim, "ClaimStatusCd"))
                Using rdr As SqlDataReader = clsRun.Agency.DatabaseProxy.ExecuteReader(cmd)
                    If rdr.Read() Then
                        LogActivity(clsRun, elClaim, CStr(rdr("ClaimCode")), sCoClaimCode, CInt(rdr("CompanyNAICID")), CInt(rdr("PolTrackingID")), "")
                        iImported += 1
                    Else
                        LogActivity(clsRun, elClaim, "", sCoClaimCode, 0, 0, "No policy " & Text(elClaim, "../Policy/PolicyNumber") & " of the company is on file.")
                        iErrors += 1
                    End If
                End Using
            Catch ex As Exception
                mclsLog.LogError("Claim " & sCoClaimCode & " of " & clsRun.File & " was not imported.", ex)
                LogActivity(clsRun, elClaim, "", sCoClaimCode, 0, 0, ex.Message)
                iErrors += 1
            End Try
            clsRun.UpdateStatus("2|" & (i + 1) & "|" & clsClaims.Count & "|Processed claim #" & sCoClaimCode)
        Next
        Return clsRun.Finish(iImported, iErrors, bAborted, "claims")
    End Function

    ''' <summary>The text of the element at the path, or "".</summary>
    Private Function Text(ByVal elClaim As XmlElement, ByVal sPath As String) As String
        Dim clsNode As XmlNode = elClaim.SelectSingleNode(sPath)
        Return If(clsNode Is Nothing, "", clsNode.InnerText.Trim())
    End Function

    ''' <summary>The date at the path (ACORD's yyyy-MM-dd), or DBNull when there is none.</summary>
    Private Function DateOf(ByVal elClaim As XmlElement, ByVal sPath As String) As Object
        Dim sDate As String = Text(elClaim, sPath)
        If sDate = "" Then Return DBNull.Value
        Return Date.Parse(sDate, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The claim's line of the communication history: imported (no error) or failed.</summary>
    Private Sub LogActivity(ByVal clsRun As CImportRun, ByVal elClaim As XmlElement, ByVal sClaimCode As String, ByVal sCoClaimCode As String, _
            ByVal iCompanyNAICID As Integer, ByVal iPolTrackingID As Integer, ByVal sError As String)
        Dim dtLoss, dtReport As Date
        Dim sPolicyNo As String = ""
        If elClaim IsNot Nothing Then
            sPolicyNo = Text(elClaim, "../Policy/PolicyNumber")
            If Not IsDBNull(DateOf(elClaim, "LossDt")) Then dtLoss = CDate(DateOf(elClaim, "LossDt"))
            If Not IsDBNull(DateOf(elClaim, "ClaimsReported/ReportedDt")) Then dtReport = CDate(DateOf(elClaim, "ClaimsReported/ReportedDt"))
        End If
        clsRun.Agency.Activities.InsertClaimActivity(clsRun.ParentActivityID, sClaimCode, sCoClaimCode, sPolicyNo, "", dtLoss, dtReport, _
            If(iPolTrackingID > 0, 1, 0), iCompanyNAICID, iPolTrackingID, 0, sError, _
            If(sError = "", enumClaimActivityType.ipSuccess, enumClaimActivityType.ipFail), clsRun.GroupProfileID, Path.GetFileName(clsRun.File))
    End Sub

End Module
