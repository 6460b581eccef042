Imports ADODB
Imports GalbeNia
Imports ZENNEZO
Imports TalleVo
Imports MelviVan
Imports PhxLibS
Imports PHXPolicyCfg

''' <summary>
''' Gets the full AL3, partial AL3 and compare documents of one policy version from the document
''' store. Any document that is missing is created and stored. A stored document belongs to a
''' version when its VersionRefID equals iPolTrackingID.
''' </summary>
Public Class CPolicyDocuments

   Private mclsAgency As CAgency
   Private miEmployeeID As Integer

   Public Sub New(ByVal clsAgency As CAgency, ByVal iEmployeeID As Integer)
      mclsAgency = clsAgency
      miEmployeeID = iEmployeeID
   End Sub

   Public Function GetAL3(ByVal iPolTrackingID As Integer) As Byte()
      ' Returns a byte array containing the binary content of the full image AL3 for the specified policy.
      ' This will retrieve the document from Spiders Web if it has already been generated and stored there.
      ' If the stored copy cannot be retrieved for any reason, it will be created and stored in Spiders
      ' Web at that time.
      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)
      Dim rsHdr As Recordset = clsPolicy.GetPolicyHeader(0, 0, iPolTrackingID)
      Dim clsDoc As CTFDocument = GetPolicyVersionDocument(iPolTrackingID, rsHdr, PhxLibS.CTFileSystem.enumTFObjectTypes.PolicyAl3)
      ' A missing document and an empty stored document are treated the same way: both cause the
      ' AL3 to be recreated and stored again.
      If clsDoc Is Nothing Then
         Return CreateAL3(iPolTrackingID, rsHdr)
      ElseIf clsDoc.Contents Is Nothing Then
         Return CreateAL3(iPolTrackingID, rsHdr)
      ElseIf clsDoc.Contents.Length = 0 Then
         Return CreateAL3(iPolTrackingID, rsHdr)
      Else
         Dim byta() As Byte = clsDoc.Contents
         If byta Is Nothing Then
            Return CreateAL3(iPolTrackingID, rsHdr)
         Else
            Return byta
         End If
      End If
   End Function

   Public Function GetPartialAL3(ByVal iPolTrackingID As Integer) As Byte()
      ' Returns a byte array containing the binary content of the delta from prior policy change (partial image AL3) 
      ' file for the specified policy. This will retrieve the document from Spiders
      ' Web if it has already been generated and stored there. If the stored copy cannot be retrieved for any
      ' reason, it will be created and stored in Spiders Web at that time.
      Dim bNotPartialImage As Boolean = False
      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)
      Dim rsHdr As Recordset = clsPolicy.GetPolicyHeader(0, 0, iPolTrackingID)
      Dim iPriorPolTrackingID As Integer

      ' Partial images apply only to companies flagged by NAIC id. Other companies get the full
      ' AL3.
      If Not CompanyRequiresPartialImage(iPolTrackingID, rsHdr) Then
         bNotPartialImage = True
      Else
         ' -1 means no such version.
         iPriorPolTrackingID = clsPolicy.GetPolicyPriorDayVersion(iPolTrackingID)
         If iPriorPolTrackingID = -1 Then
            ' No prior document exists on the same day as original policy. We grab the most recent as a fall back
            ' in case a change was made prior to the original and then rolled back to the original version. We need
            ' to compare changes to whatever was used before the original.
            iPriorPolTrackingID = clsPolicy.GetPolicyPriorVersion(iPolTrackingID)
            ' If there is no prior version, partial and full are the same so just get the full image
            ' document and return it. It's no less efficient to call the function again.
            If iPriorPolTrackingID = -1 Then
               bNotPartialImage = True
            End If
         End If
      End If

      ' When no partial image applies, the full AL3 is returned and no partial document is stored.
      If bNotPartialImage Then
         Return GetAL3(iPolTrackingID)
      End If

      Dim clsDoc As CTFDocument = GetPolicyVersionDocument(iPolTrackingID, rsHdr, PhxLibS.CTFileSystem.enumTFObjectTypes.PolicyPartialAL3)
      If Not clsDoc Is Nothing AndAlso clsDoc.Contents IsNot Nothing AndAlso clsDoc.Contents.Length > 0 Then
         Return clsDoc.Contents
      Else
         ' iPriorPolTrackingID is the prior version from the same day, or the most recent prior
         ' version as a fallback.
         Return CreatePartialImageAL3(iPolTrackingID, iPriorPolTrackingID, rsHdr)
      End If

   End Function

   Public Function GetCompare(ByVal iPolTrackingID As Integer, Optional ByVal bPlainText As Boolean = False) As Byte()

      ' Returns a byte array containing the binary content of the policy compare document for the specified policy.
      ' This will retrieve the document from Spiders Web if it has already been generated and stored there. If the
      ' stored copy cannot be retrieved for any reason, it will be created and stored in Spiders Web at that time.

      Dim byta() As Byte
      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)
      Dim rsHdr As Recordset = clsPolicy.GetPolicyHeader(0, 0, iPolTrackingID)
      Dim iPriorPolTrackingID As Integer

      ' There is no compare to do if there is no prior policy. We don't attempt to store a compare document in
      ' Spiders Web in this case. We just return a null byte array and the calling program interprets that as
      ' no compare available.

      iPriorPolTrackingID = clsPolicy.GetPolicyPriorVersion(iPolTrackingID)
      ' Returns Nothing and stores nothing when the policy has no prior version.
      If iPriorPolTrackingID = -1 Then Return Nothing

      ' Get the compare document from Spiders Web if it's already there.
      Dim clsDoc As CTFDocument = GetPolicyVersionDocument(iPolTrackingID, rsHdr, PhxLibS.CTFileSystem.enumTFObjectTypes.PolicyChangesText)
      If Not clsDoc Is Nothing AndAlso clsDoc.Contents IsNot Nothing AndAlso clsDoc.Contents.Length > 0 Then
         byta = clsDoc.Contents
      Else
         ' Could not retrieve compare document from Spiders Web, so create it and store it there.
         byta = CreateCompare(iPolTrackingID, iPriorPolTrackingID, rsHdr)
      End If

      ' If requested, convert the compare results to plain text (or text with no formatting tags).
      If bPlainText Then
         ' The stored bytes are ASCII, so ASCII decoding returns the same text. Non-ASCII
         ' characters were already turned into '?' when the document was stored.
         Dim sText = System.Text.Encoding.ASCII.GetString(byta)
         sText = CPolicyCompare.ConvertToPlainText(sText)
         byta = System.Text.Encoding.ASCII.GetBytes(sText)
      End If

      Return byta
   End Function

   Private Function AttachAL3(ByVal iPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset, ByVal sContents As String) As Byte()
      ' Attempt to save the AL3 file in Spiders Web and return its contents.

      Dim iClient As Integer = rsPolicyHeader.Fields("Client_ProfileID").Value
      Dim iPolicyID As Integer = rsPolicyHeader.Fields("PolicyID").Value
      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)
      ' ASCII encoding stores any non-ASCII character in the AL3 as '?'.
      Dim byta() As Byte = System.Text.Encoding.ASCII.GetBytes(sContents)
      clsPolicy.SavePolicyDocument(iPolicyID, iPolTrackingID, iClient, miEmployeeID, "Full_Image_AL3_{0}.al3", "al3", "Full Image AL3", PhxLibS.CTFileSystem.enumTFObjectTypes.PolicyAl3, byta)
      Return byta
   End Function

   Private Sub AttachAcordApp(ByVal iPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset, ByVal bytaContents As Byte())
      ' Attempt to save the Acord App file in Spiders Web. Throws an exception on failure.
      AttachDocument(iPolTrackingID, rsPolicyHeader, bytaContents, "Policy_App_{0}.pdf", "pdf", "ACORD Application", CTFileSystem.enumTFObjectTypes.PolicyAppPDF)
   End Sub

   Private Function AttachCompare(ByVal iPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset, ByVal sContents As String) As Byte()
      ' Attempt to save the compare file in Spiders Web and return its contents.

      Dim byta() As Byte = System.Text.Encoding.ASCII.GetBytes(sContents)
      AttachDocument(iPolTrackingID, rsPolicyHeader, byta, "Compare_Result_{0}.txt", "txt", "Policy Compare Result", CTFileSystem.enumTFObjectTypes.PolicyChangesText)
      Return byta
   End Function

   ''' <summary>
   ''' Client_ProfileID and PolicyID from the header are the same keys the document lookups search
   ''' on.
   ''' </summary>
   Private Sub AttachDocument(ByVal iPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset, ByVal bytaContents As Byte(), ByVal sFilenameTemplate As String, ByVal sExtension As String, ByVal sDescription As String, ByVal eDocumentType As CTFileSystem.enumTFObjectTypes)
      Dim iClient As Integer = rsPolicyHeader.Fields("Client_ProfileID").Value
      Dim iPolicyID As Integer = rsPolicyHeader.Fields("PolicyID").Value
      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)
      clsPolicy.SavePolicyDocument(iPolicyID, iPolTrackingID, iClient, miEmployeeID, sFilenameTemplate, sExtension, sDescription, eDocumentType, bytaContents)
   End Sub

   Private Function AttachPartialAL3(ByVal iPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset, ByVal sContents As String) As Byte()
      ' Attempt to save the partial AL3 file in Spiders Web and return its contents.

      Dim byta() As Byte = System.Text.Encoding.ASCII.GetBytes(sContents)
      AttachDocument(iPolTrackingID, rsPolicyHeader, byta, "Partial_Image_AL3_{0}.al3", "al3", "Partial Image AL3", CTFileSystem.enumTFObjectTypes.PolicyPartialAL3)
      Return byta
   End Function

   Private Function CompanyRequiresPartialImage(ByVal iPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset) As Boolean
      ' Return flag indicating if the specified company should have a partial image policy document.
      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)
      Dim iCoID As Integer = rsPolicyHeader.Fields("CompanyNAICID").Value
      Return clsPolicy.CompanyRequiresPartialImage(iCoID)
   End Function

   ''' <summary>
   ''' This stored AL3 keeps its CRLFs, unlike the temp copy in StoreTempAL3.
   ''' </summary>
   Private Function CreateAL3(ByVal iPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset) As Byte()
      'Function to create an AL3 file from an XSET object.

      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)
      Dim clsXSet As CXSet = clsPolicy.FetchPolicyXSET(iPolTrackingID)

      Dim clsConversion As New CConversion
      Dim clsXSETToAL3 As IXSetToAL3Converter = New CMain
      Dim sAL3 As String
      Dim byta() As Byte

      sAL3 = clsConversion.ConvertXSetToAL3(clsXSETToAL3, _
                                            clsXSet, _
                                            mclsAgency.PolicyConfig.getPolConfig, _
                                            mclsAgency, "")

      byta = AttachAL3(iPolTrackingID, rsPolicyHeader, sAL3)
      Return byta

   End Function

   ''' <summary>
   ''' One compare run produces both the compare text and the partial AL3. The partial is stored as
   ''' well when the company needs one, none exists and the prior version matches the one a partial
   ''' would be compared against, which saves a second run later.
   ''' </summary>
   Private Function CreateCompare(ByVal iPolTrackingID As Integer, ByVal iPriorPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset) As Byte()

      Dim sCompareFile As String = Nothing
      Dim sPartialFile As String = Nothing

      Dim clsCompare As New CPolicyCompare(mclsAgency)
      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)

      Dim clsXSet As CXSet = clsPolicy.FetchPolicyXSET(iPolTrackingID)
      ' The prior version is the original and the current version is the new one; swapping them
      ' reverses the reported changes.
      Dim clsOriginalXSet As CXSet = clsPolicy.FetchPolicyXSET(iPriorPolTrackingID)

      clsCompare.Compare(clsOriginalXSet, clsXSet, sCompareFile, sPartialFile, False)

      Dim byta() As Byte = AttachCompare(iPolTrackingID, rsPolicyHeader, sCompareFile)

      If CompanyRequiresPartialImage(iPolTrackingID, rsPolicyHeader) Then
         Dim iPriorDayPolTrackingID As Integer = clsPolicy.GetPolicyPriorDayVersion(iPolTrackingID)
         If (iPriorDayPolTrackingID = -1 OrElse iPriorDayPolTrackingID = iPriorPolTrackingID) AndAlso _
            Not PolicyVersionDocumentExists(iPolTrackingID, CTFileSystem.enumTFObjectTypes.PolicyPartialAL3) Then
            AttachPartialAL3(iPolTrackingID, rsPolicyHeader, sPartialFile)
         End If
      End If

      Return byta

   End Function

   ''' <summary>
   ''' Same as CreateCompare with the roles reversed: returns the partial AL3 and stores the compare
   ''' text only if none is stored yet and the prior version is the most recent one, which a compare
   ''' is made against.
   ''' </summary>
   Private Function CreatePartialImageAL3(ByVal iPolTrackingID As Integer, ByVal iPriorPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset) As Byte()

      Dim sCompareFile As String = Nothing
      Dim sPartialFile As String = Nothing

      Dim clsCompare As New CPolicyCompare(mclsAgency)
      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)

      Dim clsXSet As CXSet = clsPolicy.FetchPolicyXSET(iPolTrackingID)
      Dim clsOriginalXSet As CXSet = clsPolicy.FetchPolicyXSET(iPriorPolTrackingID)

      clsCompare.Compare(clsOriginalXSet, clsXSet, sCompareFile, sPartialFile, False)

      Dim byta() As Byte = AttachPartialAL3(iPolTrackingID, rsPolicyHeader, sPartialFile)

      If clsPolicy.GetPolicyPriorVersion(iPolTrackingID) = iPriorPolTrackingID AndAlso _
         Not PolicyVersionDocumentExists(iPolTrackingID, CTFileSystem.enumTFObjectTypes.PolicyChangesText) Then
         AttachCompare(iPolTrackingID, rsPolicyHeader, sCompareFile)
      End If

      Return byta
   End Function

   ''' <summary>
   ''' Returns the first document of the given type whose VersionRefID matches, or Nothing if there
   ''' is none.
   ''' </summary>
   Private Function GetPolicyVersionDocument(ByVal iPolTrackingID As Integer, ByVal rsPolicyHeader As Recordset, ByVal eDocumentType As CTFileSystem.enumTFObjectTypes) As CTFDocument

      Dim iClient As Integer = rsPolicyHeader.Fields("Client_ProfileID").Value
      Dim iPolicyID As Integer = rsPolicyHeader.Fields("PolicyID").Value
      Dim clsSearches As New CTFSearches(mclsAgency)
      Dim clsDocuments As CTFDocuments = clsSearches.RefersTo(iClient, eDocumentType, iPolicyID)
      For Each kdvp As DictionaryEntry In clsDocuments
         Dim clsDoc As CTFDocument = kdvp.Value
         If clsDoc.VersionRefID = iPolTrackingID Then
            Return clsDoc
         End If
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' Uses the same search as GetPolicyVersionDocument, but loads its own policy header from
   ''' iPolTrackingID.
   ''' </summary>
   Private Function PolicyVersionDocumentExists(ByVal iPolTrackingID As Integer, ByVal eDocumentType As CTFileSystem.enumTFObjectTypes) As Boolean
      ' Return flag indicating if the specified policy version already has a specified type of policy
      ' document in Spiders Web.
      Dim clsPolicy As New CPolicy(mclsAgency, miEmployeeID)
      Dim rsHdr As Recordset = clsPolicy.GetPolicyHeader(0, 0, iPolTrackingID)
      Dim iClient As Integer = rsHdr.Fields("Client_ProfileID").Value
      Dim iPolicyID As Integer = rsHdr.Fields("PolicyID").Value
      Dim clsSearches As New CTFSearches(mclsAgency)
      Dim clsDocuments As CTFDocuments = clsSearches.RefersTo(iClient, eDocumentType, iPolicyID)
      For Each kdvp As DictionaryEntry In clsDocuments
         Dim clsDoc As CTFDocument = kdvp.Value
         If clsDoc.VersionRefID = iPolTrackingID Then
            Return True
         End If
      Next
      Return False
   End Function

End Class
