Imports System.Xml
Imports PhxPolenv

''' <summary>
''' AcordXMLImporter.exe, which 009 CPolicy.LaunchImportXMLFile runs from the server's folder: imports
''' the policy transactions of an ACORD XML file. Each element holding a policy row (PolicyInfo or
''' CommlPolicyInfo) is one policy: an XSet of its line (LOBCd) filled by the XML-to-XSet converter
''' (SISXMLXSETConv), which the policy engine imports as a policy from an external source
''' (CPolicy.ImportPolicyDebugFileAsXSet: matched to the policy on file and saved as its new
''' version) in the company (NAICCd) of the group. Each policy's outcome is written to the
''' communication history; the file is archived when all were imported, else moved to the error
''' folder.
'''   usage: AcordXMLImporter.exe -file "F" -agencyid N ... (CImportRun)
''' </summary>
Module Program

    Private mclsLog As New CLog(GetType(Program))

    Function Main(ByVal saArgs() As String) As Integer
        Return CImportRun.Main(saArgs, AddressOf Import)
    End Function

    Private Function Import(ByVal clsRun As CImportRun) As enumImportAL3PolicyFileResults
        Dim iImported, iErrors As Integer
        Dim bAborted As Boolean
        Dim clsConverter As IXMLConversion.IXMLConversion = New SISXMLXSETConv.CXml2Xset()
        Dim clsPolConfig As PHXPolicyCfg.CPolConfig = CType(clsRun.Agency.PolicyConfig.getPolConfig, PHXPolicyCfg.CPolConfig)

        clsRun.UpdateStatus("1|Verifying input file")
        Dim clsXml As New XmlDocument
        Try
            clsXml.Load(clsRun.File)
        Catch ex As XmlException
            LogActivity(clsRun, "", ex.Message, PhxLibS.enumPolicyActivityType.ipFail)
            Return clsRun.Finish(0, 0, False, "policies")
        End Try

        Dim clsPolicies As XmlNodeList = clsXml.SelectNodes("//*[PolicyInfo or CommlPolicyInfo]")
        For i As Integer = 0 To clsPolicies.Count - 1
            If clsRun.AbortRequests > 0 Then
                bAborted = True
                Exit For
            End If
            Dim elPolicy As XmlElement = CType(clsPolicies(i), XmlElement)
            Dim sPolicyNo As String = Text(elPolicy, "PolicyNo")
            clsRun.UpdateStatus("2|" & i & "|" & clsPolicies.Count & "|Processing policy #" & sPolicyNo)
            Try
                Dim clsPolicy As New CPolicy(clsRun.Agency, clsRun.EmployeeID)
                Dim clsXSet As TalleVo.CXSet = clsPolicy.CreateNewXSet(Text(elPolicy, "LOBCd"), Nothing)
                clsConverter.XmlToXSet(elPolicy, clsXSet)
                clsPolicy.ImportPolicyDebugFileAsXSet(CPolicyUtility.SerializeXSet(clsPolConfig, clsXSet), clsRun.GroupProfileID, clsRun.EntityID, _
                    Text(elPolicy, "NAICCd"))
                LogActivity(clsRun, sPolicyNo, "", PhxLibS.enumPolicyActivityType.ipSuccess)
                iImported += 1
            Catch ex As Exception
                mclsLog.LogError("Policy " & sPolicyNo & " of " & clsRun.File & " was not imported.", ex)
                LogActivity(clsRun, sPolicyNo, ex.Message, PhxLibS.enumPolicyActivityType.ipFail)
                iErrors += 1
            End Try
            clsRun.UpdateStatus("2|" & (i + 1) & "|" & clsPolicies.Count & "|Processed policy #" & sPolicyNo)
        Next
        Return clsRun.Finish(iImported, iErrors, bAborted, "policies")
    End Function

    ''' <summary>The text of the policy row's field (of PolicyInfo or CommlPolicyInfo), or "".</summary>
    Private Function Text(ByVal elPolicy As XmlElement, ByVal sField As String) As String
        Dim clsNode As XmlNode = elPolicy.SelectSingleNode("PolicyInfo/" & sField & " | CommlPolicyInfo/" & sField)
        Return If(clsNode Is Nothing, "", clsNode.InnerText.Trim())
    End Function

    Private Sub LogActivity(ByVal clsRun As CImportRun, ByVal sPolicyNo As String, ByVal sError As String, ByVal eType As PhxLibS.enumPolicyActivityType)
        clsRun.Agency.Activities.InsertPolicyActivity(clsRun.ParentActivityID, If(eType = PhxLibS.enumPolicyActivityType.ipSuccess, "A", ""), sPolicyNo, "", "", Nothing, 0, _
            Nothing, 0, 0, 0, sError, eType, clsRun.GroupProfileID, Path.GetFileName(clsRun.File))
    End Sub

End Module
