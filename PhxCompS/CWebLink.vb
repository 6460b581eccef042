' Serves remote calls for web-link and up-link features tied to a policy: permission checks,
' function lookups, launch URLs, per-user settings and logging of web-link attempts. HandleCall
' stores the caller's agency and employee, unpacks the request bag, calls one of the public
' methods by method number and packs that method's result into a reply bag. The lookups either run
' a stored procedure through the agency's DatabaseProxy or construct PhxPolenv objects from the
' agency. Object results travel back as their RPCData property bags. Every public method uses
' mclsAgency, so each depends on HandleCall having assigned it earlier on the same instance.
Imports Microsoft.VisualBasic
Imports PhxLibS
Imports MelviVan

Public Class CWebLink

    Implements PhxLibS.IPhxHandler

    Private Const WEBLINK_OBJECT_TYPE As Integer = 28000

    Private mclsAgency As PhxLibS.CAgency
    Private miEmployeeId As Integer

    Private msState As String = ""


    ''' <summary>
    ''' Method numbers run from 1 to 10 in declaration order. The caller's numbering must match, so
    ''' new members belong at the end.
    ''' </summary>
    Private Enum enumMethodType
        mtCanAgencyUpLink = 1
        mtCanAgencyWebLink
        mtGetFunctionData
        mtGetFunctionDataByKey
        mtGetFunctionList
        mtGetUpLinkFunction
        mtGetUserInfo
        mtGetWebLaunchURL
        mtSaveUserInfo
        mtLogWebLink
    End Enum


    ''' <summary>
    ''' Asks the stored procedure whether the company with this NAIC ID allows the transaction type.
    ''' A DBNull scalar yields False. Any other value goes through VB's Boolean conversion, so a
    ''' numeric 0 gives False and a nonzero number gives True.
    ''' </summary>
    Public Function CanAgencyUpLink(ByVal iCompanyNAICID As Integer, _
            ByVal sTransactionType As String) As Boolean

        Dim objCommand As New SqlClient.SqlCommand("sPOL_WebLink_CanAgencyUpLink")
        Dim objReturn As Object

        With objCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@CompanyNAICID", iCompanyNAICID))
            .Parameters.Add(New SqlClient.SqlParameter("@TransactionType", sTransactionType))
        End With

        objReturn = mclsAgency.DatabaseProxy.ExecuteScalar(objCommand)

        If IsDBNull(objReturn) Then
            Return False
        Else
            Return CType(objReturn, Boolean)
        End If

    End Function


    ''' <summary>
    ''' Follows the same pattern as CanAgencyUpLink, but it is keyed by the policy alone.
    ''' </summary>
    Public Function CanAgencyWebLink(ByVal iPolicyID As Integer) As Boolean

        Dim objCommand As New SqlClient.SqlCommand("sPOL_WebLink_CanAgencyWebLink")
        Dim objReturn As Object

        With objCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@PolicyID", iPolicyID))
        End With

        objReturn = mclsAgency.DatabaseProxy.ExecuteScalar(objCommand)

        If IsDBNull(objReturn) Then
            Return False
        Else
            Return CType(objReturn, Boolean)
        End If

    End Function


    ''' <summary>
    ''' Loading is left to the CWebLinkFunction constructor, which receives the agency and employee
    ''' along with the policy and the numeric function ID.
    ''' </summary>
    Public Function GetFunctionData(ByVal iPolicyID As Integer, _
            ByVal iFunctionID As Integer) As PhxPolenv.CWebLinkFunction

        Return New PhxPolenv.CWebLinkFunction(mclsAgency, miEmployeeId, iPolicyID, iFunctionID)

    End Function


    ''' <summary>
    ''' Uses the constructor overload that takes a string key in place of the numeric function ID.
    ''' </summary>
    Public Function GetFunctionDataByKey(ByVal iPolicyID As Integer, _
            ByVal sKey As String) As PhxPolenv.CWebLinkFunction

        Return New PhxPolenv.CWebLinkFunction(mclsAgency, miEmployeeId, iPolicyID, sKey)

    End Function


    Public Function GetFunctionList(ByVal iPolicyID As Integer) As PhxPolenv.CWebLinkFunctions

        ' Unlike the single-function lookups, the collection is not given the employee ID.
        Return New PhxPolenv.CWebLinkFunctions(mclsAgency, iPolicyID)

    End Function


    Public Function GetUpLinkFunction(ByVal iPolicyID As Integer, _
            ByVal sTransactionType As String) As PhxPolenv.CWebLinkFunction

        ' Delegates to a shared factory on CWebLinkFunction rather than to a constructor.
        Return PhxPolenv.CWebLinkFunction.GetUpLinkFunction(mclsAgency, miEmployeeId, iPolicyID, sTransactionType)

    End Function


    Public Function GetWebLaunchURL(ByVal iPolicyID As Integer) As String

        Dim objCommand As New SqlClient.SqlCommand("sPOL_WebLink_GetWebLaunchURL")
        Dim objReturn As Object

        With objCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@PolicyID", iPolicyID))
        End With

        objReturn = mclsAgency.DatabaseProxy.ExecuteScalar(objCommand)

        ' A DBNull result becomes an empty string for the caller.
        If IsDBNull(objReturn) Then
            Return ""
        Else
            Return CType(objReturn, String)
        End If

    End Function


    ''' <summary>
    ''' The employee comes from the argument, not from miEmployeeId, so the employee looked up can
    ''' differ from the one making the call.
    ''' </summary>
    Public Function GetUserInfo(ByVal shtEmployeeID As Short, ByVal iPolicyID As Integer) As PhxPolenv.CWebLinkUserInfo

        Return New PhxPolenv.CWebLinkUserInfo(mclsAgency, shtEmployeeID, iPolicyID)

    End Function


    ''' <summary>
    ''' Records one attempt, using the function's Description as the log text and miEmployeeId as
    ''' the employee. It always returns True; database errors surface as exceptions instead.
    ''' </summary>
    Public Function LogWebLink(ByVal iPolicyID As Integer, _
            ByVal clsFunction As PhxPolenv.CWebLinkFunction, _
            ByVal bSuccess As Boolean) As Boolean

        Dim objCommand As New SqlClient.SqlCommand("sPOL_WebLink_LogWebLink")

        With objCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@PolicyID", iPolicyID))
            .Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", miEmployeeId))
            .Parameters.Add(New SqlClient.SqlParameter("@Success", bSuccess))
            .Parameters.Add(New SqlClient.SqlParameter("@Description", clsFunction.Description))
        End With

        mclsAgency.DatabaseProxy.ExecuteNonQuery(objCommand)

        Return True

    End Function

    ''' <summary>
    ''' Saves through the object's own Save with this call's agency. It returns True
    ''' unconditionally, and any failure propagates as an exception.
    ''' </summary>
    Public Function SaveUserInfo(ByVal clsUserInfo As PhxPolenv.CWebLinkUserInfo) As Boolean

        clsUserInfo.Save(mclsAgency)

        Return True

    End Function


    Private Function HandleCall(ByVal bytaPhxReq() As Byte, _
            ByVal clsMethod As PhxLibS.CPhxMethod, _
            ByVal clsAgency As PhxLibS.CAgency, _
            ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam _
            Implements PhxLibS.IPhxHandler.HandleCall

        Dim clsPhxRet As PhxLibS.CPhxParam
        Dim clsRPCBag As MelviVan.CRPCBag
        Dim clsRPCRet As MelviVan.CRPCBag

        Dim iCompanyNAICID As Integer
        Dim sTransactionType As String
        Dim bCanAgencyUpLink As Boolean

        Dim iPolicyID As Integer
        Dim bCanAgencyWebLink As Boolean

        Dim iFunctionID As Integer
        Dim clsWebLinkFunction As PhxPolenv.CWebLinkFunction
        Dim sKey As String

        Dim clsWebLinkFunctions As PhxPolenv.CWebLinkFunctions

        Dim clsUserInfo As PhxPolenv.CWebLinkUserInfo
        Dim shtEmployeeID As Short

        Dim sWebLaunchURL As String

        Dim bSuccess As Boolean
        Dim bLogWebLink As Boolean

        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId

        ' The third request parameter holds the packed arguments. Each case reads its fields in
        ' the order the caller packed them.
        clsRPCBag = New MelviVan.CRPCBag(CType(clsMethod.Params(2).DeSerializeParamData(True), Byte()))
        clsRPCRet = New MelviVan.CRPCBag

        Select Case clsMethod.MethodType
            Case enumMethodType.mtCanAgencyUpLink
                iCompanyNAICID = clsRPCBag.GetLong
                sTransactionType = clsRPCBag.GetString
                bCanAgencyUpLink = CanAgencyUpLink(iCompanyNAICID, sTransactionType)
                clsRPCRet.AddBoolean(bCanAgencyUpLink)

            Case enumMethodType.mtCanAgencyWebLink
                iPolicyID = clsRPCBag.GetLong
                bCanAgencyWebLink = CanAgencyWebLink(iPolicyID)
                clsRPCRet.AddBoolean(bCanAgencyWebLink)

            Case enumMethodType.mtGetFunctionData
                iPolicyID = clsRPCBag.GetLong
                iFunctionID = clsRPCBag.GetLong
                clsWebLinkFunction = GetFunctionData(iPolicyID, iFunctionID)
                clsRPCRet.AddPropertyBag(clsWebLinkFunction.RPCData)

            Case enumMethodType.mtGetFunctionDataByKey
                iPolicyID = clsRPCBag.GetLong
                sKey = clsRPCBag.GetString
                clsWebLinkFunction = GetFunctionDataByKey(iPolicyID, sKey)
                clsRPCRet.AddPropertyBag(clsWebLinkFunction.RPCData)

            Case enumMethodType.mtGetFunctionList
                iPolicyID = clsRPCBag.GetLong
                clsWebLinkFunctions = GetFunctionList(iPolicyID)
                clsRPCRet.AddPropertyBag(clsWebLinkFunctions.RPCData)

            Case enumMethodType.mtGetUpLinkFunction
                iPolicyID = clsRPCBag.GetLong
                sTransactionType = clsRPCBag.GetString
                clsWebLinkFunction = GetUpLinkFunction(iPolicyID, sTransactionType)
                clsRPCRet.AddPropertyBag(clsWebLinkFunction.RPCData)

            Case enumMethodType.mtGetUserInfo
                ' In this request the employee ID comes first, ahead of the policy ID.
                shtEmployeeID = clsRPCBag.GetInteger
                iPolicyID = clsRPCBag.GetLong
                clsUserInfo = GetUserInfo(shtEmployeeID, iPolicyID)
                clsRPCRet.AddPropertyBag(clsUserInfo.RPCData)

            Case enumMethodType.mtGetWebLaunchURL
                iPolicyID = clsRPCBag.GetLong
                sWebLaunchURL = GetWebLaunchURL(iPolicyID)
                clsRPCRet.AddString(sWebLaunchURL)

            Case enumMethodType.mtSaveUserInfo
                ' The user info is rebuilt from a property bag the client sent, not loaded from
                ' the database, before it is saved.
                clsUserInfo = New PhxPolenv.CWebLinkUserInfo(clsRPCBag.GetPropertyBag())
                bSuccess = SaveUserInfo(clsUserInfo)
                clsRPCRet.AddBoolean(bSuccess)

            Case enumMethodType.mtLogWebLink
                iPolicyID = clsRPCBag.GetLong
                ' The bag order is the policy ID, then the packed function object, then the
                ' success flag. Only the function's Description is used by LogWebLink.
                clsWebLinkFunction = New PhxPolenv.CWebLinkFunction(clsRPCBag.GetPropertyBag())
                bSuccess = clsRPCBag.GetBoolean
                bLogWebLink = LogWebLink(iPolicyID, clsWebLinkFunction, bSuccess)
                clsRPCRet.AddBoolean(bLogWebLink)

            Case Else
                ' The number is ObjType times 1000 plus MethodType, computed before the text is
                ' joined. For example, 28 and 11 give #28011.
                Throw New Exception("An unknown method (#" & (clsMethod.ObjType * 1000) + clsMethod.MethodType & ") was called or has not been implemented.")
        End Select


        clsPhxRet = New PhxLibS.CPhxParam
        clsPhxRet.SerializeRPCBag(clsRPCRet)

        Return clsPhxRet
    End Function
End Class
