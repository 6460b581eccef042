' Prints policy forms and ID cards from a serialized XSET plus a policy-header recordset, and can
' pack the printed pieces into one composite file. The private PrintPolicy deserializes the XSET,
' writes producer, insured and policy-status data into it, and resolves a controlling state. It
' then builds code and print-configuration recordsets for the LOB and calls
' SISPDFPrint.CPrint.PrintTFileXSET with an output path. The public PrintPolicy and PrintForm hand
' that same path to GenerateCompositePDF, which reads the '.manifest' beside it and writes a
' '.xepdf'. PrintFormToStream instead reads back a numbered output file, and all database and file
' work goes through the agency object given to the constructor.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.IO
Imports PhxLibS
Imports System.Collections.Specialized

''' <summary>
''' Holds only the agency and employee given at construction; each method builds its own recordsets,
''' readers and print objects, so no print state carries over from one call to the next.
''' </summary>
Public Class CPrintAcord

    Private Const CLASS_NAME As String = "CPrintAcord"

    ''' <summary>
    ''' Supplies the database proxy, agency directory, policy configuration and TFileSystem used
    ''' throughout; it is set once in the constructor.
    ''' </summary>
    Private mclsAgency As CAgency
    ''' <summary>
    ''' The printing employee, whose access-control list UpdateXSetProducer loads with
    ''' CPermission.GetACLs to decide between the name lookup and the branch address for the
    ''' producer rows.
    ''' </summary>
    Private miEmployeeId As Integer

    '---MODULE LEVEL VARIABLES
    'Used to determine if this Employee have admin rights
    Const ADMIN_ROLES As Long = -255

    ''' <summary>
    ''' Stores both values without checking them; a Nothing agency only surfaces when a print method
    ''' first dereferences it.
    ''' </summary>
    Public Sub New(ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer)
        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId
    End Sub
    ''' <summary>
    ''' Prints the policy as an application and returns, as ASCII bytes, only the file name (no
    ''' folder) of the composite '.xepdf' written under the agency's data folder. It returns an
    ''' empty array when printing left no manifest.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function PrintPolicy(ByVal bXSET As Byte(), ByVal rsPolicyHeader As ADODB.Recordset) As Byte()
        'NEED TO RETURN THE XEPDF filename
        Dim clsServerFile As New CServerFile(mclsAgency)
        Dim bPDF As Byte() = Nothing

        Try
            ' GetTempFileName creates an empty file in the system temp folder and only its name is
            ' reused, so 'tmp1A2B.tmp' becomes 'data\tmp1A2B.tmp' under the agency directory. That
            ' path is the base for every output and side file.
            Dim fileName As String = "data\" & Path.GetFileName(Path.GetTempFileName())
            Dim sPath As String = Path.Combine(mclsAgency.AgencyDirectory, fileName)

            ' An empty LOB makes the overload fall back to the XSET's own LOB. The agency path
            ' doubles as the output name given to the printer, which is why the same sPath goes to
            ' GenerateCompositePDF next.
            bPDF = Me.PrintPolicy(bXSET, "", Nothing, False, Nothing, "", "", bPDF, sPath, Nothing, rsPolicyHeader, enumPrintType.pptApplication, Nothing)


            ' Runs after printing on the identical path, because it reads sPath & '.manifest' and
            ' writes sPath & '.xepdf'.
            Dim XEPDFfilename As String = GenerateCompositePDF(sPath)

            ' With no manifest the name is an empty string, GetFileName keeps it empty, and the
            ' caller receives a zero-length array.
            Return System.Text.Encoding.ASCII.GetBytes(Path.GetFileName(XEPDFfilename))

        Catch ex As Exception
            ' The inner exception's full text, stack trace included, is folded into the message
            ' rather than attached as InnerException, so callers have to read the message to see
            ' the cause.
            Throw New Exception("PHXPolEnv.PrintPolicy  " & ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Packs the files listed in sFilePath &amp; '.manifest' into sFilePath &amp; '.xepdf' and
    ''' returns that path, or an empty string when no manifest exists. The output is 'XEPDF1', a
    ''' 4-byte index length, the index, then each file's bytes in index order. Manifest lines are
    ''' pipe-separated. Lines starting 'LOB' carry a document class in field 1. Other lines carry a
    ''' source path in field 1, a size in field 2 and a display name in field 3.
    ''' </summary>
    Private Function GenerateCompositePDF(ByVal sFilePath As String) As String
        Dim sReturn As String = String.Empty
        If File.Exists(sFilePath & ".manifest") Then
            Dim lstManifest As List(Of String) = File.ReadAllLines(sFilePath & ".manifest").ToList
            ' Whitespace-only lines are dropped first, so every index used below refers to this
            ' filtered list.
            lstManifest = lstManifest.Where(Function(m) m.Trim.Length <> 0).ToList

            ' Only counted: more than one LOB header is what enables the package block below. With
            ' zero or one header, every entry goes through the plain loop.
            Dim lstFiles As List(Of String) = lstManifest.Where(Function(m) m.StartsWith("LOB")).ToList
            ' VB array bounds are inclusive, so this buffer holds 8193 bytes; it is reused for
            ' every file copied.
            Dim bBuffer(8192) As Byte
            Dim bLOBList As New List(Of Byte)
            ' Running offset of each file's bytes, counted from the first content byte after the
            ' index. It carries over from the package block into the plain entries.
            Dim intFileOffset As Integer = 0
            Dim bLOB As Boolean = False
            ' Starts as CPKGE but is only written once a matching LOB header sets bLOB.
            Dim sDocClass As String = "CPKGE"
            Dim intStartOfLOB As Integer = 0
            Dim sValue As String
            Dim iFileSize As Integer
            Dim intStartIndex As Integer
            Dim intLastIndex As Integer

            If lstFiles.Count > 1 Then
                'need to put these at the beginning of the file
                'use first occurance of any document classifications we want
                For i As Integer = 0 To lstManifest.Count - 1
                    ' Every matching header overwrites sDocClass and intStartOfLOB, so when
                    ' several CPKGE, INMRC or BOP headers appear, the last one wins. Example:
                    ' headers at index 0 (AUTOB) and 3 (CPKGE) give intStartOfLOB = 3.
                    If lstManifest(i).StartsWith("LOB") Then
                        sValue = lstManifest(i).Split("|")(1)
                        If sValue = "CPKGE" Then
                            bLOB = True
                            sDocClass = "CPKGE"
                            intStartOfLOB = i
                        End If
                        If sValue = "INMRC" Then
                            bLOB = True
                            sDocClass = "INMRC"
                            intStartOfLOB = i
                        End If
                        If sValue = "BOP" Then
                            bLOB = True
                            sDocClass = "BOP"
                            intStartOfLOB = i
                        End If
                    End If
                Next

                If bLOB Then
                    'write in all the files we have compined here

                    'write the header
                    bLOBList.AddRange(System.Text.Encoding.ASCII.GetBytes(sDocClass.PadRight(10)))
                    ' Every line after the chosen header counts as a file, so the package block
                    ' has to end the manifest. With 6 lines and the header at index 3, iNumFiles
                    ' is 2.
                    Dim iNumFiles As Integer = lstManifest.Count - intStartOfLOB - 1
                    ' BitConverter writes the 4-byte integer in the machine's byte order; the same
                    ' holds for every offset and size written below.
                    bLOBList.AddRange(BitConverter.GetBytes(iNumFiles))
                    Dim iCounter As Integer = 0
                    For x As Integer = intStartOfLOB + 1 To lstManifest.Count - 1
                        ' Names are padded to 100 ASCII characters. PadRight never truncates, so a
                        ' longer name makes that record longer than the fixed width.
                        bLOBList.AddRange(System.Text.Encoding.ASCII.GetBytes(lstManifest(x).Split("|")(3).PadRight(100)))
                        bLOBList.AddRange(BitConverter.GetBytes(intFileOffset))
                        sValue = lstManifest(x).Split("|")(2)
                        ' The first package entry records its manifest size as is, and each later
                        ' one adds 2, which also moves the next offset. Example: sizes 100, 200
                        ' and 300 give (offset 0, size 100), (100, 202) and (302, 302), leaving
                        ' the offset at 604.
                        iFileSize = Integer.Parse(sValue) + iCounter
                        iCounter = 2
                        intFileOffset += iFileSize
                        bLOBList.AddRange(BitConverter.GetBytes(iFileSize))
                    Next
                    'Write the files to the header records.
                End If
            End If


            ' The plain pass covers the whole manifest, or only the lines before the package
            ' header when a package block was written, so no entry is indexed twice.
            intStartIndex = 0
            intLastIndex = lstManifest.Count - 1
            If bLOB Then
                intLastIndex = intStartOfLOB - 1
            End If
            'all the other stuff
            For i As Integer = 0 To intLastIndex
                ' A LOB header in the plain pass writes its class, then the number of non-header
                ' lines that follow it up to the next header or intLastIndex. Example: LOB, file,
                ' file, LOB, file gives counts 2 and 1.
                If lstManifest(i).StartsWith("LOB") Then
                    sDocClass = lstManifest(i).Split("|")(1)
                    bLOBList.AddRange(System.Text.Encoding.ASCII.GetBytes(sDocClass.PadRight(10)))
                    intStartIndex = 0
                    Dim ix As Integer = i + 1
                    Dim bCont As Boolean = (ix <= intLastIndex)
                    Do While bCont
                        If lstManifest(ix).StartsWith("LOB") Then 'not sure if this can happen but check anyway
                            bCont = False
                        Else
                            intStartIndex += 1
                            ix += 1
                            bCont = (ix <= intLastIndex)
                        End If
                    Loop
                    bLOBList.AddRange(BitConverter.GetBytes(intStartIndex))
                Else
                    ' Plain entries always record the manifest size plus 2. For example, a size of
                    ' 500 at offset 604 is stored as (604, 502) and advances the offset to 1106.
                    bLOBList.AddRange(System.Text.Encoding.ASCII.GetBytes(lstManifest(i).Split("|")(3).PadRight(100)))
                    bLOBList.AddRange(BitConverter.GetBytes(intFileOffset))
                    sValue = lstManifest(i).Split("|")(2)

                    iFileSize = Integer.Parse(sValue) + 2
                    intFileOffset += iFileSize
                    bLOBList.AddRange(BitConverter.GetBytes(iFileSize))
                    'Write the files to the header records.
                End If
            Next
            ' The length prefix counts only the index bytes, not the 6-byte 'XEPDF1' tag or
            ' itself. Inserting it first keeps the tag in front after the second insert.
            bLOBList.InsertRange(0, BitConverter.GetBytes(bLOBList.Count))
            bLOBList.InsertRange(0, System.Text.Encoding.ASCII.GetBytes("XEPDF1"))
            ' WriteAllBytes replaces any earlier '.xepdf' at this path. File contents are then
            ' appended in the order the index lists them: package files first, plain files after.
            File.WriteAllBytes(sFilePath & ".xepdf", bLOBList.ToArray)

            If bLOB Then
                For idx As Integer = intStartOfLOB + 1 To lstManifest.Count - 1
                    Dim sLine As String = lstManifest(idx)
                    Dim sFile As String = sLine.Split("|")(1)
                    ' Each file reopens the output in Append mode with no sharing. A missing
                    ' source path raises FileNotFoundException out of this method after the index
                    ' has already been written.
                    Using inputStream As Stream = File.OpenRead(sFile),
                    outputStream As Stream = New FileStream(sFilePath & ".xepdf", FileMode.Append, FileAccess.Write, FileShare.None)
                        Dim bytesRead As Integer = inputStream.Read(bBuffer, 0, bBuffer.Length)
                        Do While (bytesRead > 0)
                            outputStream.Write(bBuffer, 0, bytesRead)
                            bytesRead = inputStream.Read(bBuffer, 0, bBuffer.Length)
                        Loop
                    End Using
                Next
            End If
            For idx As Integer = 0 To intLastIndex
                ' LOB header lines are skipped here because they contribute only index records,
                ' not content.
                If Not lstManifest(idx).StartsWith("LOB") Then
                    Dim sLine As String = lstManifest(idx)
                    Dim sFile As String = sLine.Split("|")(1)
                    Using inputStream As Stream = File.OpenRead(sFile),
                    outputStream As Stream = New FileStream(sFilePath & ".xepdf", FileMode.Append, FileAccess.Write, FileShare.None)
                        Dim bytesRead As Integer = inputStream.Read(bBuffer, 0, bBuffer.Length)
                        Do While (bytesRead > 0)
                            outputStream.Write(bBuffer, 0, bytesRead)
                            bytesRead = inputStream.Read(bBuffer, 0, bBuffer.Length)
                        Loop
                    End Using
                End If
            Next


            ' Set before the numbered-file deletion, so the return value does not depend on
            ' whether those deletions succeed.
            sReturn = sFilePath & ".xepdf"
            'sniff out and delete all the .xxx files associated with the CBindingFactH component
            On Error Resume Next
            ' From here on, errors are ignored. The last extension of sFilePath is replaced by
            ' '.1', '.2' and so on, and each file is deleted until the first missing number. For
            ' example, 'data\tmp1A2B.tmp' yields 'data\tmp1A2B.1', then 'data\tmp1A2B.2'; with
            ' '.1', '.2' and '.4' present, '.4' is kept. The manifest and '.xepdf' are not
            ' touched.
            Dim iFileNo As Integer = 1
            Dim sFileName2 As String = sFilePath
            sFileName2 = Left(sFileName2, InStrRev(sFileName2, ".") - 1) & "." & CStr(iFileNo)
            Do Until Dir(sFileName2) = ""
                Kill(sFileName2)
                iFileNo = iFileNo + 1
                sFileName2 = Left(sFileName2, InStrRev(sFileName2, ".") - 1) & "." & CStr(iFileNo)
            Loop

        End If

        Return sReturn

    End Function

    ''' <summary>
    ''' Does the actual printing. It deserializes the XSET, fills producer, insured and status data
    ''' from the header, and resolves the controlling state and signature file. It then builds code
    ''' and print-config recordsets and prints once, once per package sub-LOB, or once per ID-card
    ''' state group, depending on sLOB. It returns Nothing when no print config exists for the state
    ''' and LOB; otherwise it returns the bytes of the last file name PrintTFileXSET reported.
    ''' sCompanyCode is overwritten from the header.
    ''' </summary>
    <CLSCompliant(False)> _
    Private Function PrintPolicy(ByVal bytaXSet As Byte(), ByVal sLOB As String, _
            ByVal sCompanyCode As String, ByVal bPrintCompanyUnique As Boolean, _
            ByVal sPDFTemplateName As String, ByVal sSignatureFile As String, _
            ByVal sFilenameToMerge As String, ByVal bDataToMerge As Byte(), ByVal sOutputPDFFilename As String, _
            ByVal sHeader As String, ByVal rsPolicyHeader As ADODB.Recordset, _
            Optional ByVal ePrintType As enumPrintType = enumPrintType.pptApplication, _
            Optional ByVal sParameters As String = Nothing) As Byte()

        'extended for multipolicy: adds ability to print multiple policies simultaneously as "a package"

        Dim bRet As Byte()
        'We need to grab all the data for the configuration

        Dim clsPolicyConfig As PHXPolicyCfg.CPolConfig
        Dim clsLOBInfo As JaltaVo.CLOBInfo
        Dim clsConfig As PHXPolicyCfg.CPolConfig 'CPolConfig 
        Dim clsSettings As PhxLibS.CAppSettings
        Dim bPrintEnterprise As Boolean
        Dim bGaragingLocation As Boolean
        Dim clsXSET As TalleVo.CXSet
        Dim clsXSETLeg As SISXSet.CXSet

        Dim clsVBARetVals As SISXVBA.Main
        Dim colVBARetVals As VBA.Collection
        Dim clsXDB As TalleVo.CXDB
        Dim entryRet As DictionaryEntry
        Dim rsAdditionalFormConfig As ADODB.Recordset
        Dim fldField As ADODB.Field
        Dim rsCodes As ADODB.Recordset
        Dim rsStates As ADODB.Recordset
        Dim rsPHXPrintConfig As ADODB.Recordset
        Dim sTempFileName As String
        Dim listPrintConfig As ListDictionary
        Dim util As New SISPDFPrint.CPrint
        Dim strFileName As String = ""
        Dim i As Integer = 0
        Dim x As Integer
        Dim sSQL As String

        Dim strValue As String
        Dim iControllingParty As Integer
        Dim iProducerAgencyID As Integer
        Dim iBranchID As Integer
        Dim iCompanyID As Integer
        Dim iSignatureProfileID As Integer
        Dim iProducerProfileID As Integer
        Dim strControllingState As String

        Dim actBranchID As Integer

        clsXDB = New TalleVo.CXDB

        clsConfig = mclsAgency.PolicyConfig.getPolConfig()

        ' The XDB is initialized with the node definitions from the agency's policy configuration
        ' before the bytes are turned into an XSET.
        clsXDB.Initialize(clsConfig.GetNodeDef)

        'Load the new XSET.
        clsXSET = clsXDB.BytesToXSet(bytaXSet)

        'need to set the header recordset in the XSET (policyheader)
        clsXSET.PolicyHeader = rsPolicyHeader

        Dim strLOB As String = ""

        '****************************************************

        'There are fields in the XSET(header) that are populated by getLOBsFromXSET
        'Populate the XSET header values needed

        'Set the LOBFilter property to be our policy's LOB.  This will cause the BankAcctForm
        'information in the XSET to be filtered so that only the LOB we are interested in
        'shows up in the XSET.


        If sLOB.Length = 0 Then
            ' Callers pass IDCD or CIDCD here to print ID cards; the public application path
            ' passes an empty string and so prints under the XSET's LOB.
            sLOB = clsXSET.LOB
        End If

        ' The filter follows the XSET's LOB, not sLOB, so ID-card runs still filter to the XSET's
        ' own LOB.
        clsXSET.LOBFilter = clsXSET.LOB

        ' An OTHRC base LOB overrides sLOB even when the caller asked for IDCD or CIDCD, which
        ' sends the run to the default print branch below.
        clsLOBInfo = JaltaVo.CLOBInfo.GetLOBInfo(mclsAgency.DatabaseProxy, clsXSET.LOB)
        If Not clsLOBInfo Is Nothing Then
            If clsLOBInfo.BaseLOBCd.ToUpper = "OTHRC" Then
                sLOB = "OTHRC"
            End If
        End If

        ' add both the producer writing the policy and the producer of record
        ' if user is logged on and printing, the writing producer would be the user
        ' if some other person is printing the application, the writing producer may be someone else

        sSQL = ":Producer:ProducerRoleCd='Producer':0,Producer:Nameinfo::1,Producer.NameInfo:Address::2,Producer.NameInfo:Communication:CommunicationTCd='Phone' and CommunicationuseCd='Business':2,Producer.NameInfo:Communication:CommunicationTCd='Fax':2,ProducerInfo.NameInfo:Communication:CommunicationTCd='Email':2,ProducerInfo.NameInfo:Communication:CommunicationTCd='Web':2"
        ' Entity_AgencyID is the entity passed to every UpdateXSetProducer call. Branch_AgencyID
        ' is only a starting value that the PrintEnterprise choice below always replaces.
        iProducerAgencyID = CInt(rsPolicyHeader.Fields("Entity_AgencyID").Value)
        iProducerProfileID = CInt(rsPolicyHeader.Fields("Branch_AgencyID").Value)
        ' CompanyNAICID drives the companynaic lookup for the Writing profile. The Company column
        ' gives the profile for the Company role and, later, the company code.
        iCompanyID = CInt(rsPolicyHeader.Fields("CompanyNAICID").Value)
        iControllingParty = CInt(rsPolicyHeader.Fields("Company").Value)
        iSignatureProfileID = 0
        iBranchID = 0
        actBranchID = CInt(rsPolicyHeader.Fields("ActBranchID").Value)
        ' Prod_EmployeeID is optional; a null or non-numeric value leaves iSignatureProfileID at
        ' 0, which skips the signature file.
        If IsNumeric(rsPolicyHeader.Fields("Prod_EmployeeID").Value) Then
            iSignatureProfileID = CInt(rsPolicyHeader.Fields("Prod_EmployeeID").Value)
        End If
        Dim sSQLPoint As String
        sSQLPoint = "select profileid from companynaic where companynaicid = " & CStr(iCompanyID)
        Try
            ' Any failure here, including a value CInt cannot convert, is rethrown with the
            ' original exception as InnerException.
            iBranchID = CInt(mclsAgency.DatabaseProxy.ExecuteScalar(sSQLPoint))
        Catch ex As Exception
            Throw New Exception("PHXPolEnv.PrintPolicy - Problem with ProfileID in Policy Header", ex)
        End Try


        clsSettings = New PhxLibS.CAppSettings

        clsSettings.Agency = mclsAgency
        ' PrintEnterprise chooses where the producer profile comes from below; UseGaragingLocation
        ' decides whether ID cards are grouped by vehicle state.
        bPrintEnterprise = clsSettings.FlagValue("Other\PrintEnterprise")
        bGaragingLocation = clsSettings.FlagValue("XForm\UseGaragingLocation")
        clsSettings = Nothing

        ' With PrintEnterprise off, the producer entity's own ProfileID is used; with it on, the
        ' value the Enterprise query returns is used.
        If Not bPrintEnterprise Then
            sSQLPoint = "SELECT ProfileID FROM dbo.Entity WHERE EntityID = " & CStr(iProducerAgencyID)
            iProducerProfileID = CInt(mclsAgency.DatabaseProxy.ExecuteScalar(sSQLPoint))
        Else
            sSQLPoint = "SELECT ProfileID FROM dbo.Enterprise"
            iProducerProfileID = CInt(mclsAgency.DatabaseProxy.ExecuteScalar(sSQLPoint))
        End If

        ' Relation strings handed to CreateXlink are comma-separated segments of parent, node,
        ' optional filter and level. The number given to SetXSetField lines up with a segment's
        ' 1-based position: 1 is Producer, 2 NameInfo, 3 Address, and 4 to 7 the phone, fax, email
        ' and web entries. This Producer call is the only one given a branch (ActBranchID).
        UpdateXSetProducer(sSQL, clsXSET, iProducerAgencyID, iProducerProfileID, actBranchID)

        sSQL = ":Producer:ProducerRoleCd='Contact':0,Producer:Nameinfo::1"

        ' Contact and CSR calls omit the branch, so it defaults to -1. UpdateXSetProducer resolves
        ' their profile from the ProdName or CSRName header columns on its name-only path.
        UpdateXSetProducer(sSQL, clsXSET, iProducerAgencyID, iProducerProfileID)

        sSQL = ":Producer:ProducerRoleCd='CSR':0,Producer:Nameinfo::1"

        UpdateXSetProducer(sSQL, clsXSET, iProducerAgencyID, iProducerProfileID)

        Dim producerLink As TalleVo.CXLink
        sSQL = ":Producer::0"
        Try
            ' A fresh link on the bare Producer node; role, contract number and sub-code all go
            ' into its first segment.
            producerLink = clsXSET.CreateXlink(sSQL)
            producerLink.SetXSetField("ProducerRoleCd", 1, "Producer")
            producerLink.SetXSetField("ContractNo", 1, rsPolicyHeader.Fields("ContractNo").Value + "")
            producerLink.SetXSetField("ProducerSubCd", 1, rsPolicyHeader.Fields("ProdSubCode").Value + "")
        Catch ex As Exception
            Throw New Exception("PHXPolEnv.PrintPolicy - Problem mapping Producer data from Policy Header", ex)
        End Try

        ' At most one of these two blocks runs. 'C' writes TrnStatus to CommlPolicyInfo, 'P'
        ' writes it to PolicyInfo, and any other type or a missing LOB record writes no status.
        If Not clsLOBInfo Is Nothing AndAlso clsLOBInfo.LOBTypeCd = "C" Then
            sSQL = ":CommlPolicyInfo::0"

            Try
                Dim commlPolicyLink As TalleVo.CXLink = clsXSET.CreateXlink(sSQL)
                commlPolicyLink.SetXSetField("PolicyStatusCd", 1, rsPolicyHeader.Fields("TrnStatus").Value + "")

            Catch ex As Exception
                Throw New Exception(ex.ToString, ex)
            End Try
        End If

        If Not clsLOBInfo Is Nothing AndAlso clsLOBInfo.LOBTypeCd = "P" Then
            sSQL = ":PolicyInfo::0"

            Try
                Dim personalPolicyLink As TalleVo.CXLink = clsXSET.CreateXlink(sSQL)
                personalPolicyLink.SetXSetField("PolicyStatusCd", 1, rsPolicyHeader.Fields("TrnStatus").Value + "")

            Catch ex As Exception
                Throw New Exception(ex.ToString, ex)
            End Try
        End If

        sSQL = ":Producer:ProducerRoleCd='Company':0,Producer:Nameinfo::1,Producer.NameInfo:Address::2,Producer.NameInfo:Communication:CommunicationTCd='Phone' and CommunicationuseCd='Business':2,Producer.NameInfo:Communication:CommunicationTCd='Fax':2,ProducerInfo.NameInfo:Communication:CommunicationTCd='Email':2,ProducerInfo.NameInfo:Communication:CommunicationTCd='Web':2"

        ' Company uses the profile from the header's Company column, and Writing uses the
        ' companynaic profile found above. Neither passes a branch, so both are filled from
        ' GetProfile when both IDs are positive.
        UpdateXSetProducer(sSQL, clsXSET, iProducerAgencyID, iControllingParty)

        sSQL = ":Producer:ProducerRoleCd='Writing':0,Producer:Nameinfo::1,Producer.NameInfo:Address::2,Producer.NameInfo:Communication:CommunicationTCd='Phone' and CommunicationuseCd='Business':2,Producer.NameInfo:Communication:CommunicationTCd='Fax':2,ProducerInfo.NameInfo:Communication:CommunicationTCd='Email':2,ProducerInfo.NameInfo:Communication:CommunicationTCd='Web':2"

        UpdateXSetProducer(sSQL, clsXSET, iProducerAgencyID, iBranchID)

        Dim insuredLink As TalleVo.CXLink
        sSQL = ":Insured:InsTCd='I':0"
        Try
            insuredLink = clsXSET.CreateXlink(sSQL)
            ' The insured row filtered by InsTCd='I' gets the header's ClientID as its AgencyKey.
            insuredLink.SetXSetField("AgencyKey", 1, rsPolicyHeader.Fields("ClientID").Value)

        Catch ex As Exception
            Throw New Exception("PHXPolEnv.PrintPolicy - Problem mapping Insured data from Policy Header", ex)
        End Try

        Dim oClauses As Object
        strValue = "RemarkText='SIS_DEBUG_GET_POL'"
        oClauses = Split(strValue, ",")
        ' Query returns an array identifying matching rows. UBound >= 0 means at least one Remarks
        ' row has exactly this text, and then the XSET is saved next to the output with a '.pol'
        ' suffix.
        Dim remarks As Object = clsXSET.Query("Remarks", oClauses)
        If UBound(remarks) >= 0 Then
            clsXDB.SaveXSet(clsXSET, sOutputPDFFilename & ".pol")
        End If

        ' The signature goes to the agency's \Data\TFItem_<id> file and is used only if the
        ' written stream is non-empty; it is deleted after printing. A DBNull or zero
        ' Signature_TFDocumentID leaves sSignatureFile as passed in.
        If iSignatureProfileID > 0 Then
            Dim signatureItemID As Integer = 0
            sSQLPoint = "select Signature_TFDocumentID from Employee where EmployeeID = " & CStr(iSignatureProfileID)
            Try
                If Not IsDBNull(mclsAgency.DatabaseProxy.ExecuteScalar(sSQLPoint)) Then
                    signatureItemID = CInt(mclsAgency.DatabaseProxy.ExecuteScalar(sSQLPoint))
                    Dim tfDoc As CTFDocument
                    If signatureItemID <> 0 Then
                        tfDoc = mclsAgency.TFileSystem.GetTFDocument(signatureItemID, False)

                        Dim flServerFile = New CServerFile(mclsAgency)
                        ' The same '\Data\TFItem_' string is appended to AgencyDirectory below to
                        ' form the absolute signature path handed to the printer.
                        Dim stream As FileStream = flServerFile.OpenFile("\Data\TFItem_" & tfDoc.TFItemID.ToString, FileMode.Create)
                        stream.Write(tfDoc.Contents, 0, tfDoc.Contents.Length)

                        Dim bSuccess As Boolean = False
                        If stream.Length > 0 Then
                            bSuccess = True
                        End If

                        stream.Close()

                        If bSuccess Then
                            sSignatureFile = mclsAgency.AgencyDirectory & "\Data\TFItem_" & tfDoc.TFItemID.ToString
                        End If

                    End If
                End If
            Catch ex As Exception
                Throw New Exception("PHXPolEnv.PrintPolicy - Problem with signature file" & vbCrLf & Err.Description, ex)
            End Try

        End If

        strValue = "RemarkText Like 'SIS_DEBUG_STATE=%'"
        oClauses = Split(strValue, ",")
        remarks = clsXSET.Query("Remarks", oClauses)
        ' Debug override: a Remarks row such as 'SIS_DEBUG_STATE=TX' sets the controlling state to
        ' its last two characters, 'TX'. Only the first match is read.
        If UBound(remarks) >= 0 AndAlso remarks(0) <> "" Then
            clsXSET.ControllingState = Right(clsXSET.Field(remarks(0), "RemarkText").Value, 2)
        End If
        strControllingState = clsXSET.ControllingState
        ' Every later lookup is keyed by this state, so a blank state stops the run here.
        If strControllingState.Trim.Length = 0 Then
            Throw New Exception("Controlling state does not exist.")
        End If

        'Get PHX CLASS
        clsPolicyConfig = mclsAgency.PolicyConfig.getPolConfig()
        'Get CompanyCode
        sCompanyCode = CStr(rsPolicyHeader.Fields("Company").Value)

        ' State codes and names are read once. They are appended to the code list below, and again
        ' to each per-state list in GenerateIDCard, which rewinds this same recordset.
        sSQLPoint = "select StateCode,StateName from vSYS_State"
        Try
            rsStates = mclsAgency.DatabaseProxy.OpenADORecordset(sSQLPoint, True)
        Catch ex As Exception
            Throw New Exception("CPrintAcord Unable to get state codes" & vbCrLf & ex.ToString, ex)
        End Try
        rsStates.MoveFirst()

        Try
            ' ID-card LOBs skip the shared code list because GenerateIDCard builds one per card
            ' state, so rsCodes stays Nothing on that path.
            If sLOB = "IDCD" Or sLOB = "CIDCD" Then
                'don't do anything
            Else

                rsCodes = clsPolicyConfig.getCodeList(sLOB, strControllingState, "", _
                 PHXPolicyCfg.CPolConfig.enumProcessType.eptXSET)

                ' Adds a StateCd entry, with code and name as description, for every row of
                ' vSYS_State to the LOB's code list.
                Do While Not rsStates.EOF
                    rsCodes.AddNew()
                    rsCodes.Fields("SISCDName").Value = "StateCd"
                    rsCodes.Fields("SISCode").Value = rsStates.Fields("StateCode").Value
                    rsCodes.Fields("Description").Value = rsStates.Fields("StateName").Value
                    rsStates.MoveNext()
                Loop

                Dim oClauses2 As Object
                strValue = "RemarkText='SIS_DEBUG_GET_CODES'"
                oClauses2 = Split(strValue, ",")
                Dim remarksl As Object = clsXSET.Query("Remarks", oClauses2)
                If UBound(remarksl) >= 0 Then
                    ' The code list is dumped to a '.lst' file beside the output only when the
                    ' SIS_DEBUG_GET_CODES remark is present.
                    rsCodes.Save(sOutputPDFFilename & ".lst")
                End If

            End If

        Catch ex As Exception
            Throw New Exception("Problem with Code Lookup table - " & ex.ToString)
        End Try

        'Added to Limit the Printing on CPP policies to One. Do not print duplicate forms
        rsPHXPrintConfig = FetchPrintConfig(strControllingState, sLOB)

        ' If there is no configuration for the state, for the 'XX' fallback, or for this LOB, the
        ' run ends with Nothing before any form is printed. This also applies to IDCD and CIDCD
        ' runs.
        If rsPHXPrintConfig.RecordCount = 0 Then Return Nothing

        clsVBARetVals = New SISXVBA.Main
        colVBARetVals = clsVBARetVals.CreateVBACollection()
        sTempFileName = Nothing

        'Need to add the legacy XSET
        clsXSETLeg = clsXSET.getLegacyXSet()

        ' Every branch prints from the legacy XSET and releases it as a COM object when done or on
        ' failure, so it is not usable after this Select.
        Select Case sLOB
            Case "HOME", "MHOME"
                Dim fOwners As Boolean
                Dim fPOV As Boolean
                ' fPOV and fOwners are read after EvaluateHOME returns True. Each adds one row to
                ' the HOME configuration, copied field by field from the current row of the BOAT
                ' or INMRP configuration.
                If util.EvaluateHOME(clsXSETLeg, fPOV, fOwners) Then

                    If fPOV Then 'also print BOAT
                        rsAdditionalFormConfig = FetchPrintConfig(strControllingState, "BOAT")

                        If rsAdditionalFormConfig.RecordCount > 0 Then
                            rsPHXPrintConfig.AddNew()
                            For Each fldField In rsAdditionalFormConfig.Fields
                                rsPHXPrintConfig.Fields(fldField.Name).Value = _
                                    rsAdditionalFormConfig.Fields(fldField.Name).Value
                            Next
                        End If
                    End If

                    If fOwners Then 'also print XX INMRP
                        rsAdditionalFormConfig = FetchPrintConfig(strControllingState, "INMRP")

                        If rsAdditionalFormConfig.RecordCount > 0 Then
                            rsPHXPrintConfig.AddNew()
                            For Each fldField In rsAdditionalFormConfig.Fields
                                rsPHXPrintConfig.Fields(fldField.Name).Value = _
                                    rsAdditionalFormConfig.Fields(fldField.Name).Value
                            Next
                        End If
                    End If
                End If

                ' Rewound before each consumer reads it, because AddNew leaves the new row
                ' current.
                rsPHXPrintConfig.MoveFirst()

                listPrintConfig = clsConfig.getPrintConfig(rsPHXPrintConfig, sCompanyCode)

                ' instead of using the XML file, use an XSET to populate the VBA object
                For Each entryRet In listPrintConfig
                    ' VBA.Collection.Add takes the item first and the key second, and a key
                    ' repeated in listPrintConfig raises an error here.
                    colVBARetVals.Add(entryRet.Value, entryRet.Key)
                Next

                rsPHXPrintConfig.MoveFirst()
                Try
                    strFileName = util.PrintTFileXSET(clsXSETLeg, rsPHXPrintConfig, colVBARetVals, rsCodes, _
                        rsPolicyHeader, bPrintCompanyUnique, sPDFTemplateName, _
                        sSignatureFile, sFilenameToMerge, sTempFileName, sOutputPDFFilename)

                Catch ex As Exception

                    Throw New Exception("PHXPolEnv.PrintPolicy  " & ex.ToString & "  _   " & util.ErrorDescription)
                Finally
                    If System.Runtime.InteropServices.Marshal.IsComObject(clsXSETLeg) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(clsXSETLeg)
                End Try


            Case "CPKGE"
                ' Each CommlPackageInfo row names one sub-LOB. The rows are walked from last to
                ' first, and each recognised one gets its own print pass.
                Dim LOBCd As Object = clsXSET.Query("CommlPackageInfo", Nothing)
                x = UBound(LOBCd)

                Do While x >= 0
                    strLOB = clsXSET.Field(LOBCd(x), "LOBCd").Value
                    Select Case strLOB
                        ' The package's own rows are used as fetched. For any other listed LOB,
                        ' its rows are appended and the CPKGE rows deleted, so the pass prints
                        ' just that LOB. A listed LOB with no configuration adds and deletes
                        ' nothing, so its pass prints the CPKGE rows again.
                        Case "CPKGE", "CGL", "AUTOB", "PROP", "WORK", "CUMBR", "EDP", "EQPFL", "GARAG"
                            rsAdditionalFormConfig = FetchPrintConfig(strControllingState, strLOB)

                            If rsAdditionalFormConfig.RecordCount > 0 Then
                                rsAdditionalFormConfig.MoveFirst()
                                If strLOB <> "CPKGE" Then
                                    While Not rsAdditionalFormConfig.EOF
                                        rsPHXPrintConfig.AddNew()
                                        For Each fldField In rsAdditionalFormConfig.Fields
                                            rsPHXPrintConfig.Fields(fldField.Name).Value =
                                                rsAdditionalFormConfig.Fields(fldField.Name).Value
                                        Next
                                        rsAdditionalFormConfig.MoveNext()
                                    End While

                                    'Remove CPKGE from the collection else double appear
                                    rsPHXPrintConfig.MoveFirst() 'move all the way up
                                    rsPHXPrintConfig.Filter = "LOBCd='CPKGE'"
                                    While rsPHXPrintConfig.RecordCount > 0
                                        rsPHXPrintConfig.Delete()
                                        If Not rsPHXPrintConfig.EOF Then
                                            rsPHXPrintConfig.MoveNext()
                                        End If
                                    End While
                                    ' Clearing with adFilterNone also removes the FormName filter
                                    ' that FetchPrintConfig set, so any row that filter hid is
                                    ' visible again for this pass.
                                    rsPHXPrintConfig.Filter = ADODB.FilterGroupEnum.adFilterNone
                                End If
                            End If

                        Case Else
                            ' Unlisted sub-LOBs jump straight to the index decrement, with no
                            ' print pass.
                            GoTo NextCPKGELOB
                    End Select

                    rsPHXPrintConfig.MoveFirst()

                    listPrintConfig = clsConfig.getPrintConfig(rsPHXPrintConfig, sCompanyCode)

                    ' instead of using the XML file, use an XSET to populate the VBA object
                    For Each entryRet In listPrintConfig
                        colVBARetVals.Add(entryRet.Value, entryRet.Key)
                    Next

                    Try
                        rsPHXPrintConfig.MoveFirst()

                        ' The first pass prints with sTempFileName (Nothing). Each later pass
                        ' sends the previous result through the temp-file-name argument and keeps
                        ' the new result in strFileName, which becomes the method's return value.
                        If Len(strFileName) = 0 Then
                            strFileName = util.PrintTFileXSET(clsXSETLeg, rsPHXPrintConfig, colVBARetVals,
                                rsCodes, rsPolicyHeader, bPrintCompanyUnique, sPDFTemplateName,
                                sSignatureFile, sFilenameToMerge, sTempFileName, sOutputPDFFilename)
                        Else
                            sTempFileName = strFileName
                            strFileName = util.PrintTFileXSET(clsXSETLeg, rsPHXPrintConfig, colVBARetVals,
                                rsCodes, rsPolicyHeader, bPrintCompanyUnique, sPDFTemplateName,
                                sSignatureFile, sFilenameToMerge, strFileName, sOutputPDFFilename)
                        End If
                        ' The configuration and VBA collection are rebuilt from scratch for the
                        ' next sub-LOB, because this pass appended and deleted rows and added keys
                        ' that a repeated Add would reject.
                        rsPHXPrintConfig = FetchPrintConfig(strControllingState, sLOB)
                        rsPHXPrintConfig.MoveFirst()
                        colVBARetVals = util.CreateVBACollection()

                    Catch ex As Exception


                        ' Released before rethrowing, because the release after the loop is
                        ' skipped when an exception escapes.
                        If System.Runtime.InteropServices.Marshal.IsComObject(clsXSETLeg) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(clsXSETLeg)
                        Throw New Exception("PHXPolEnv.PrintPolicy  " & ex.ToString & "  _   " & util.ErrorDescription)
                    End Try
NextCPKGELOB:
                    x = x - 1
                Loop
                Try
                    ' Released without the IsComObject check; the empty Catch absorbs a failure,
                    ' for example when the object is not a COM object.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(clsXSETLeg)
                Catch
                End Try

            ' Same per-sub-LOB scheme as CPKGE, with BOP as the base configuration and AUTOB,
            ' INMRC and CUMBR as the recognised members; other members are skipped.
            Case "BOP"
                Dim LOBCd As Object = clsXSET.Query("CommlPackageInfo", Nothing)
                x = UBound(LOBCd)

                Do While x >= 0
                    strLOB = clsXSET.Field(LOBCd(x), "LOBCd").Value
                    Select Case strLOB
                        Case "BOP", "AUTOB", "INMRC", "CUMBR"
                            rsAdditionalFormConfig = FetchPrintConfig(strControllingState, strLOB)
                            If rsAdditionalFormConfig.RecordCount > 0 Then
                                rsAdditionalFormConfig.MoveFirst()
                                If strLOB <> "BOP" Then
                                    Do Until rsAdditionalFormConfig.EOF
                                        rsPHXPrintConfig.AddNew()
                                        For Each fldField In rsAdditionalFormConfig.Fields
                                            rsPHXPrintConfig.Fields(fldField.Name).Value =
                                                rsAdditionalFormConfig.Fields(fldField.Name).Value
                                        Next
                                        rsAdditionalFormConfig.MoveNext()
                                    Loop
                                    rsPHXPrintConfig.MoveFirst()
                                    'remove the BOP config..we already have it from another LOB
                                    rsPHXPrintConfig.Filter = "LOBCd='BOP'"
                                    Do Until rsPHXPrintConfig.RecordCount <= 0
                                        rsPHXPrintConfig.Delete()
                                        If Not rsPHXPrintConfig.EOF Then rsPHXPrintConfig.MoveNext()
                                    Loop
                                    rsPHXPrintConfig.Filter = ADODB.FilterGroupEnum.adFilterNone
                                End If
                            End If
                        Case Else
                            GoTo NextLOB
                    End Select

                    rsPHXPrintConfig.MoveFirst()
                    listPrintConfig = clsConfig.getPrintConfig(rsPHXPrintConfig, sCompanyCode)

                    For Each entryRet In listPrintConfig
                        colVBARetVals.Add(entryRet.Value, entryRet.Key)
                    Next

                    Try
                        rsPHXPrintConfig.MoveFirst()

                        If Len(strFileName) = 0 Then
                            strFileName = util.PrintTFileXSET(clsXSETLeg, rsPHXPrintConfig, colVBARetVals, _
                                rsCodes, rsPolicyHeader, bPrintCompanyUnique, sPDFTemplateName, _
                                sSignatureFile, sFilenameToMerge, sTempFileName, sOutputPDFFilename)
                        Else
                            sTempFileName = strFileName
                            strFileName = util.PrintTFileXSET(clsXSETLeg, rsPHXPrintConfig, colVBARetVals, _
                                rsCodes, rsPolicyHeader, bPrintCompanyUnique, sPDFTemplateName, _
                                sSignatureFile, sFilenameToMerge, strFileName, sOutputPDFFilename)
                        End If
                        rsPHXPrintConfig = FetchPrintConfig(strControllingState, sLOB)
                        rsPHXPrintConfig.MoveFirst()
                        colVBARetVals = util.CreateVBACollection()

                    Catch ex As Exception

                        If System.Runtime.InteropServices.Marshal.IsComObject(clsXSETLeg) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(clsXSETLeg)
                        Throw New Exception("PHXPolEnv.PrintPolicy  " & ex.ToString & "  _   " & util.ErrorDescription)
                    End Try
NextLOB:
                    x = x - 1
                Loop

                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(clsXSETLeg)
                Catch

                End Try

            ' Same scheme again, with INMRC as the base configuration and EDP and EQPFL as the
            ' recognised members.
            Case "INMRC"
                Dim LOBCd As Object = clsXSET.Query("CommlPackageInfo", Nothing)
                x = UBound(LOBCd)

                Do While x >= 0
                    strLOB = clsXSET.Field(LOBCd(x), "LOBCd").Value
                    Select Case strLOB
                        Case "INMRC", "EDP", "EQPFL"
                            rsAdditionalFormConfig = FetchPrintConfig(strControllingState, strLOB)
                            If rsAdditionalFormConfig.RecordCount > 0 Then
                                rsAdditionalFormConfig.MoveFirst()
                                If strLOB <> "INMRC" Then
                                    Do Until rsAdditionalFormConfig.EOF
                                        rsPHXPrintConfig.AddNew()
                                        'MATCH by field name not sequence
                                        For Each fldField In rsAdditionalFormConfig.Fields
                                            rsPHXPrintConfig.Fields(fldField.Name).Value =
                                                rsAdditionalFormConfig.Fields(fldField.Name).Value
                                        Next
                                        rsAdditionalFormConfig.MoveNext()
                                    Loop
                                    rsPHXPrintConfig.MoveFirst()
                                    'Delete this LOB that we already added
                                    rsPHXPrintConfig.Filter = "LOBCd='INMRC'"
                                    Do Until rsPHXPrintConfig.RecordCount <= 0
                                        rsPHXPrintConfig.Delete()
                                        If Not rsPHXPrintConfig.EOF Then rsPHXPrintConfig.MoveNext()
                                    Loop
                                    rsPHXPrintConfig.Filter = ADODB.FilterGroupEnum.adFilterNone
                                End If
                            End If

                        Case Else
                            GoTo NextLOB2
                    End Select

                    rsPHXPrintConfig.MoveFirst()
                    listPrintConfig = clsConfig.getPrintConfig(rsPHXPrintConfig, sCompanyCode)

                    For Each entryRet In listPrintConfig
                        colVBARetVals.Add(entryRet.Value, entryRet.Key)
                    Next

                    Try
                        rsPHXPrintConfig.MoveFirst()

                        If Len(strFileName) = 0 Then
                            strFileName = util.PrintTFileXSET(clsXSETLeg, rsPHXPrintConfig, colVBARetVals, _
                                rsCodes, rsPolicyHeader, bPrintCompanyUnique, sPDFTemplateName, _
                                sSignatureFile, sFilenameToMerge, sTempFileName, sOutputPDFFilename)
                        Else
                            sTempFileName = strFileName
                            strFileName = util.PrintTFileXSET(clsXSETLeg, rsPHXPrintConfig, colVBARetVals, _
                                rsCodes, rsPolicyHeader, bPrintCompanyUnique, sPDFTemplateName, _
                                sSignatureFile, sFilenameToMerge, strFileName, sOutputPDFFilename)
                        End If
                        rsPHXPrintConfig = FetchPrintConfig(strControllingState, sLOB)
                        rsPHXPrintConfig.MoveFirst()
                        colVBARetVals = util.CreateVBACollection()

                    Catch ex As Exception


                        If System.Runtime.InteropServices.Marshal.IsComObject(clsXSETLeg) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(clsXSETLeg)
                        Throw New Exception("PHXPolEnv.PrintPolicy  " & ex.ToString & "  _   " & util.ErrorDescription)
                    End Try
NextLOB2:
                    x = x - 1
                Loop

                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(clsXSETLeg)
                Catch

                End Try

            Case "IDCD", "CIDCD"
                Try

                    ' With garaging on, sParameters is a comma list of vehicle XSET IDs, where '0'
                    ' maps to the controlling state without a lookup. Each ID is paired with its
                    ' state, and one card run is made per distinct state. Without garaging, one
                    ' run covers the controlling state, with sParameters passed through unchanged.
                    If bGaragingLocation Then

                        Dim listVehicleInfo As List(Of VehicleStateInfo) = New List(Of VehicleStateInfo)

                        Dim listStateCd As String()

                        'Loop through XSET State Codes and assign XSETID from the parameter
                        'Get State Codes    

                        Dim iXSETHeaderID As Integer = CInt(rsPolicyHeader.Fields("XSETHeaderID").Value)
                        'Generate State Cards by state

                        listStateCd = sParameters.Split(",")

                        ' A null sParameters fails on Split and a non-numeric entry fails
                        ' Integer.Parse; both surface through the Catch below as a wrapped
                        ' exception.
                        For i = 0 To listStateCd.Length - 1

                            If listStateCd(i) = "0" Then
                                Dim _vehicleStateInfo As VehicleStateInfo = New VehicleStateInfo
                                _vehicleStateInfo.XSETID = 0
                                _vehicleStateInfo.StateCd = strControllingState
                                listVehicleInfo.Add(_vehicleStateInfo)
                            Else
                                Dim _vehicleStateInfo As VehicleStateInfo = New VehicleStateInfo
                                _vehicleStateInfo.XSETID = Integer.Parse(listStateCd(i))
                                ' IDs with no vehicle row fall back to the controlling state.
                                _vehicleStateInfo.StateCd = GetVehicleState(_vehicleStateInfo.XSETID, iXSETHeaderID)
                                If _vehicleStateInfo.StateCd Is Nothing Then _vehicleStateInfo.StateCd = strControllingState
                                listVehicleInfo.Add(_vehicleStateInfo)
                            End If
                        Next

                        ' Sorting by state brings each state's vehicles together, so the loop
                        ' below can cut a group at each change of state. Example: IDs 0, 12 and
                        ' 15, with 12 in GA, 15 in FL and FL controlling, sort to FL:0, FL:15,
                        ' GA:12. That gives one card run for FL with '0,15' and one for GA with
                        ' '12'.
                        listVehicleInfo = listVehicleInfo.OrderBy(Function(c) c.StateCd).ToList()
                        Dim sCurrentState As String = listVehicleInfo(0).StateCd
                        Dim strVehData As String = String.Empty

                        For i = 0 To listVehicleInfo.Count - 1
                            ' Same state: append the ID and a comma. On the last entry, drop the
                            ' trailing comma and print the group.
                            If listVehicleInfo(i).StateCd.Equals(sCurrentState) Then ' Same State Create One ID
                                strVehData = strVehData & listVehicleInfo(i).XSETID.ToString & ","
                                If i = listVehicleInfo.Count - 1 Then
                                    strVehData = strVehData.Remove(strVehData.Length - 1)
                                    GenerateIDCard(clsPolicyConfig, clsXSET, sCurrentState, _
                                        sOutputPDFFilename, sLOB, clsConfig, _
                                        sCompanyCode, strVehData, clsXSETLeg, _
                                        rsPolicyHeader, rsStates, sSignatureFile)

                                End If

                            Else
                                ' State change: print the finished group without its trailing
                                ' comma, then start a new group with this ID. When this is also
                                ' the last entry, the new group is printed at once.
                                strVehData = strVehData.Remove(strVehData.Length - 1)
                                GenerateIDCard(clsPolicyConfig, clsXSET, sCurrentState, _
                                    sOutputPDFFilename, sLOB, clsConfig, _
                                    sCompanyCode, strVehData, clsXSETLeg, _
                                    rsPolicyHeader, rsStates, sSignatureFile)
                                sCurrentState = listVehicleInfo(i).StateCd
                                strVehData = listVehicleInfo(i).XSETID.ToString
                                If i = listVehicleInfo.Count - 1 Then ' Last Item
                                    GenerateIDCard(clsPolicyConfig, clsXSET, sCurrentState, _
                                        sOutputPDFFilename, sLOB, clsConfig, _
                                        sCompanyCode, strVehData, clsXSETLeg, _
                                        rsPolicyHeader, rsStates, sSignatureFile)
                                End If
                                strVehData = strVehData & ","
                            End If


                        Next
                    Else
                        ' No grouping: one run for the controlling state, with the caller's
                        ' parameter string given to the printer as is.
                        GenerateIDCard(clsPolicyConfig, clsXSET, strControllingState, _
                            sOutputPDFFilename, sLOB, clsConfig, _
                            sCompanyCode, sParameters, clsXSETLeg, _
                            rsPolicyHeader, rsStates, sSignatureFile)

                    End If


                Catch ex As Exception

                    Throw New Exception("PHXPolEnv.PrintPolicy  " & ex.ToString & "  _   " & util.ErrorDescription)
                Finally
                    If System.Runtime.InteropServices.Marshal.IsComObject(clsXSETLeg) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(clsXSETLeg)
                End Try


            Case Else
                ' Any other LOB, including OTHRC and every LOB not named above, prints its
                ' configuration in a single call.
                rsPHXPrintConfig.MoveFirst()

                ' instead of using the XML file, use an XSET to populate the VBA object

                listPrintConfig = clsConfig.getPrintConfig(rsPHXPrintConfig, sCompanyCode)

                For Each entryRet In listPrintConfig
                    colVBARetVals.Add(entryRet.Value, entryRet.Key)
                Next

                rsPHXPrintConfig.MoveFirst()
                Try
                    strFileName = util.PrintTFileXSET(clsXSETLeg, rsPHXPrintConfig, colVBARetVals, _
                         rsCodes, rsPolicyHeader, bPrintCompanyUnique, sPDFTemplateName, _
                         sSignatureFile, sFilenameToMerge, sTempFileName, sOutputPDFFilename)
                Catch ex As Exception

                    Throw New Exception("PHXPolEnv.PrintPolicy  " & ex.ToString & "  _   " & util.ErrorDescription)
                Finally
                    If System.Runtime.InteropServices.Marshal.IsComObject(clsXSETLeg) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(clsXSETLeg)
                End Try
        End Select

        ' Non-empty only when a signature file was written above or one was passed in; Kill
        ' deletes it after all forms are printed.
        If Len(sSignatureFile) > 0 Then
            Kill(sSignatureFile)
        End If

        ' For ID-card runs strFileName is never assigned, so this converts an empty string.
        bRet = CPolicyUtility.ConvertStringToBytes(strFileName)

        If Not rsPHXPrintConfig Is Nothing Then
            ' State 1 is adStateOpen; closed or never-opened recordsets are left alone.
            If rsPHXPrintConfig.State = 1 Then rsPHXPrintConfig.Close()
        End If

        If Not rsCodes Is Nothing Then
            If rsCodes.State = 1 Then rsCodes.Close()
        End If

        ' The saved-policy check happens after printing: a zero PolicyID, PolTrackingID or
        ' Client_ProfileID turns the finished run into an InvalidOperationException.
        If Not bRet Is Nothing Then
            Dim intPolicyID As Integer
            Dim intPolTrackingID As Integer
            Dim intClient_ProfileID As Integer
            intPolicyID = CData.GetInteger(rsPolicyHeader, "PolicyID")
            intPolTrackingID = CData.GetInteger(rsPolicyHeader, "PolTrackingID")
            intClient_ProfileID = CData.GetInteger(rsPolicyHeader, "Client_ProfileID")
            If intPolicyID = 0 Or intPolTrackingID = 0 Or intClient_ProfileID = 0 Then
                Throw New InvalidOperationException("The policy must be saved before it can be printed.")
            End If
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Prints one ID-card run for a single state. It builds that state's code list, loads the
    ''' state's print configuration, and calls PrintTFileXSET with the state code in the
    ''' temp-file-name slot. sXSETParams, either the comma-joined vehicle IDs or the raw parameters,
    ''' reaches the printer through let_Property1.
    ''' </summary>
    Private Sub GenerateIDCard(ByVal clsConfig As PHXPolicyCfg.CPolConfig, _
         ByVal clsXSET As TalleVo.CXSet, ByVal actStateCd As String, ByVal sOutputPDFFilename As String, _
         ByVal sLOB As String, ByVal clsPolConfig As PHXPolicyCfg.CPolConfig, _
         ByVal sCompanyCode As String, ByVal sXSETParams As String, _
         ByVal clsXSETLegacy As SISXSet.CXSet, ByVal rsPolicyHeader As ADODB.Recordset, _
         ByVal rsStates As ADODB.Recordset, ByVal sSignatureFile As String)
        Dim util As New SISPDFPrint.CPrint

        Dim entryRet As DictionaryEntry

        Dim clsVBARetVals As New SISXVBA.Main
        Dim colVBARetVals As VBA.Collection
        colVBARetVals = clsVBARetVals.CreateVBACollection()

        Dim listPrintConfig As ListDictionary
        Dim strValue As String
        Dim oClauses As Object


        Dim rsCodes As ADODB.Recordset
        Try

            ' Outside FL every card prints under IDCD, so CIDCD survives only for FL cards. The
            ' code list still uses the XSET's own LOB.
            If actStateCd = "FL" Then
                'Do NOT over write the FL state card
            Else
                sLOB = "IDCD"
            End If
            rsCodes = clsConfig.getCodeList(clsXSET.LOB, actStateCd, "", _
              PHXPolicyCfg.CPolConfig.enumProcessType.eptXSET)

            ' Rewound because an earlier card run leaves the shared states recordset at EOF.
            rsStates.MoveFirst()

            While Not rsStates.EOF
                rsCodes.AddNew()
                rsCodes.Fields("SISCDName").Value = "StateCd"
                rsCodes.Fields("SISCode").Value = rsStates.Fields("StateCode").Value
                rsCodes.Fields("Description").Value = rsStates.Fields("StateName").Value
                rsStates.MoveNext()
            End While

            strValue = "RemarkText='SIS_DEBUG_GET_CODES'"
            oClauses = Split(strValue, ",")
            Dim remarks As Object = clsXSET.Query("Remarks", oClauses)
            If UBound(remarks) >= 0 Then
                ' The debug code list is saved per state; for example, output 'data\tmp1A2B.tmp'
                ' and state GA give 'data\tmp1A2B.tmp_GA.lst'.
                rsCodes.Save(sOutputPDFFilename & "_" & actStateCd & ".lst")
            End If

        Catch ex As Exception
            Throw New Exception("Problem with Code Lookup table - " & ex.ToString)
        End Try

        Dim rsPHXPrintConfig As ADODB.Recordset = FetchPrintConfig(actStateCd, sLOB)
        ' Assumes at least one configuration row: the template name is taken from the first row,
        ' and an empty result makes this read fail.
        Dim sTemplate As String = CStr(rsPHXPrintConfig.Fields("FormName").Value)
        rsPHXPrintConfig.MoveFirst()

        listPrintConfig = clsPolConfig.getPrintConfig(rsPHXPrintConfig, sCompanyCode)

        For Each entryRet In listPrintConfig
            colVBARetVals.Add(entryRet.Value, entryRet.Key)
        Next

        rsPHXPrintConfig.MoveFirst()
        Try
            ' Set on this method's own CPrint instance before its single print call.
            ' Company-unique printing is off and no merge file is given.
            util.let_Property1(sXSETParams)
            util.PrintTFileXSET(clsXSETLegacy, rsPHXPrintConfig, colVBARetVals, _
                rsCodes, rsPolicyHeader, False, sTemplate, _
                sSignatureFile, String.Empty, actStateCd, sOutputPDFFilename)
        Catch ex As Exception
            Throw New Exception("PHXPolEnv.PrintPolicy  " & ex.ToString & "  _   " & util.ErrorDescription)
        End Try

    End Sub


    ''' <summary>
    ''' Fills one producer-role row of the XSET, named by the relation string, from employee,
    ''' profile or branch data. Contact and CSR take a name-based path that always adds a row.
    ''' Producer, Company and Writing instead go through the employee's rights, an optional name
    ''' lookup, the branch default address and then profile data. Returns True only on the
    ''' Contact/CSR path.
    ''' </summary>
    Private Function UpdateXSetProducer(ByVal sRelationString As String, ByVal clsXset As TalleVo.CXSet, _
           ByVal iEntityID As Integer, ByVal iProfileID As Integer, Optional ByVal iBranchID As Integer = -1) As Boolean

        Dim clsSecurity As PhxLibS.CEncryption
        Dim clsPermission As PhxLibS.CPermission
        Dim bProducerNameInfo As Boolean
        Dim clsXlink As TalleVo.CXLink = clsXset.CreateXlink(sRelationString)
        Dim bReturn As Boolean
        Dim bHasItemPermission As Boolean
        Dim sACList As String
        Dim sSQL As String
        Dim rsProdProfile As ADODB.Recordset
        Dim rsACLs As ADODB.Recordset
        Dim iProdProfileID As Integer

        clsPermission = New CPermission
        clsSecurity = New CEncryption
        bProducerNameInfo = False

        ' The ACL row is keyed by the producer entity and the constructor's employee; only the
        ' Producer, Company and Writing path decodes it.
        rsACLs = clsPermission.GetACLs(iEntityID, miEmployeeId, mclsAgency)

        sACList = rsACLs.Fields("ACList").Value

        'Lets check if this comes from the Producer or the Contact object

        If sRelationString.Contains(":Producer:ProducerRoleCd='Contact':0,Producer:Nameinfo::1") Or
            sRelationString.Contains(":Producer:ProducerRoleCd='CSR':0,Producer:Nameinfo::1") Then
            'Checks
            clsXlink.AddNew()
            ' The inner TOP 1 yields a single EmployeeID, so the outer query returns at most one
            ' row and any matching name replaces iProfileID; no match keeps the profile passed in.
            ' The name is un-doubled and then re-doubled, so A'B and A''B both become A''B in the
            ' literal.
            If sRelationString.Contains(":Producer:ProducerRoleCd='Contact':0,Producer:Nameinfo::1") Then
                sSQL = "SELECT ProfileID FROM Employee WHERE EmployeeID = " & _
                "(SELECT TOP 1 EmployeeID FROM vSYS_EmployeeRole WHERE FullName = '" & _
                clsXset.PolicyHeader.Fields("ProdName").Value.ToString.Replace("''", "'").Replace("'", "''") & "' AND Role = 'Producer')"
                rsProdProfile = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
                If rsProdProfile.RecordCount = 1 Then
                    iProdProfileID = rsProdProfile.Fields("ProfileID").Value
                    iProfileID = iProdProfileID
                End If

            ElseIf sRelationString.Contains(":Producer:ProducerRoleCd='CSR':0,Producer:Nameinfo::1") Then
                sSQL = "SELECT ProfileID FROM Employee WHERE EmployeeID = " & _
               "(SELECT TOP 1 EmployeeID FROM vSYS_EmployeeRole WHERE FullName = '" & _
               clsXset.PolicyHeader.Fields("CSRName").Value.ToString.Replace("'", "''") & "' AND Role = 'CSR')"
                rsProdProfile = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
                If rsProdProfile.RecordCount = 1 Then
                    iProdProfileID = rsProdProfile.Fields("ProfileID").Value
                    iProfileID = iProdProfileID
                End If

            End If


            ' Only the first profile row is used. FName, MName and LName are trimmed, cut to 100
            ' characters and joined with spaces, so 'A', 'B' and 'C' give 'A B C'. A null FName
            ' leaves the field's earlier value as the start of the joined name.
            Using reader As SqlDataReader = GetProfile(iEntityID, iProfileID)

                With reader
                    If .Read() Then
                        If sRelationString.Contains(":Producer:ProducerRoleCd='CSR':0,Producer:Nameinfo::1") Then
                            If Not reader.IsDBNull(reader.GetOrdinal("FName")) Then clsXlink.SetXSetField("FName", 2, Left(Trim(.GetString(.GetOrdinal("FName"))), 100))
                            If Not reader.IsDBNull(reader.GetOrdinal("MName")) Then clsXlink.SetXSetField("Fname", 2, clsXlink.GetXSetField("Fname", 2) & " " & Left(Trim(.GetString(.GetOrdinal("MName"))), 100))
                            If Not reader.IsDBNull(reader.GetOrdinal("LName")) Then clsXlink.SetXSetField("Fname", 2, clsXlink.GetXSetField("Fname", 2) & " " & Left(Trim(.GetString(.GetOrdinal("Lname"))), 100))

                        ElseIf sRelationString.Contains(":Producer:ProducerRoleCd='Contact':0,Producer:Nameinfo::1") Then
                            If Not reader.IsDBNull(reader.GetOrdinal("FName")) Then clsXlink.SetXSetField("FName", 2, Left(Trim(.GetString(.GetOrdinal("FName"))), 100))
                            If Not reader.IsDBNull(reader.GetOrdinal("MName")) Then clsXlink.SetXSetField("Fname", 2, clsXlink.GetXSetField("Fname", 2) & " " & Left(Trim(.GetString(.GetOrdinal("MName"))), 100))
                            If Not reader.IsDBNull(reader.GetOrdinal("LName")) Then clsXlink.SetXSetField("Fname", 2, clsXlink.GetXSetField("Fname", 2) & " " & Left(Trim(.GetString(.GetOrdinal("Lname"))), 100))
                        End If


                    End If
                End With
            End Using
            ' Set only here; the Producer, Company and Writing path returns False.
            bReturn = True
        Else


            'Decode ACList to decimal into rights.
            sACList = clsSecurity.Decode(CEncryption.enumDecodeMethod.pacl, sACList)

            'Check if the user has admin access
            clsPermission.Load(sACList, ADMIN_ROLES)

            ' Read rights are checked against the ACL loaded with ADMIN_ROLES. The result gates
            ' both the name-based Producer lookup and the branch-address fill below.
            bHasItemPermission = clsPermission.HasPermissionTo(CPermission.ePermissionCheckType.pctSpecificRights, CInt(CPermission.ePermissionRightsType.prReadRights))

            Dim sFirstName As String

            ' ProdName to ProdName5 are rewritten in place in the XSET's header recordset with
            ' quotes doubled. The un-double/re-double pair keeps repeated calls from compounding:
            ' A'B and A''B both end as A''B.
            If Not IsDBNull(clsXset.PolicyHeader.Fields("ProdName").Value) Then
                sFirstName = clsXset.PolicyHeader.Fields("ProdName").Value
                clsXset.PolicyHeader.Fields("ProdName").Value = sFirstName.Replace("''", "'").Replace("'", "''")
            End If

            If Not IsDBNull(clsXset.PolicyHeader.Fields("ProdName2").Value) Then
                Dim sFName As String
                sFName = clsXset.PolicyHeader.Fields("ProdName2").Value
                clsXset.PolicyHeader.Fields("ProdName2").Value = sFName.Replace("''", "'").Replace("'", "''")
            End If

            If Not IsDBNull(clsXset.PolicyHeader.Fields("ProdName3").Value) Then
                Dim sFName As String
                sFName = clsXset.PolicyHeader.Fields("ProdName3").Value
                clsXset.PolicyHeader.Fields("ProdName3").Value = sFName.Replace("''", "'").Replace("'", "''")
            End If

            If Not IsDBNull(clsXset.PolicyHeader.Fields("ProdName4").Value) Then
                Dim sFName As String
                sFName = clsXset.PolicyHeader.Fields("ProdName4").Value
                clsXset.PolicyHeader.Fields("ProdName4").Value = sFName.Replace("''", "'").Replace("'", "''")
            End If

            If Not IsDBNull(clsXset.PolicyHeader.Fields("ProdName5").Value) Then
                Dim sFName As String
                sFName = clsXset.PolicyHeader.Fields("ProdName5").Value
                clsXset.PolicyHeader.Fields("ProdName5").Value = sFName.Replace("''", "'").Replace("'", "''")
            End If


            ' Only the Producer role, and only with read rights, swaps in the profile of the
            ' employee whose full name matches ProdName; Company and Writing keep the profile
            ' passed in.
            If sRelationString.Contains("ProducerRoleCd='Producer'") And bHasItemPermission Then
                sSQL = "SELECT ProfileID FROM Employee WHERE EmployeeID = " & _
                "(SELECT TOP 1 EmployeeID FROM vSYS_EmployeeRole WHERE FullName = '" & _
                clsXset.PolicyHeader.Fields("ProdName").Value.ToString.Replace("''", "'").Replace("'", "''") & "' AND Role = 'Producer')"
                rsProdProfile = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
                If rsProdProfile.RecordCount = 1 Then
                    iProdProfileID = rsProdProfile.Fields("ProfileID").Value
                    iProfileID = iProdProfileID
                End If
            End If

            'Update Producer Writing.
            If iBranchID > 0 And bHasItemPermission = False Then
                ' The branch address is used only for a positive branch (the Producer call) when
                ' the employee lacks read rights. Each row adds an XSET row if the link is at EOF.
                ' The first row whose DefaultInd is not true ends the loop, possibly after adding
                ' a row. A null DefaultInd keeps the previous value, which starts False.
                Using readerLoc As SqlDataReader = GetBranchAddress(iEntityID, iBranchID)

                    With readerLoc

                        While .Read
                            If clsXlink.EOF() Then
                                clsXlink.AddNew()
                            End If
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("DefaultInd")) Then bProducerNameInfo = .GetBoolean(.GetOrdinal("DefaultInd"))

                            If bProducerNameInfo = False Then Exit While
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("Name")) Then clsXlink.SetXSetField("FName", 2, Left(Trim(.GetString(.GetOrdinal("Name"))), 100))
                            ' An address longer than 30 characters spills into Addr2: a
                            ' 45-character address gives Addr1 from its first 30 characters and
                            ' Addr2 from the remaining 15, each trimmed. Shorter or null addresses
                            ' clear Addr2.
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("Address")) Then clsXlink.SetXSetField("Addr1", 3, Left(Trim(.GetString(.GetOrdinal("Address"))), 30)) Else clsXlink.SetXSetField("Addr1", 3, "")
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("Address")) AndAlso .GetString(readerLoc.GetOrdinal("Address")).Length > 30 Then clsXlink.SetXSetField("Addr2", 3, Left(Trim(.GetString(.GetOrdinal("Address")).Substring(30, .GetString(readerLoc.GetOrdinal("Address")).Length - 30)), 30)) Else clsXlink.SetXSetField("Addr2", 3, "")
                            ' Widths are 19 for city, 2 for state, 9 for zip, and 50 for phone,
                            ' fax, email and web, which go to segments 4 to 7. Null contact values
                            ' leave those segments as they were.
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("City")) Then clsXlink.SetXSetField("City", 3, Left(Trim(.GetString(.GetOrdinal("City"))), 19)) Else clsXlink.SetXSetField("City", 3, "")
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("StateCode")) Then clsXlink.SetXSetField("StateCd", 3, Left(Trim(.GetString(.GetOrdinal("StateCode"))), 2)) Else clsXlink.SetXSetField("StateCd", 3, "")
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("ZipCode")) Then clsXlink.SetXSetField("ZipCd", 3, Left(Trim(.GetString(.GetOrdinal("ZipCode"))), 9)) Else clsXlink.SetXSetField("ZipCd", 3, "")
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("Phone")) Then clsXlink.SetXSetField("URL", 4, Left(Trim(.GetString(.GetOrdinal("Phone"))), 50))
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("Fax")) Then clsXlink.SetXSetField("URL", 5, Left(Trim(.GetString(.GetOrdinal("Fax"))), 50))
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("Email")) Then clsXlink.SetXSetField("URL", 6, Left(Trim(.GetString(.GetOrdinal("Email"))), 50))
                            If Not readerLoc.IsDBNull(readerLoc.GetOrdinal("Web")) Then clsXlink.SetXSetField("URL", 7, Left(Trim(.GetString(.GetOrdinal("Web"))), 50))
                        End While
                    End With
                End Using
            End If

            'Populate Producer Name Info Data
            If iEntityID > 0 And iProfileID > 0 And (iBranchID < 0 Or bProducerNameInfo = False) Then
                ' Profile data is used unless a default branch address was written, because
                ' bProducerNameInfo is True only after a DefaultInd row. A Producer call with a
                ' branch but with read rights skips the branch and lands here. Company and Writing
                ' (branch -1) always land here when both IDs are positive.
                Using dataReader As SqlDataReader = GetProfile(iEntityID, iProfileID)

                    With dataReader
                        While .Read
                            If clsXlink.EOF() Then
                                clsXlink.AddNew()
                            End If

                            If sRelationString.Contains("ProducerRoleCd='Writing'") Then
                                If Not dataReader.IsDBNull(dataReader.GetOrdinal("PrimaryPhone")) Then clsXlink.SetXSetField("URL", 4, Left(Trim(.GetString(.GetOrdinal("PrimaryPhone"))), 100))
                            End If

                            ' Same name join as the Contact/CSR path, followed by address, city,
                            ' state, zip and contact fields with the same widths as the branch
                            ' fill.
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("FName")) Then clsXlink.SetXSetField("FName", 2, Left(Trim(.GetString(.GetOrdinal("Fname"))), 100))
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("MName")) Then clsXlink.SetXSetField("Fname", 2, clsXlink.GetXSetField("Fname", 2) & " " & Left(Trim(.GetString(.GetOrdinal("MName"))), 100))
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("LName")) Then clsXlink.SetXSetField("Fname", 2, clsXlink.GetXSetField("Fname", 2) & " " & Left(Trim(.GetString(.GetOrdinal("Lname"))), 100))
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("addr1")) Then clsXlink.SetXSetField("Addr1", 3, Left(Trim(.GetString(.GetOrdinal("Addr1"))), 30)) Else clsXlink.SetXSetField("Addr1", 3, "")
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("addr2")) Then clsXlink.SetXSetField("Addr2", 3, Left(Trim(.GetString(.GetOrdinal("Addr2"))), 30)) Else clsXlink.SetXSetField("Addr2", 3, "")
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("city")) Then clsXlink.SetXSetField("City", 3, Left(Trim(.GetString(.GetOrdinal("City"))), 19)) Else clsXlink.SetXSetField("City", 3, "")
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("state")) Then clsXlink.SetXSetField("StateCd", 3, Left(Trim(.GetString(.GetOrdinal("State"))), 2)) Else clsXlink.SetXSetField("StateCd", 3, "")
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("ZipCode")) Then clsXlink.SetXSetField("ZipCd", 3, Left(Trim(.GetString(.GetOrdinal("ZipCode"))), 9)) Else clsXlink.SetXSetField("ZipCd", 3, "")
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("PrimaryPhone")) Then clsXlink.SetXSetField("URL", 4, Left(Trim(.GetString(.GetOrdinal("PrimaryPhone"))), 50))
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("Fax")) Then clsXlink.SetXSetField("URL", 5, Left(Trim(.GetString(.GetOrdinal("Fax"))), 50))
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("Email")) Then clsXlink.SetXSetField("URL", 6, Left(Trim(.GetString(.GetOrdinal("Email"))), 50))
                            If Not dataReader.IsDBNull(dataReader.GetOrdinal("Web")) Then clsXlink.SetXSetField("URL", 7, Left(Trim(.GetString(.GetOrdinal("Web"))), 50))

                        End While
                    End With
                End Using
            End If

        End If


        Return bReturn

    End Function

    ''' <summary>
    ''' Runs sXSET_GetVehicleStateInfo for the header and vehicle XSET IDs and returns the first
    ''' row's StateCd, or Nothing when there is no row; the caller then falls back to the
    ''' controlling state.
    ''' </summary>
    Private Function GetVehicleState(ByVal XSETID As Integer, ByVal XSETHeaderID As Integer) As String
        Dim sSQL As String = "sXSET_GetVehicleStateInfo " & XSETHeaderID.ToString & "," & XSETID.ToString
        Dim rs As ADODB.Recordset

        rs = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)

        If rs.RecordCount = 0 Then
            Return Nothing
        Else
            Return rs.Fields("StateCd").Value.ToString

        End If

    End Function


    ''' <summary>
    ''' Returns the print-configuration rows for a state and LOB as an updatable recordset. It falls
    ''' back to state 'XX' when the state has none, and returns the empty result when neither has
    ''' rows. The first row's FormType decides whether 'AF' rows are appended. A FormName filter
    ''' keeps one of two state-specific form variants.
    ''' </summary>
    Private Function FetchPrintConfig(ByVal sState As String, _
        ByVal sLOB As String) As ADODB.Recordset


        Dim rsPHXPrintConfig As ADODB.Recordset = New ADODB.Recordset
        Dim rsPHXAdditionalPrintConfig As ADODB.Recordset = New ADODB.Recordset
        Dim rsPHXPrintConfigInsert As ADODB.Recordset = New ADODB.Recordset
        rsPHXPrintConfig.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rsPHXPrintConfig.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        rsPHXPrintConfig.StayInSync = False
        rsPHXPrintConfig.Supports(ADODB.CursorOptionEnum.adUpdate)
        rsPHXPrintConfig.LockType = ADODB.LockTypeEnum.adLockBatchOptimistic
        rsPHXAdditionalPrintConfig.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rsPHXAdditionalPrintConfig.CursorType = ADODB.CursorTypeEnum.adOpenStatic

        Dim sSQL As String

        ' Quotes in the state and LOB are doubled before they are placed in the procedure call
        ' text.
        sSQL = " sPol_GetPrintConfig '" & Replace(sState, "'", "''") & "','" & Replace(sLOB, "'", "''") & "'"
        rsPHXPrintConfig = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
        'Get the Form config also for the Base LOBCd

        If rsPHXPrintConfig.RecordCount = 0 Then
            sSQL = " sPol_GetPrintConfig 'XX','" & Replace(sLOB, "'", "''") & "'"
            rsPHXPrintConfig = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
        End If
        ' An empty result is returned as is, unfiltered and not turned into an updatable copy.
        If rsPHXPrintConfig.RecordCount = 0 Then Return rsPHXPrintConfig

        ' Only the first row's FormType is examined. Types 1 and 4 get an updatable copy as is;
        ' types 2 and 3 also get every 'AF' row for the LOB appended.
        If rsPHXPrintConfig.Fields("FormType").Value = 1 Or _
            rsPHXPrintConfig.Fields("FormType").Value = 4 Then
            'Application Type form add updatable and Insert records here
            rsPHXPrintConfigInsert = MelviVan.CDatabase.GetUpdatableRecordSet(rsPHXPrintConfig, False)
        ElseIf rsPHXPrintConfig.Fields("FormType").Value = 3 _
            Or rsPHXPrintConfig.Fields("FormType").Value = 2 Then
            'Addon/Attachment Form Config
            sSQL = " sPol_GetPrintConfig 'AF','" & Replace(sLOB, "'", "''") & "'"
            rsPHXPrintConfigInsert = MelviVan.CDatabase.GetUpdatableRecordSet(rsPHXPrintConfig, False)
            rsPHXAdditionalPrintConfig = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
            While Not rsPHXAdditionalPrintConfig.EOF
                rsPHXPrintConfigInsert.AddNew()
                Dim i As Short
                ' Fields are copied by index, so the 'AF' result needs the same column order as
                ' the state result.
                For i = 0 To rsPHXPrintConfigInsert.Fields.Count - 1
                    rsPHXPrintConfigInsert.Fields(i).Value = rsPHXAdditionalPrintConfig.Fields(i).Value
                Next
                rsPHXAdditionalPrintConfig.MoveNext()
            End While
        End If
        'Filter 125FL1603

        If sState = "FL" Then
            ' FL keeps 125FL1603 and hides 125XX1603; every other state does the reverse. The
            ' filter stays on the returned recordset, so callers' RecordCount and navigation see
            ' the filtered view until they reset Filter.
            rsPHXPrintConfigInsert.Filter = "FormName<>'125XX1603'"
        Else
            rsPHXPrintConfigInsert.Filter = "FormName<>'125FL1603'"
        End If

        ' The source recordset is closed once the copy has been assigned as the result.
        FetchPrintConfig = rsPHXPrintConfigInsert
        If Not rsPHXPrintConfig Is Nothing Then
            rsPHXPrintConfig.Close()
            rsPHXPrintConfig = Nothing
        End If

    End Function

    Private Function GetFormTemplate(ByVal sFormNo As String, ByVal sStateProvCd As String, _
        ByVal sCompanyCd As String) As String
        Dim oParamNames() As String
        Dim oParamValues() As Object

        ReDim oParamNames(2) : ReDim oParamValues(2)

        oParamNames(0) = "@LOBCd"
        oParamNames(1) = "@StateProvCd"
        oParamNames(2) = "@CompanyCd"

        oParamValues(0) = sFormNo
        oParamValues(1) = sStateProvCd
        oParamValues(2) = sCompanyCd

        Try
            Using dataReader As SqlDataReader = _
                mclsAgency.DatabaseProxy.ExecuteReader("EXEC sPOL_GetFormTemplate @LOBCd, @StateProvCd, @CompanyCd", _
                                            oParamNames, _
                                            oParamValues)

                If dataReader.Read() Then
                    Return CStr(dataReader("TemplateName"))
                Else
                    Return Nothing
                End If

            End Using

        Catch ex As Exception

            Throw New Exception("CPrintAcord.GetFormTemplate: Unable to find template for form '" & sFormNo & "'" & vbCrLf & ex.ToString, ex)

        End Try

    End Function

    ''' <summary>
    ''' Prints ID cards and returns, as ASCII bytes, the name of the composite '.xepdf' copied into
    ''' the agency's data folder. Printing happens in the system temp folder; the temp placeholder,
    ''' its manifest and the temp '.xepdf' are deleted afterwards.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function PrintForm(ByVal bXSET As Byte(), ByVal ePrintType As enumPrintType, ByVal sParameters As String, _
                    ByVal rsPolicyHeader As ADODB.Recordset) As Byte()
        Dim clsServerFile As New CServerFile(mclsAgency)
        '--------------------------------------------------------------------------------------------------------
        'Purpose: Wrapper for printing complete forms or attachments (i.e. ID cards).
        '           Usually we want to return the name of the form printed, but ID cards are usually generated
        '           as a zip file to contain front/back format.  Therefore, we will skip the part that converts
        '           xforms to PDF and go straight to derived class.
        Dim bPDF As Byte() = Nothing
        Dim sFileName As String
        Dim sPath As String
        Dim intLOBID As Integer


        sFileName = System.IO.Path.GetFileName(System.IO.Path.GetTempFileName())
        sPath = mclsAgency.AgencyDirectory & "\data\" & sFileName
        Dim XEPDFfilename As String
        ' GetTempFileName created its file in GetTempPath, so tfileName is that very placeholder,
        ' which the deletes at the end remove.
        Dim tfileName As String = System.IO.Path.Combine(Path.GetTempPath, sFileName)
        intLOBID = Convert.ToInt32(rsPolicyHeader.Fields("PolLOBID").Value)
        ' PolLOBID 7, 21, 39 or 15 with PolState FL selects CIDCD; everything else selects IDCD.
        ' PrintFormToStream tests only 7 and 21.
        If (intLOBID = 7 Or intLOBID = 21 Or intLOBID = 39 Or intLOBID = 15) And
                rsPolicyHeader.Fields("PolState").Value.Equals("FL") Then
            bPDF = PrintPolicy(bXSET, "CIDCD", Nothing, False, Nothing, "", "", bPDF, tfileName, "", rsPolicyHeader, ePrintType, sParameters)
        Else
            bPDF = PrintPolicy(bXSET, "IDCD", Nothing, False, Nothing, "", "", bPDF, tfileName, "", rsPolicyHeader, ePrintType, sParameters)
        End If

        ' With no manifest this returns an empty string and the File.Copy below throws
        ' ArgumentException. An existing file of the same name in the data folder also makes Copy
        ' throw, since overwrite is not requested.
        XEPDFfilename = GenerateCompositePDF(tfileName)
        Dim PDFFilePath As String = Path.Combine(mclsAgency.AgencyDirectory, "data")
        PDFFilePath = Path.Combine(PDFFilePath, Path.GetFileName(XEPDFfilename))
        File.Copy(XEPDFfilename, PDFFilePath)
        File.Delete(XEPDFfilename)
        File.Delete(tfileName & ".manifest")
        File.Delete(tfileName)

        Return System.Text.Encoding.ASCII.GetBytes(Path.GetFileName(PDFFilePath))

    End Function

    ''' <summary>
    ''' Prints ID cards into the agency's data folder and returns the bytes of one numbered output
    ''' file instead of building a composite. '&lt;base&gt;.1' is read when it exists, otherwise
    ''' '&lt;base&gt;.2' is read without a check. The numbered files, the manifest and the
    ''' placeholder are not deleted here.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function PrintFormToStream(ByVal bXSET As Byte(), ByVal ePrintType As enumPrintType, ByVal sParameters As String, _
                    ByVal rsPolicyHeader As ADODB.Recordset) As Byte()
        Dim clsServerFile As New CServerFile(mclsAgency)
        Dim bPDF As Byte() = Nothing
        Dim sFileName As String
        Dim tempDirectory As String
        Dim fileNumber As String
        Dim fileToRead As String
        Dim intLOBID As Integer

        sFileName = System.IO.Path.GetFileName(System.IO.Path.GetTempFileName())
        tempDirectory = "\data\"
        Dim sPath As String = mclsAgency.AgencyDirectory & tempDirectory & sFileName

        intLOBID = Convert.ToInt32(rsPolicyHeader.Fields("PolLOBID").Value)
        ' Only PolLOBID 7 or 21 with PolState FL selects CIDCD here.
        If (intLOBID = 7 Or intLOBID = 21) And
                rsPolicyHeader.Fields("PolState").Value.Equals("FL") Then
            bPDF = PrintPolicy(bXSET, "CIDCD", Nothing, False, Nothing, "", "", bPDF, sPath, "", rsPolicyHeader, ePrintType, sParameters)
        Else
            bPDF = PrintPolicy(bXSET, "IDCD", Nothing, False, Nothing, "", "", bPDF, sPath, "", rsPolicyHeader, ePrintType, sParameters)
        End If

        ' Example: temp name 'tmp1A2B.tmp' is checked as AgencyDirectory\data\tmp1A2B.1, and
        ' '\data\tmp1A2B.1' or '\data\tmp1A2B.2' is handed to ReadFile.
        Dim basefilename As String = Path.GetFileNameWithoutExtension(sFileName)
        fileNumber = ".1"
        Dim PDFFilePath As String = Path.Combine(mclsAgency.AgencyDirectory, "data")
        Dim fileCheck As String = basefilename & fileNumber
        fileCheck = Path.Combine(PDFFilePath, fileCheck)
        If Not File.Exists(fileCheck) Then
            fileNumber = ".2"
        End If
        fileToRead = tempDirectory & basefilename & fileNumber
        Return clsServerFile.ReadFile(fileToRead)
    End Function


    Private Function GetProfile(ByVal iEntityID As Integer, iProfileID As Integer) As SqlDataReader
        Dim command As New SqlCommand

        Try
            With command
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sPOL_GetProfileData"
                .Parameters.Add("@ProfileID", SqlDbType.Int).Value = iProfileID
            End With

            Return mclsAgency.DatabaseProxy.ExecuteReader(command)

        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try

    End Function

    Private Function GetBranchAddress(ByVal iEntityID As Integer, iProfileID As Integer) As SqlDataReader
        Dim command As New SqlCommand

        Try
            With command
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sPOL_GetBranchAddress"
                .Parameters.Add("@ActBranchID", SqlDbType.Int).Value = iProfileID
            End With

            Return mclsAgency.DatabaseProxy.ExecuteReader(command)

        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
    End Function

End Class
