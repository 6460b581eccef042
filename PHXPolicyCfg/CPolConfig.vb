Option Strict Off
Option Explicit On
Imports System.Collections.Specialized
Imports BelnoBex
Imports MelviVan
Imports ZENNEZO
Imports TalleVo
Imports ADODB

<CLSCompliant(False)> _
Partial Public Class CPolConfig

	' File paths for config files
    Private msConversionTFilePath As String
    ''' <summary>
    ''' The conversion archive supplies configuration items, NodeDef and LOBNode. The printing
    ''' archive is read only by getPrintConfig.
    ''' </summary>
    Private msPrintingTFilePath As String

	Private mclsDatabase As CDatabase

	Private mbytaNodeDef() As Byte
	''' <summary>
	''' Separate lock objects let NodeDef and LOBNode load independently of each other.
	''' </summary>
	Private mobjNodeDefLock As New Object

	' .lobnode cache
	Private mbytaLOBNode() As Byte
	Private mobjLOBNodeLock As New Object

	''' <summary>
	''' mclsAL3ConfigCache is also the lock object for its own double-checked load in GetAL3Config.
	''' </summary>
	Private mclsAL3ConfigCache As New CSimpleCache(10)
	Private mclsAL3MappingCache As New CSimpleCache(10)
	Private mclsAL3StructCache As New CSimpleCache(10)
	Private mclsAL3HierarchyCache As New CSimpleCache(10)
	Private mclsSplitStructCache As New CSimpleCache(10)
	Private mclsXSETStructCache As New CSimpleCache(10)
	Private mclsXMLConfigCache As New CSimpleCache(10)

	''' <summary>
	''' Selects which code list procedure getCodeList runs.
	''' </summary>
	Public Enum enumProcessType
		eptAL3Conversion
		eptXFormAndPrint
		eptXMLConversion
		' Names the policy engine uses
		None = eptAL3Conversion
		eptXSET = eptXFormAndPrint
	End Enum

	' ******************************************************************************************
    ' Name        New
    '
    ' Description Accepts an initialized clsDatabase object (pre-allocated).
    '
    ' Parameters  THe 3 needed file/connectionstring locations.
    '
    ' Returns
    '
    ' ******************************************************************************************
    '
    Public Sub New(ByVal sConversionTFilePath As String, ByVal sPrintingTFilePath As String, _
       ByVal clsDatabase As CDatabase)

        ' Only Nothing is rejected; empty strings are accepted.
        If (sConversionTFilePath Is Nothing) Then
            Throw New ArgumentException("CPolConfig.New: sConversionTFilePath must not be null")
        End If

		If (sPrintingTFilePath Is Nothing) Then
            Throw New ArgumentException("CPolConfig.New: sPrintingTFilePath must not be null")
        End If

		If clsDatabase Is Nothing Then
			Throw New ArgumentException("CPolConfig.New: clsDatabase must not be null")
		End If

        msConversionTFilePath = sConversionTFilePath
		msPrintingTFilePath = sPrintingTFilePath
		' The supplied CDatabase is kept by reference, so it is shared with the caller.
		mclsDatabase = clsDatabase
    End Sub

	' ******************************************************************************************
	' Name        New
	'
	' Description The constructor.
	'
	' Parameters  THe 3 needed file/connectionstring locations.
	'
	' Returns
	'
	' ******************************************************************************************
	'
	Public Sub New(ByVal sConversionTFilePath As String, ByVal sPrintingTFilePath As String, _
		ByVal sConnectionString As String)

        If (sConversionTFilePath Is Nothing) Then
            Throw New ArgumentException("CPolConfig.New: sConversionTFilePath must not be null")
        End If

		If (sPrintingTFilePath Is Nothing) Then
			Throw New ArgumentException("CPolConfig.New: sPrintingTFilePath must not be null")
		End If

		If (sConnectionString Is Nothing) Then
			Throw New ArgumentException("CPolConfig.New: sConnectionString must not be null")
		End If

		msConversionTFilePath = sConversionTFilePath
		msPrintingTFilePath = sPrintingTFilePath
		' This overload creates its own CDatabase from the connection string.
		mclsDatabase = New CDatabase(sConnectionString)
	End Sub




	' ******************************************************************************************
    ' Name        Property GetNodeDef
    '
    ' Description Returns the cached NodeDef as a recordset, loading it on first use.
    '
    ' Parameters
    '
    ' Returns     recordset
    '
    ' ******************************************************************************************
    '
    Public ReadOnly Property GetNodeDef() As Recordset
        Get
            Dim bytTempNodeDef() As Byte
			bytTempNodeDef = Nothing

			SyncLock mobjNodeDefLock
				' Validate NodeDef cache
				If mbytaNodeDef Is Nothing Then
					bytTempNodeDef = OpenNodeDef()
					' A Nothing result leaves the cache empty, so a missing NodeDef document is
					' looked up again on the next call instead of being remembered as absent.
					If ((mbytaNodeDef Is Nothing) And (bytTempNodeDef IsNot Nothing)) Then
						mbytaNodeDef = bytTempNodeDef
					End If
				End If

				' Each call builds a new recordset from the cached bytes, so callers never share a
				' cursor or filter.
				Return CADOConverter.AdtgBytesToRecordset(mbytaNodeDef)
			End SyncLock

        End Get
    End Property

	' ******************************************************************************************
	' Name        Property LOBNode
	'
	' Description Returns the cached LOBNode as a recordset, loading it on first use.
	'
	' Parameters
	'
	' Returns     recordset
	'
	' ******************************************************************************************
	'
	Public ReadOnly Property LOBNode() As Recordset
		Get
			Dim bytTempLOBNode() As Byte
			bytTempLOBNode = Nothing

			SyncLock mobjLOBNodeLock
				' Validate LOBNode cache
				If mbytaLOBNode Is Nothing Then
					bytTempLOBNode = OpenLOBNode()
					' Same rule as NodeDef: a Nothing result is not cached, and each call gets its
					' own recordset.
					If ((mbytaLOBNode Is Nothing) And (bytTempLOBNode IsNot Nothing)) Then
						mbytaLOBNode = bytTempLOBNode
					End If
				End If

				Return CADOConverter.AdtgBytesToRecordset(mbytaLOBNode)
			End SyncLock

		End Get
	End Property

	' ******************************************************************************************
	' Name        GetAL3Config
	'
	' Description Based on the CompanyGroupprofileID  provided it will retrieve the
	'             mapping configuration file for that CompanyGroup.  Rules that were pre-converted
	'             and stored in the database will be inserted into the configuration file.
	'             i.e.PreserveinDescomment rules will be inserted into the Preservedescomment value
	'             and the code values will be separated by a ':'.
	'
	' Parameters  Profile ID of the Carrier being processed.
	'
	' Returns     CAL3Config contains stucture and list
	'
	' ******************************************************************************************
	'

	Public Function GetAL3Config(ByVal iCompanyGroupProfileID As Integer _
	, ByVal eTransactionType As ZENNEZO.CAL3Config.enumTransactionType _
	, Optional ByVal sLOB As String = "" _
	, Optional ByVal sLOBType As String = "" _
	, Optional ByVal sStateCd As String = "" _
	, Optional ByVal sCompanyID As String = "" _
	, Optional ByVal sNAICCd As String = "") As ZENNEZO.CAL3Config

		Dim clsAL3Config As ZENNEZO.CAL3Config
		Dim sConfigKey As String

		' Set config key
		sConfigKey = iCompanyGroupProfileID.ToString + ":" + eTransactionType.ToString + ":" + sLOB + ":" + sLOBType + ":" + sStateCd + ":" + sCompanyID + ":" + sNAICCd

		' Retrieve from cache
		clsAL3Config = CType(mclsAL3ConfigCache(sConfigKey), ZENNEZO.CAL3Config)

		' If not in cache, build it
		If clsAL3Config Is Nothing Then

			' Synchronize
			SyncLock mclsAL3ConfigCache

				' Checked again under the lock because another thread may have loaded and added
				' the same key between the unlocked read and taking the lock. A Nothing result is
				' not cached, so the next call tries the load again.
				clsAL3Config = CType(mclsAL3ConfigCache(sConfigKey), ZENNEZO.CAL3Config)
				
				' If still not in cache
				If clsAL3Config Is Nothing Then

					' Load
					clsAL3Config = LoadAL3Config(iCompanyGroupProfileID, eTransactionType, sLOB, sLOBType, sStateCd, sCompanyID, sNAICCd)

					' Add to cache if not nothing
					If clsAL3Config IsNot Nothing Then mclsAL3ConfigCache.Add(sConfigKey, clsAL3Config)

				End If

			End SyncLock

		End If

		' Return
		GetAL3Config = clsAL3Config

	End Function




	' ******************************************************************************************
	' Name        GetAL3Mapping
	'
	' Description Returns the AL3 mapping configuration as a recordset.
	'
	' Parameters  sProcessName, sLOB, sCompanyCode
	'
	' Returns     recordset
	'
	' ******************************************************************************************
	'
	Public Function GetAL3Mapping(ByVal sProcessName As String _
        , Optional ByVal sLOB As String = "" _
        , Optional ByVal sCompanyCode As String = "") As Recordset

		Dim bytaMapping() As Byte
		Dim recMapping As Recordset

		bytaMapping = Nothing
		recMapping = Nothing


        bytaMapping = GetPolConfigBytes(sProcessName, sLOB, sCompanyCode)

		recMapping = CADOConverter.AdtgBytesToRecordset(bytaMapping)

		' Return result
		GetAL3Mapping = recMapping

	End Function

	' ******************************************************************************************
	' Name        GetAL3Struct
	'
	' Description Returns stream of the AL3 Structure
	'
	' Parameters  Process name, LOB and company code of the configuration item
	'
	' Returns     Array of the .XST File
	'
	' ******************************************************************************************
	'
	Public Function GetAL3Struct(ByVal sProcessName As String _
        , Optional ByVal sLOB As String = "" _
        , Optional ByVal sCompanyCode As String = "") As Byte()

        Return GetPolConfigBytes(sProcessName, sLOB, sCompanyCode)

    End Function

    Public Function getAL3Hierarchy(ByVal sProcessName As String, ByVal sLob As String, Optional ByVal sCompanyCode As String = "") As Recordset

		Dim bytConfig() As Byte
		Dim recConfig As Recordset

		bytConfig = Nothing
		recConfig = Nothing


		bytConfig = GetPolConfigBytes(sProcessName, sLob, sCompanyCode)

		recConfig = CADOConverter.AdtgBytesToRecordset(bytConfig)

		' Return result
		getAL3Hierarchy = recConfig


    End Function

    Public Function getSplitStruct(ByVal sProcessName As String, ByVal sLob As String, Optional ByVal sCompanyCode As String = "") As Recordset

		Dim bytConfig() As Byte
		Dim recConfig As Recordset

		bytConfig = Nothing
		recConfig = Nothing

        bytConfig = GetPolConfigBytes(sProcessName, sLob, sCompanyCode)

		recConfig = CADOConverter.AdtgBytesToRecordset(bytConfig)

		' Return result
		getSplitStruct = recConfig

    End Function

    Public Function GetXSetStruct(ByVal sProcessName As String, ByVal sLob As String, Optional ByVal sCompanyCode As String = "") As Byte()

		Dim bytXSet() As Byte

		bytXSet = GetPolConfigBytes(sProcessName, sLob, "")

		' Return
		GetXSetStruct = bytXSet

    End Function

    Public Function getXset(ByVal sProcessName As String, ByVal sLob As String) As CXSet
        Dim bytConfig() As Byte = Nothing
        Dim xXset As CXSet = Nothing

		bytConfig = GetPolConfigBytes(sProcessName, sLob, "")

		' GetPolConfigBytes throws when the configuration item or its document is missing. This
		' branch is skipped only when the document contents are Nothing.
		If Not (bytConfig Is Nothing) Then
			Dim xDB As New CXDB()
			' The converter is initialised with a fresh recordset built from the cached NodeDef
			' bytes.
			xDB.Initialize(GetNodeDef)
			xXset = xDB.BytesToXSet(bytConfig)
		End If

		' Return
		Return xXset

    End Function

    Public Function getXMLConfig(ByVal sProcessName As String, ByVal sLob As String, Optional ByVal sCompanyCode As String = "") As Recordset

		Dim bytConfig() As Byte
		Dim recConfig As Recordset

		bytConfig = Nothing
		recConfig = Nothing

		bytConfig = GetPolConfigBytes(sProcessName, sLob, sCompanyCode)

		recConfig = CADOConverter.AdtgBytesToRecordset(bytConfig)

		Return recConfig

	End Function


	' ******************************************************************************************
    ' Name        getPrintConfig
    '
    ' Description Returns the Acord forms to be printed
    '
    ' Parameters  Print configuration recordset, company code
    '
    ' Returns     ListDictionary of form file names and their contents
    '
    ' ******************************************************************************************
    '

    Public Function getPrintConfig(ByVal rsPrintConfig As Recordset, ByVal sCompanyCode As String) As ListDictionary

		Dim arrPrintConfig As New ListDictionary
		Dim sTarget As String 'stores the FormType
		Dim sLobCode As String
		Dim sAssociatedFile As String
		Dim bytDocFile() As Byte = Nothing
		Dim sState As String
		Dim sLookupState As String
		Dim sForm As String

		Dim sXslt As String = ""
		Dim m_stream As ADODB.Stream = Nothing
		Dim rsTemp As Recordset
		Dim clsTFile As CSISDBArchive
		Dim iDocID As Integer

		arrPrintConfig.Clear()

		bytDocFile = Nothing
		rsTemp = New Recordset
		sTarget = 1
		sAssociatedFile = ""
		sXslt = ""

		Try
			' The printing archive is opened once and used for every lookup below. An open failure
			' is rethrown with the cause as the inner exception.
			clsTFile = CSISDBArchive.OpenArchive(Me.msPrintingTFilePath)
		Catch ex As Exception
            Throw New Exception("PhxPolConfig.CPolConfig.GetPrintConfig: can not open the Printing TFile:", ex)
		End Try

		'Variables
		sLobCode = rsPrintConfig.Fields("LOBCd").Value 'fetched from lobroutingconfig
		sState = rsPrintConfig.Fields("StateCd").Value 'fetched from lobroutingconfig
		'This check is to see if there any Associated State- data is sorted on FormTYpe, RowType
		rsPrintConfig.Filter = "RowType='P'"

		If rsPrintConfig.RecordCount > 0 Then
			'Set the Formtype to that of the Primary Form
			sTarget = rsPrintConfig.Fields("FormType").Value
			' Filter 0 is adFilterNone, which restores all rows for the loops in cases 2 and 3.
			' The reset only happens when a primary row exists, and only then can cases 2 and 3 be
			' reached.
			rsPrintConfig.Filter = 0
		End If

		' sTarget is a String holding "1" or the FormType of the primary row. Under Option Strict
		' Off it is converted for the numeric cases, and when no primary row exists it stays 1.
		Select Case sTarget

			Case 1 ' If the rpint config for that the LOB and State is in single FileName, then call this
				'Select the Configuration row
				sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '" & QuoteSql(sState) & "','" & QuoteSql(sCompanyCode) & "'"
				' The company-specific lookup runs first. When it returns no rows, the same lookup
				' is repeated without the company argument.
				rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
				If rsTemp.RecordCount <= 0 Then
					sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '" & QuoteSql(sState) & "'"
					rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
				End If
				While Not rsTemp.EOF
					sAssociatedFile = rsTemp.Fields("AssociatedFileName").Value
					iDocID = clsTFile.GetCurrentDocumentID(sAssociatedFile)
					If (iDocID > 0) Then

						'extract the tfile Contents to memory
                        'Pusht everything that matches into the dictionary

						' check associated file name
						' convert to stream if doc file, load as is if other
                        If InStr(rsTemp.Fields("AssociatedFileName").Value, ".pdf", CompareMethod.Text) > 0 Then
                            ' A name containing ".pdf" in any letter case is added as raw bytes.
                            ' Every other file is added as a positioned ADO stream.
                            bytDocFile = clsTFile.GetDocument(iDocID).Contents
                            ' ListDictionary.Add throws on a key already present. Keys are trimmed
                            ' file names, so names differing only by surrounding spaces collide.
                            arrPrintConfig.Add(Trim(rsTemp.Fields("AssociatedFileName").Value), bytDocFile)
                        Else
                            m_stream = GetStreamFromByte(clsTFile.GetDocument(iDocID).Contents)
                            arrPrintConfig.Add(Trim(sAssociatedFile), m_stream)
                        End If
                    End If

                    iDocID = 0
					rsTemp.MoveNext()
				End While


			' Walks every print-config row, each supplying its own LOB code. Only CPKGE and INMRC
			' are looked up under FL; the rest use the generic XX state.
			Case 2 'If the rprint config for the form to print is multiple primary forms, then call this
				While Not (rsPrintConfig.EOF)
					sLobCode = rsPrintConfig.Fields("LOBCd").Value
                    If (sState = "FL") And ((sLobCode = "CPKGE") Or (sLobCode = "INMRC")) Then
                        sLookupState = "FL"
                    Else
                        sLookupState = "XX"
                    End If

                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '" & QuoteSql(sLookupState) & "','" & _
                    QuoteSql(sCompanyCode) & "'"

                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
					If rsTemp.RecordCount <= 0 Then
						sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '" & QuoteSql(sLookupState) & "'"
						rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
					End If
					While Not rsTemp.EOF
						sAssociatedFile = rsTemp.Fields("AssociatedFileName").Value
						iDocID = clsTFile.GetCurrentDocumentID(sAssociatedFile)
						If (iDocID > 0) Then

							'extract the tfile Contents to memory
                            ' convert to stream if doc file, load as is if other
                            If InStr(rsTemp.Fields("AssociatedFileName").Value, ".pdf", CompareMethod.Text) > 0 Then
                                bytDocFile = clsTFile.GetDocument(iDocID).Contents
                                ' The same template can be listed under several LOBs. The Contains
                                ' check keeps the first copy and avoids the duplicate-key
                                ' exception from Add.
                                If arrPrintConfig.Contains(Trim(rsTemp.Fields("AssociatedFileName").Value)) = False Then
                                    arrPrintConfig.Add(Trim(rsTemp.Fields("AssociatedFileName").Value), bytDocFile)
                                End If
                            Else
                                m_stream = GetStreamFromByte(clsTFile.GetDocument(iDocID).Contents)
                                If arrPrintConfig.Contains(Trim(sAssociatedFile)) = False Then
                                    arrPrintConfig.Add(Trim(sAssociatedFile), m_stream)
                                End If
                            End If

                        End If

						iDocID = 0
						rsTemp.MoveNext()
					End While
					rsPrintConfig.MoveNext()
				End While


			' Primary forms come from the LOB and state lookup in the first loop. Non-primary
			' forms come from a second lookup below.
			Case 3 'If the rprint config for the form to print is primary and associated, then call this

				sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '" & QuoteSql(sState) & "','" & _
				QuoteSql(sCompanyCode) & "'"

				rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
				If rsTemp.RecordCount <= 0 Then
					sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '" & QuoteSql(sState) & "'"
					rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
				End If



				While Not rsTemp.EOF
					sAssociatedFile = rsTemp.Fields("AssociatedFileName").Value

                    sForm = UCase(sAssociatedFile)


                    ' The form name is the upper-cased file name with these extensions removed,
                    ' for example "ABC.FM" becomes "ABC", so it can be matched against FormName.
                    ' Replace removes the text anywhere in the name, not only at the end.
                    sForm = Replace(sForm, ".PDF", "")
                    sForm = Replace(sForm, ".SM", "")
                    sForm = Replace(sForm, ".SC", "")
                    sForm = Replace(sForm, ".FM", "")
                    '***********************************************************************************************************************************
                    'This is a custom fix to pick the PDF file along with the associated pagemarkup file selecting alone is a bug
                    '***********************************************************************************************************************************
                    If ((sLobCode = "PPKGE") And ((Left(UCase(sAssociatedFile), 4)) = "P090") And ((Right(UCase(sAssociatedFile), 3)) = ".FM")) Then
                        Dim sPDFFile As String
                        sPDFFile = UCase(sAssociatedFile)

                        ' For example "P090AB.FM" becomes "P090AB.PDF" and then "090AB.PDF". The
                        ' PDF counterpart is looked up without the first character.
                        sPDFFile = Replace(sPDFFile, ".FM", ".PDF")
                        sPDFFile = Mid(sPDFFile, 2)

                        iDocID = clsTFile.GetCurrentDocumentID(sPDFFile)

                        bytDocFile = clsTFile.GetDocument(iDocID).Contents
                        arrPrintConfig.Add(sPDFFile, bytDocFile)

                    End If

                    '*****************
                    iDocID = clsTFile.GetCurrentDocumentID(sAssociatedFile)


                    If (iDocID > 0) Then
                        ' Restricts the print configuration to this form's row. This first pass
                        ' adds only rows whose RowType is P (none when the form has no row).
                        rsPrintConfig.Filter = "FormName='" & sForm & "'"
                        If Not rsPrintConfig.EOF AndAlso (rsPrintConfig.Fields("RowType").Value = "P") Then
                            'extract the tfile Contents to memory
                            ' convert to stream if doc file, load as is if other
                            If InStr(rsTemp.Fields("AssociatedFileName").Value, ".pdf", CompareMethod.Text) > 0 Then
                                bytDocFile = clsTFile.GetDocument(iDocID).Contents
                                arrPrintConfig.Add(Trim(rsTemp.Fields("AssociatedFileName").Value), bytDocFile)
                            Else
                                m_stream = GetStreamFromByte(clsTFile.GetDocument(iDocID).Contents)
                                arrPrintConfig.Add(Trim(sAssociatedFile), m_stream)
                            End If

                        End If
                        rsPrintConfig.Filter = 0
                    End If
                    iDocID = 0
                    rsTemp.MoveNext()
                End While
                '*******UMB and CGL Fixes for requirement to print US 130 and US 125 respectively when State is FL********
                If ((sLobCode = "WORK") And (sState = "FL")) Then
                    ' For FL on these LOBs the lookup uses '%' as the state, then an ADO filter
                    ' keeps or drops specific file names. Any other LOB or state uses the generic
                    ' XX state.
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName Like '045*' Or AssociatedFileName Like '130" & sState & "*'"
                ElseIf ((sLobCode = "CGL") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName <> '125XX1603.FM' And AssociatedFileName <> '125XX1603.SM' And AssociatedFileName <> '125XX1603.PDF' And AssociatedFileName <> '125XX1603.SC'" + _
                    "And AssociatedFileName <> '126XX1609.FM' And AssociatedFileName <> '126XX1609.SM' And AssociatedFileName <> '126XX1609.PDF' And AssociatedFileName <> '126XX1609.SC'"
                ElseIf ((sLobCode = "CUMBR") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName <> '125XX1603.FM' And AssociatedFileName <> '125XX1603.SM' And AssociatedFileName <> '125XX1603.PDF' And AssociatedFileName <> '125XX1603.SC'" + _
                    "And AssociatedFileName <> '131XX1312.FM' And AssociatedFileName <> '131XX1312.SM' And AssociatedFileName <> '131XX1312.PDF' And AssociatedFileName <> '131XX1312.SC'"
                ElseIf ((sLobCode = "EDP") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName <> '125XX1603.FM' And AssociatedFileName <> '125XX1603.SM' And AssociatedFileName <> '125XX1603.PDF' And AssociatedFileName <> '125XX1603.SC'" + _
                    "And AssociatedFileName <> '148XX1309.FM' And AssociatedFileName <> '148XX1309.SM' And AssociatedFileName <> '148XX1309.PDF' And AssociatedFileName <> '148XX1309.SC'"
                ElseIf ((sLobCode = "EQPFL") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName <> '125XX1603.FM' And AssociatedFileName <> '125XX1603.SM' And AssociatedFileName <> '125XX1603.PDF' And AssociatedFileName <> '125XX1603.SC'" + _
                    "And AssociatedFileName <> '146XX1309.FM' And AssociatedFileName <> '146XX1309.SM' And AssociatedFileName <> '146XX1309.PDF' And AssociatedFileName <> '146XX1309.SC'"
                ElseIf ((sLobCode = "AUTOB") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName Like '045*' Or AssociatedFileName Like '125FL*' Or AssociatedFileName Like '129XX*' Or AssociatedFileName Like '163XX*' Or AssociatedFileName Like '127XX*' Or AssociatedFileName Like '823XX*'"
                ElseIf ((sLobCode = "GARAG") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName Like '045*' Or AssociatedFileName Like '125FL*' Or AssociatedFileName Like '163XX*' Or AssociatedFileName Like '128XX*' Or AssociatedFileName Like '823XX*'"
                ElseIf ((sLobCode = "PROP") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName <> '125XX1603.FM' And AssociatedFileName <> '125XX1603.SM' And AssociatedFileName <> '125XX1603.PDF' And AssociatedFileName <> '125XX1603.SC'" + _
                    "And AssociatedFileName <> '140XX1412.FM' And AssociatedFileName <> '140XX1412.SM' And AssociatedFileName <> '140XX1412.PDF' And AssociatedFileName <> '140XX1412.SC'"
                ElseIf ((sLobCode = "INMRC") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName <> '125XX1603.FM' And AssociatedFileName <> '125XX1603.SM' And AssociatedFileName <> '125XX1603.PDF' And AssociatedFileName <> '125XX1603.SC'"
                ElseIf ((sLobCode = "CPKGE") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName <> '125XX1603.FM' And AssociatedFileName <> '125XX1603.SM' And AssociatedFileName <> '125XX1603.PDF' And AssociatedFileName <> '125XX1603.SC'"
                ElseIf ((sLobCode = "OTHRC") And (sState = "FL")) Then
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', '%','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                    rsTemp.Filter = "AssociatedFileName <> '125XX1603.FM' And AssociatedFileName <> '125XX1603.SM' And AssociatedFileName <> '125XX1603.PDF' And AssociatedFileName <> '125XX1603.SC'"
                Else
                    sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', 'XX','" & _
                    QuoteSql(sCompanyCode) & "'"
                    rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
                End If

				' RecordCount honours the filter just applied. A filter that leaves no rows
				' therefore also falls back to the XX lookup without a company.
				If rsTemp.RecordCount <= 0 Then
					sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', '" & QuoteSql(sLobCode) & "', 'XX'"
					rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
				End If
				While Not rsTemp.EOF
					sAssociatedFile = rsTemp.Fields("AssociatedFileName").Value

                    sForm = UCase(sAssociatedFile)

                    sForm = Replace(sForm, ".PDF", "")
                    sForm = Replace(sForm, ".SM", "")
                    sForm = Replace(sForm, ".SC", "")
                    sForm = Replace(sForm, ".FM", "")

                    iDocID = clsTFile.GetCurrentDocumentID(sAssociatedFile)

                    rsPrintConfig.Filter = "FormName='" & sForm & "'"
                    ' The second pass adds only non-primary forms, and only PDF files; a form with
                    ' no row in the print configuration is left out. Primary forms were added in
                    ' the first pass.
                    If Not rsPrintConfig.EOF AndAlso (rsPrintConfig.Fields("RowType").Value <> "P") Then
                        If (iDocID > 0) Then

                            'extract the tfile Contents to memory
                            If InStr(rsTemp.Fields("AssociatedFileName").Value, ".pdf", CompareMethod.Text) > 0 Then

                                bytDocFile = clsTFile.GetDocument(iDocID).Contents
                                ' Add throws if this name was already added earlier in the method.
                                arrPrintConfig.Add(Trim(rsTemp.Fields("AssociatedFileName").Value), bytDocFile)

                            End If
                        End If
                    End If
                    ' Cleared on every iteration so the next FormName filter starts from all rows.
                    rsPrintConfig.Filter = 0
                    iDocID = 0
                    rsTemp.MoveNext()
                End While

		End Select


		'This is the code to add the BLank page at the end of the report
		sXslt = "EXEC sPol_GetPolConfig 'ACORDPRINT', 'BLANK', 'BL'"
		' Runs after every case. ListDictionary enumerates in insertion order, so the blank page
		' templates come out last.
		rsTemp = mclsDatabase.OpenADORecordset(sXslt, False)
		While Not rsTemp.EOF
			sAssociatedFile = rsTemp.Fields("AssociatedFileName").Value

			iDocID = clsTFile.GetCurrentDocumentID(sAssociatedFile)
			If (iDocID > 0) Then

				'extract the tfile Contents to memory
                ' convert to stream if doc file, load as is if other
                If InStr(rsTemp.Fields("AssociatedFileName").Value, ".pdf", CompareMethod.Text) > 0 Then
                    bytDocFile = clsTFile.GetDocument(iDocID).Contents
                    arrPrintConfig.Add(Trim(rsTemp.Fields("AssociatedFileName").Value), bytDocFile)
                Else
                    m_stream = GetStreamFromByte(clsTFile.GetDocument(iDocID).Contents)
                    arrPrintConfig.Add(Trim(sAssociatedFile), m_stream)
                End If

            End If

            iDocID = 0
			rsTemp.MoveNext()
		End While


		getPrintConfig = arrPrintConfig


	End Function

	' ******************************************************************************************
    ' Name        getCodeList
    '
    ' Description Returns Recordset containing the LOB related Config values
    '
    ' Parameters  LOBCode, State, CompanyID, ProcessType
    '
    ' Returns     recordset
    '
    ' ******************************************************************************************
    '
    Public Function getCodeList(ByVal sLOBCode As String, ByVal sStateCD As String, ByVal sCompanyID As String, ByVal iProcess As enumProcessType) As Recordset

		Dim cmdCodeList As New ADODB.Command
		Dim rsCodeList As Recordset

		With cmdCodeList

			' A value outside the three enum members leaves CommandText unset.
			Select Case iProcess
				Case enumProcessType.eptAL3Conversion
					.CommandText = "sPOL_AL3CodeList"
				Case enumProcessType.eptXFormAndPrint
					.CommandText = "sPOL_LOBCodeList"
				Case enumProcessType.eptXMLConversion
					.CommandText = "sPOL_XMLCodeList"
			End Select

			.CommandType = CommandTypeEnum.adCmdStoredProc
			' The declared sizes are LOB up to 6 characters, state a fixed 2 characters and
			' company up to 4 characters.
			.Parameters.Append(.CreateParameter("@LOBCode", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 6))
			.Parameters(0).Value = sLOBCode
			.Parameters.Append(.CreateParameter("@StateCode", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 2))
			.Parameters(1).Value = sStateCD
			' The company parameter is appended only when it is non-blank, so the procedures are
			' called with two or three parameters.
			If Len(Trim(sCompanyID)) > 0 Then
				.Parameters.Append(.CreateParameter("@CompanyCode", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 4))
				.Parameters(2).Value = sCompanyID
			End If
		End With

		rsCodeList = mclsDatabase.OpenADOCommand(cmdCodeList, True)

		' An empty result is raised as an error instead of being returned.
		If rsCodeList.EOF Then
			Throw New Exception("Empty Codelist.")
		End If

		Return rsCodeList

	End Function

	' ******************************************************************************************
	' Name        getLobCodeList
	'
	' Description Return the LOB code list needed
	'
	'	Returns     recordset
	'
	' ******************************************************************************************
	'
	Public Function getLOBCodeList(ByVal sLOBCode As String) As Recordset

		Dim cmdCodeList As New ADODB.Command
		Dim rsCodeList As Recordset

		With cmdCodeList

			.CommandText = "sPOL_LOBCodeMapping"
			.CommandType = CommandTypeEnum.adCmdStoredProc
			.Parameters.Append(.CreateParameter("@LOBCode", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 6))
			.Parameters(0).Value = sLOBCode

		End With

		rsCodeList = mclsDatabase.OpenADOCommand(cmdCodeList, True)

		' An empty mapping is raised as an error instead of being returned.
		If rsCodeList.EOF Then
			Throw New Exception("Empty LOB Code Mapping")
		End If

		Return rsCodeList

	End Function

	' ******************************************************************************************
	' Name        GetStreamFromByte
	'
	' Description get a binary ADO stream of a byte array
	'
	' Parameters  The byte array
	'
	' Returns     The ADO Stream from bytes
	'
	' ******************************************************************************************
	'
	Private Function GetStreamFromByte(ByVal bData() As Byte) As ADODB.Stream

		Dim rs As Recordset
		Dim loStream As ADODB.Stream
		rs = New Recordset
		' The stream must be binary before Open and Write, because it receives a byte array.
		loStream = New ADODB.Stream

		' Set the stream type to binary.
		'
		loStream.Type = ADODB.StreamTypeEnum.adTypeBinary

		' Open the stream.

		loStream.Open()

		' Write binary data to the stream object.
		loStream.Write(bData)

		' Position to the start of the stream.
		loStream.Position = 0

		' Position was reset to 0 because Write leaves it at the end. Without that reset a reader
		' would start past the data.
		Return loStream

	End Function

	' ******************************************************************************************
	' Name        GetPolConfigBytes
	'
	' Description should be the entry point for all operational methods of this class or external
	'			  callers (i.e. procedure gathers the .fm and .sc files for XFormAndPrint).
	'
	' Parameters  The ProcessName and LOBCD and CompanyCode for the process
	'
	' Returns     The byte array
	'
	' ******************************************************************************************
	'
	Private Function GetPolConfigBytes(ByVal sProcessName As String, ByVal sLOBCd As String, ByVal sCompanyCode As String) As Byte()

		Dim rsConfig As Recordset = Nothing
		Dim sSQLQuery As String
		Dim sAssociatedFileName As String


		Try

			' Only the process name and LOB are sent to the procedure. sCompanyCode appears only
			' in the error messages, and only the first returned row is used.
			sSQLQuery = "EXEC sPol_GetPolConfig '" & QuoteSql(sProcessName) & "', '" & QuoteSql(sLOBCd) & "'"

			'Open the configuration Recordset
			rsConfig = mclsDatabase.OpenADORecordset(sSQLQuery, False)

			'If we found something, then attempt to get the indicated TFile file
			If Not (rsConfig.EOF) Then
				'Assume the AssociatedFileName is the same as the manuscript TFile file name
				sAssociatedFileName = rsConfig.Fields("AssociatedFileName").Value
				If (sAssociatedFileName Is Nothing) Then
					Throw New Exception("PhxPolConfig.CPolConfig.GetPolConfigStream: Associated file name for configuration item '" & sProcessName & ":" & sLOBCd & ":" & sCompanyCode & " was NULL")
				End If

				' Configuration documents always come from the conversion archive.
				GetPolConfigBytes = GetTFileBytes(Me.msConversionTFilePath, sAssociatedFileName)

			Else
				' No matching row throws instead of returning Nothing.
				Throw New Exception("Could not find the configuration item '" & sProcessName & ":" & sLOBCd & ":" & sCompanyCode & "'.")
			End If

		Finally
            ' Runs on both the success and the exception path, so the recordset is closed even
            ' when the lookup throws.
            If rsConfig IsNot Nothing Then
                Me.closeADORs(rsConfig)
            End If
		End Try

	End Function

	' ******************************************************************************************
	' Name        QuoteSql
	'
	' Description Doubles single quotes so a value can be placed inside a quoted SQL literal.
	'
	' Parameters  The value to quote
	'
	' Returns     The quoted value
	'
	' ******************************************************************************************
	'
	Private Function QuoteSql(ByVal sValue As String) As String
		' Doubles each single quote, for example A'B becomes A''B, so the value stays inside its
		' quoted literal. Every value placed in the EXEC strings passes through here.
		Return Replace(sValue, "'", "''")
	End Function

	' ******************************************************************************************
    ' Name        GetTFileBytes
    '
    ' Description wrapper method for TFile specialization access - more residual from the initial AL3Cfg module that contained these routines.
    '
    ' Parameters  sTFilePAth - root TFile arichive was pre-set, the file name of the desired Document is in sFileName
    '
    ' Returns     The byte array from the TFILE object's content feild.  Not Nothing always - exceptions thrown if null return.
    '
    ' ******************************************************************************************
    '
    Private Function GetTFileBytes(ByVal sTFilePath As String, ByVal sFileName As String) As Byte()

        Dim clsTFileArchive As CSISDBArchive = Nothing
        Dim iDocumentID As Integer

        Try
            ' The archive opened is always the conversion path. sTFilePath appears only in the
            ' exception messages.
            clsTFileArchive = CSISDBArchive.OpenArchive(Me.msConversionTFilePath)
            iDocumentID = clsTFileArchive.GetCurrentDocumentID(sFileName)
            If (iDocumentID > 0) Then
                Return clsTFileArchive.GetDocument(iDocumentID).Contents
            Else
                Throw New Exception("PhxPolConfig.CPolConfig.GetTFileStream: TFile system reported that the Item '" & sFileName & "; in TFile '" & sTFilePath & "' did not exist.")
            End If

        Catch e As Exception
            ' The not-found exception thrown above is caught here as well. Callers therefore
            ' always get this outer message, with the specific cause as its inner exception.
            Throw New Exception("PhxPolConfig.CPolConfig.GetTFileStream: Encountered an exception while opening the TFile '" & sTFilePath & "'", e)
        End Try

    End Function

    ' ******************************************************************************************
    ' Name        closeADORs
    '
    ' Description a helper method to close recordsets as they become disconnected, theywill dispose in VB.NET.
    '
    ' Parameters  A recordset to close, make nothing and let the garbage collector do its thing
    '            (ADO does not properly disconnect from VB certain tasks - filter applications are one).
    '
    ' Returns     Nothing
    '
    ' ******************************************************************************************
    '
    Private Sub closeADORs(ByVal rsADO As Recordset)

        If Not (rsADO Is Nothing) Then

            ' State 0 is adStateClosed. Close is only called on a recordset that is not closed.
            If Not rsADO.State = 0 Then
                rsADO.Close()
            End If
            ' rsADO is passed ByVal, so this clears only the local reference.
            rsADO = Nothing

        End If

    End Sub


	' ******************************************************************************************
    ' Name        OpenNodeDef
    '
    ' Description Retrieves the NodeDef.xst from the conversion TFile archive.  Translation modules can
    '             process non-AL3 date for miscellaneous uses (typically direct LOBNode acccess for
    '             XSET creation), in which there is no way to have the DTD at run-time as we would
    '             in DB2 land.
    '
    ' Parameters
    '
    ' Returns     The NodeDef bytes, or Nothing if not found
    '
    ' ******************************************************************************************
    '
    Private Function OpenNodeDef() As Byte()

        Dim bytNodeDef() As Byte = Nothing
        ' Translation TFiles are NOT case sensitive (converted to lower case during the upload process)
        ' The NodeDef naming convention is "NodeDef.<suffix>"
        Const sNODEDEF_CS As String = "NodeDef.xst"

        Dim docTempStorage As CSISDBDocument
        Dim iNodeDefDocID As Integer
        Dim clsTFile As CSISDBArchive

        Try
            clsTFile = CSISDBArchive.OpenArchive(Me.msConversionTFilePath)
            iNodeDefDocID = clsTFile.GetCurrentDocumentID(sNODEDEF_CS)
            ' A missing document returns Nothing instead of throwing. GetNodeDef then leaves its
            ' cache empty and retries on the next call.
            If iNodeDefDocID > 0 Then
                docTempStorage = clsTFile.GetDocument(iNodeDefDocID)
                bytNodeDef = docTempStorage.Contents
            End If

        Catch e As Exception
            Throw New Exception("PhxPolConfig.OpenNodeDef: can not open the NodeDef due to an exception", e)
        End Try

        Return bytNodeDef

    End Function

	' ******************************************************************************************
	' Name        OpenLOBNode
	'
	' Description Retrieves the LOBNode.xst from the Conversion TFile archive.
	'
	' Parameters
	'
	' Returns     The LOBNode bytes, or Nothing if not found
	'
	' ******************************************************************************************
	'
	Private Function OpenLOBNode() As Byte()

		Dim bytLOBNode() As Byte = Nothing
	
		' NOTE: Translation TFiles converted to lower case during the upload process.
		' The LOBNode naming convention is "LOBNode.<suffix>", all names are converted to lower case.
		Const sLOBNODE_CS As String = "LOBNode.xst"

		Dim docTempStorage As CSISDBDocument
		Dim iLOBNodeDocID As Integer
		Dim clsTFile As CSISDBArchive

		Try
			clsTFile = CSISDBArchive.OpenArchive(Me.msConversionTFilePath)
			iLOBNodeDocID = clsTFile.GetCurrentDocumentID(sLOBNODE_CS)
			' A missing document returns Nothing instead of throwing. LOBNode then leaves its
			' cache empty and retries on the next call.
			If iLOBNodeDocID > 0 Then
				docTempStorage = clsTFile.GetDocument(iLOBNodeDocID)
				bytLOBNode = docTempStorage.Contents
			End If

		Catch e As Exception
			Throw New Exception("PhxPolConfig.OpenLOBNode: can not open the NodeDef due to an exception", e)
		End Try

		Return bytLOBNode

	End Function

End Class
