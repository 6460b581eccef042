' Serves remote calls that read and save a web-link company record identified by group profile and
' entity. HandleCall stores the caller's agency and employee, unpacks the request bag and
' dispatches on the method number. Both paths return the company's RPCData property bag. The
' public methods use mclsAgency and miEmployeeId, so they depend on HandleCall having set them on
' the same instance.
Imports Microsoft.VisualBasic
Imports PhxLibS
Imports MelviVan

Public Class CWebLinkSetup

    Implements PhxLibS.IPhxHandler

    Private Const WEBLINK_SETUP_OBJECT_TYPE As Integer = 33000

    Private mclsAgency As PhxLibS.CAgency
    Private miEmployeeId As Integer

    Private msState As String = ""


    ''' <summary>
    ''' Method numbers 1 and 2 must match what callers send.
    ''' </summary>
    Private Enum enumMethodType
        mtGetWebLinkCompany = 1
        mtUpdateWebLinkCompany
    End Enum

    Public Function GetWebLinkCompany(ByVal iGroupProfileID As Integer, _
            ByVal iEntityID As Integer) As PhxPolenv.CWebLinkCompany

        Return New PhxPolenv.CWebLinkCompany(mclsAgency, iGroupProfileID, iEntityID)

    End Function


    Public Function UpdateWebLinkCompany(ByVal clsWebLinkCompany As PhxPolenv.CWebLinkCompany) As PhxPolenv.CWebLinkCompany

        ' Saves with the caller's employee ID and hands back the same instance, so the reply
        ' carries the object's state after Save.
        clsWebLinkCompany.Save(mclsAgency, miEmployeeId)

        Return clsWebLinkCompany

    End Function

    Private Function HandleCall(ByVal bytaPhxReq() As Byte, _
                ByVal clsMethod As PhxLibS.CPhxMethod, _
                ByVal clsAgency As PhxLibS.CAgency, _
                ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam _
                Implements PhxLibS.IPhxHandler.HandleCall

        Dim clsPhxRet As PhxLibS.CPhxParam
        Dim clsRPCBag As MelviVan.CRPCBag
        Dim clsRPCRet As MelviVan.CRPCBag
        Dim clsWebLinkCompany As PhxPolenv.CWebLinkCompany

        Dim iGroupProfileID As Integer
        Dim iEntityID As Integer

        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId

        clsRPCBag = New MelviVan.CRPCBag(CType(clsMethod.Params(2).DeSerializeParamData(True), Byte()))
        clsRPCRet = New MelviVan.CRPCBag

        Select Case clsMethod.MethodType
            Case enumMethodType.mtGetWebLinkCompany
                iGroupProfileID = clsRPCBag.GetLong
                iEntityID = clsRPCBag.GetLong
                clsWebLinkCompany = GetWebLinkCompany(iGroupProfileID, iEntityID)
                clsRPCRet.AddPropertyBag(clsWebLinkCompany.RPCData)

            Case enumMethodType.mtUpdateWebLinkCompany
                ' The record to save is rebuilt from the property bag the client sent.
                clsWebLinkCompany = New PhxPolenv.CWebLinkCompany(clsRPCBag.GetPropertyBag)
                clsWebLinkCompany = UpdateWebLinkCompany(clsWebLinkCompany)
                clsRPCRet.AddPropertyBag(clsWebLinkCompany.RPCData)

            Case Else
                ' For example, ObjType 33 with MethodType 3 reports #33003, because the arithmetic
                ' runs before the concatenation.
                Throw New Exception("An unknown method (#" & (clsMethod.ObjType * 1000) + clsMethod.MethodType & ") was called or has not been implemented.")
        End Select

        clsPhxRet = New PhxLibS.CPhxParam
        clsPhxRet.SerializeRPCBag(clsRPCRet)

        Return clsPhxRet
    End Function
End Class
