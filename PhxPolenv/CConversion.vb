Option Strict Off
Option Explicit On
Imports ZENNEZO
Imports MelnoZa
Imports GalbeNia

''' <summary>
''' Converts between parsed AL3 data and XSet objects using mapping, structure and code list tables
''' loaded from the policy configuration. The two AL3-to-XSet overloads differ in whether the LOB is
''' resolved through the database.
''' </summary>
<CLSCompliant(False)> Public Class CConversion

    ''' <summary>
    ''' Resolves the LOB through the database LOB info and uses its base LOB code for every
    ''' configuration lookup.
    ''' </summary>
    Public Function ConvertAL3ToXSet(ByVal clsConverter As IAL3ToXSetConverter, ByVal sSourceAL3 As String, _
                                     ByVal sLOB As String, ByVal clsConfig As PHXPolicyCfg.CPolConfig, ByVal clsAgency As PhxLibS.CAgency, _
                                     Optional ByVal sCompanyCode As String = "", _
                                     Optional ByVal iCompanyGroupProfileId As Integer = 0, _
                                     Optional ByVal eTransactionType As CAL3Config.enumTransactionType = CAL3Config.enumTransactionType.Policy, _
                        Optional ByVal clsXSET As TalleVo.CXSet = Nothing) As TalleVo.CXSet


        'Desc: This Function will convert the given Source AL string into XSet and returns XSet
        'Input: Source Message file
        'Output: Xset object

        Dim clsAL3Struct As ZENNEZO.AL3 = New AL3
        Dim auAL3Struct() As Byte
        Dim clsCodeList As MelnoZa.CCodeList = New MelnoZa.CCodeList
        Dim clsAL3Cfg As CAL3Config
        Dim clsLOBInfo As JaltaVo.CLOBInfo
        Dim rsTbl As ADODB.Recordset
        Dim sLineOfBusiness As String = ""

        clsAL3Struct.DataBuffer = sSourceAL3
        ' A blank sLOB is taken from the data buffer, which must be assigned first.
        If sLOB.Length = 0 Then sLOB = clsAL3Struct.LOB

        clsLOBInfo = JaltaVo.CLOBInfo.GetLOBInfo(clsAgency.DatabaseProxy, sLOB)
        ' A missing LOB is reported as a Critical entry on the converter's Exceptions and Nothing
        ' is returned instead of throwing, so callers must check for Nothing.
        If clsLOBInfo Is Nothing Then
            clsConverter.Exceptions.AddNew(ZENNEZO.CException.enumExceptionSeverity.Critical, _
                "Unable to find LOB information for LOB '" & sLOB & "'")
            Return Nothing
        End If
        ' The base LOB code takes priority; for example sLOB "X" with BaseLOBCd "Y" loads the
        ' mappings and structure for "Y", while a newly created XSet below is still built for "X".
        If clsLOBInfo.BaseLOBCd.Length > 0 Then
            sLineOfBusiness = clsLOBInfo.BaseLOBCd
        Else
            sLineOfBusiness = sLOB
        End If

        rsTbl = clsConfig.GetAL3Mapping("AL3Conv", sLineOfBusiness)
        auAL3Struct = clsConfig.GetAL3Struct("AL3Struct", sLineOfBusiness, sCompanyCode)

        clsAL3Struct.SetAL3DefinitionBytes(auAL3Struct)
        Try
            clsAL3Struct.ParseAL3String()
        Catch ex As Exception
            ' The parse error is rethrown as a plain Exception whose message carries the original
            ' text and stack.
            Throw New Exception(ex.ToString)
        End Try

        ' Must follow parsing, because the state-specific code list uses the ControllingState read
        ' from the parsed data.
        clsCodeList.SetSISData(clsConfig.getLOBCodeList(sLineOfBusiness), clsConfig.getCodeList(sLineOfBusiness, clsAL3Struct.ControllingState, "", PHXPolicyCfg.CPolConfig.enumProcessType.None))
        ' An XSet supplied by the caller is filled in place and its CompanyID is left unchanged.
        If clsXSET Is Nothing Then
            Dim clsXSETData As New JaltaVo.CXSETData()
            clsXSET = clsXSETData.CreateNewXSet(clsAgency, sLOB)
            clsXSET.CompanyID = sCompanyCode.Trim
        End If

        clsAL3Cfg = clsConfig.GetAL3Config(iCompanyGroupProfileId, eTransactionType, sLineOfBusiness, clsLOBInfo.LOBTypeCd, clsAL3Struct.ControllingState, , clsAL3Struct.NAICCode)

        ' Appending "" turns a Nothing BaseLOBCd into an empty string before it is passed to the
        ' converter.
        clsConverter.Convert(clsAL3Struct, clsLOBInfo.BaseLOBCd & "", clsXSET, rsTbl, clsCodeList, clsAL3Cfg)
        clsXSET.ControllingState = clsAL3Struct.ControllingState

        Return clsXSET

    End Function

    ''' <summary>
    ''' Skips the database LOB lookup: sLOB is used exactly as given for every configuration call,
    ''' and only an empty value is rejected.
    ''' </summary>
    Public Function ConvertAL3ToXSet(ByVal clsConverter As IAL3ToXSetConverter, ByVal sSourceAL3 As String, _
                                     ByVal sLOB As String, ByVal clsConfig As PHXPolicyCfg.CPolConfig, _
                                     Optional ByVal sCompanyCode As String = "", _
                                     Optional ByVal iCompanyGroupProfileId As Integer = 0, _
                                     Optional ByVal eTransactionType As CAL3Config.enumTransactionType = CAL3Config.enumTransactionType.Policy, _
                        Optional ByVal clsXSET As TalleVo.CXSet = Nothing) As TalleVo.CXSet


        'Desc: This Function will convert the given Source AL string into XSet and returns XSet
        'Input: Source Message file
        'Output: Xset object

        Dim clsAL3Struct As ZENNEZO.AL3 = New AL3
        Dim auAL3Struct() As Byte
        Dim clsCodeList As MelnoZa.CCodeList = New MelnoZa.CCodeList
        Dim clsAL3Cfg As CAL3Config
        Dim rsTbl As ADODB.Recordset
        Dim sLineOfBusiness As String = ""

        clsAL3Struct.DataBuffer = sSourceAL3
        If sLOB.Length = 0 Then sLOB = clsAL3Struct.LOB
        If sLOB.Length = 0 Then
            clsConverter.Exceptions.AddNew(ZENNEZO.CException.enumExceptionSeverity.Critical, _
                "Unable to find LOB information for LOB '" & sLOB & "'")
            Return Nothing
        End If

        rsTbl = clsConfig.GetAL3Mapping("AL3Conv", sLOB)
        auAL3Struct = clsConfig.GetAL3Struct("AL3Struct", sLOB, sCompanyCode)

        clsAL3Struct.SetAL3DefinitionBytes(auAL3Struct)
        Try
            clsAL3Struct.ParseAL3String()
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try

        clsCodeList.SetSISData(clsConfig.getLOBCodeList(sLOB), clsConfig.getCodeList(sLOB, clsAL3Struct.ControllingState, "", PHXPolicyCfg.CPolConfig.enumProcessType.None))
        ' Without a supplied XSet, the template XSet stored in the configuration for this LOB is
        ' used.
        If clsXSET Is Nothing Then clsXSET = clsConfig.getXset("XMLStruct", sLOB)

        ' A profile ID of 0 is replaced by a fixed profile ID before the configuration lookup.
        If iCompanyGroupProfileId = 0 Then iCompanyGroupProfileId = 16507

        clsAL3Cfg = clsConfig.GetAL3Config(iCompanyGroupProfileId, eTransactionType)

        ' Unlike the other overload, this one passes an empty base LOB and does not copy
        ' ControllingState onto the XSet.
        clsConverter.Convert(clsAL3Struct, "", clsXSET, rsTbl, clsCodeList, clsAL3Cfg)

        Return clsXSET

    End Function

    ''' <summary>
    ''' Maps the XSet's LOB to its base LOB, loads the mapping, structure, hierarchy and code lists
    ''' for it, and returns the string built by the converter.
    ''' </summary>
    Public Function ConvertXSetToAL3(ByVal clsConversionAL3 As IXSetToAL3Converter, ByRef clsXSET As TalleVo.CXSet, _
                                     ByRef clsConfig As PHXPolicyCfg.CPolConfig, ByVal clsAgency As PhxLibS.CAgency, _
                                     Optional ByVal sCompanyCode As String = "") As String

        'Desc: This Function will convert the given Xset object into AL String and returns AL String
        'Input: Xset object
        'Output: AL String

        Dim rsTemp As ADODB.Recordset
        Dim auAL3Struct As Byte()
        Dim clsCodeList As New MelnoZa.CCodeList
        Dim clsAL3Struct As New AL3
        Dim clsAL3Hierarchy As ADODB.Recordset
        Dim sLineOfBusiness As String
        Dim clsLOBInfo As JaltaVo.CLOBInfo

        Try
            sLineOfBusiness = clsXSET.LOB
            ' A failure in this lookup is wrapped here and again by the outer Catch, so its
            ' message carries the class prefix twice.
            Try
                clsLOBInfo = JaltaVo.CLOBInfo.GetLOBInfo(clsAgency.DatabaseProxy, sLineOfBusiness)
                If clsLOBInfo Is Nothing Then
                    Throw New System.Exception("CConversion.ConvertXSETToAL3:Unable to find LOB information for LOB '" & sLineOfBusiness & "'")
                End If
                If clsLOBInfo.BaseLOBCd.Length > 0 Then
                    sLineOfBusiness = clsLOBInfo.BaseLOBCd
                End If
            Catch ex As Exception
                Throw New System.Exception("CConversion.ConvertXSetToAL3" & ex.ToString)
            End Try
            rsTemp = clsConfig.GetAL3Mapping("AL3Conv", sLineOfBusiness)
            auAL3Struct = clsConfig.GetAL3Struct("AL3Struct", sLineOfBusiness, sCompanyCode)
            clsAL3Struct.SetAL3DefinitionBytes(auAL3Struct)
            clsAL3Struct.ParseAL3String()
            clsAL3Hierarchy = clsConfig.getAL3Hierarchy("AL3Hier", sLineOfBusiness)
            ' The state-specific code list uses the XSet's ControllingState, since here the XSet,
            ' not the AL3 data, is the source.
            clsCodeList.SetSISData(clsConfig.getLOBCodeList(sLineOfBusiness), clsConfig.getCodeList(sLineOfBusiness, clsXSET.ControllingState, "", PHXPolicyCfg.CPolConfig.enumProcessType.None))

            Return clsConversionAL3.Convert(clsXSET, sLineOfBusiness, rsTemp, clsAL3Struct, clsCodeList, clsAL3Hierarchy)
        Catch ex As Exception
            Throw New System.Exception("CConversion.ConvertXSETToAL3" & ex.ToString)
        End Try

    End Function

End Class
