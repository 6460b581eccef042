' Serves remote calls that log transformation-station requests, look up a policy's contract
' number, and read or write the enterprise vendor ID. HandleCall is the entry point. It stores the
' caller's agency and employee in fields, unpacks the request bag, dispatches on the method number
' and packs a reply bag. LogTS, GetVendorID and SetVendorID reach the database through the stored
' agency's DatabaseProxy, so HandleCall must have run on the same instance before they are called.
Imports Microsoft.VisualBasic
Imports PhxLibS
Imports MelviVan


Public Class CTransformationStation

    Implements PhxLibS.IPhxHandler

    Private Const TRANSFORMATIONSTATION_OBJECT_TYPE As Integer = 36000

    Private mclsAgency As PhxLibS.CAgency
    Private miEmployeeId As Integer

    Private msState As String = ""


    ''' <summary>
    ''' Method numbers sent by callers. The members after the first take the consecutive values 2, 3
    ''' and 4, so reordering or inserting members changes the numbers clients must send.
    ''' </summary>
    Private Enum enumMethodType
        mtLogTS = 1
        mtGetContractNoFromPolicyID
        mtGetVendorID
        mtSetVendorID
    End Enum

    Private Function HandleCall(ByVal bytaPhxReq() As Byte, _
            ByVal clsMethod As PhxLibS.CPhxMethod, _
            ByVal clsAgency As PhxLibS.CAgency, _
            ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam _
            Implements PhxLibS.IPhxHandler.HandleCall

        Dim clsPhxRet As PhxLibS.CPhxParam
        Dim clsRPCBag As MelviVan.CRPCBag
        Dim clsRPCRet As MelviVan.CRPCBag

        Dim intPolicyID As Integer
        Dim strRequestType As String
        Dim blnSuccess As Boolean
        Dim strContractNumber As String
        Dim clsPolicy As PhxPolenv.CPolicy
        Dim lngPolicyID As Integer
        Dim strVendorID As String

        ' Kept in fields so the helper methods below use this call's connection and employee.
        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId

        ' The third request parameter carries the packed argument bag. Each case below reads its
        ' fields in the same sequence the caller packed them.
        clsRPCBag = New MelviVan.CRPCBag(CType(clsMethod.Params(2).DeSerializeParamData(True), Byte()))
        clsRPCRet = New MelviVan.CRPCBag

        Select Case clsMethod.MethodType
            Case enumMethodType.mtLogTS
                intPolicyID = clsRPCBag.GetLong
                strRequestType = clsRPCBag.GetString
                blnSuccess = clsRPCBag.GetBoolean
                Call LogTS(intPolicyID, strRequestType, blnSuccess)
                ' Replies True without a result from LogTS, because a database failure there
                ' surfaces as an exception rather than as False.
                clsRPCRet.AddBoolean(True)

            Case enumMethodType.mtGetContractNoFromPolicyID
                lngPolicyID = clsRPCBag.GetLong
                clsPolicy = New PhxPolenv.CPolicy(clsAgency, miEmployeeId)
                strContractNumber = clsPolicy.GetContractNoFromPolicyID(lngPolicyID)
                clsRPCRet.AddString(strContractNumber)

            Case enumMethodType.mtGetVendorID
                clsRPCRet.AddString(GetVendorID())

            Case enumMethodType.mtSetVendorID
                strVendorID = clsRPCBag.GetString
                SetVendorID(strVendorID)
                clsRPCRet.AddBoolean(True)

            Case Else
                ' Arithmetic binds tighter than &, so the number is computed before it is joined
                ' to the text: ObjType 36 with MethodType 9 reports #36009.
                Throw New Exception("An unknown method (#" & (clsMethod.ObjType * 1000) + clsMethod.MethodType & ") was called or has not been implemented.")
        End Select

        clsPhxRet = New PhxLibS.CPhxParam
        clsPhxRet.SerializeRPCBag(clsRPCRet)

        Return clsPhxRet
    End Function

    Public Sub LogTS(ByVal intPolicyID As Integer, ByVal strRequestType As String, ByVal blnSuccess As Boolean)

        Dim objCommand As New SqlClient.SqlCommand("sPOL_TS_LogTS")

        With objCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@PolicyID", intPolicyID))
            ' The employee comes from the field set in HandleCall, not from the request bag.
            .Parameters.Add(New SqlClient.SqlParameter("@EmployeeID", miEmployeeId))
            .Parameters.Add(New SqlClient.SqlParameter("@Success", blnSuccess))
            .Parameters.Add(New SqlClient.SqlParameter("@Description", strRequestType))
        End With

        mclsAgency.DatabaseProxy.ExecuteNonQuery(objCommand)

    End Sub

    Public Function GetVendorID() As String

        Dim objCommand As New SqlClient.SqlCommand
        Dim drReader As IDataReader
        Dim strVendorId As String

        Try
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = "SELECT VendorID From Enterprise"
            End With

            drReader = mclsAgency.DatabaseProxy.ExecuteReader(objCommand)
            Using (drReader)
                ' Only the first row is read. If the table is empty or VendorID is null, GetString
                ' throws, and the catch below replaces that error with its own message.
                drReader.Read()

                strVendorId = drReader.GetString(0)
            End Using

        Catch ex As Exception
            Dim strName = String.Format("Exception raised while attempting to gather VendorID")
            Throw New Exception(strName)
        End Try

        Return strVendorId

    End Function

    Public Sub SetVendorID(ByVal VendorId As String)
        Dim objCommand As New SqlClient.SqlCommand

        Try
            With objCommand
                .CommandType = CommandType.Text
                ' With no WHERE clause, the value is written to every row of Enterprise.
                .CommandText = "UPDATE Enterprise Set [VendorID] = @VendorId"
                .Parameters.AddWithValue("@VendorId", VendorId)
            End With

            mclsAgency.DatabaseProxy.ExecuteNonQuery(objCommand)
        Catch ex As Exception
            Dim strName = String.Format("Exception raised while attempting to store VendorID in Enterprise table")
            Throw New Exception(strName)
        End Try
    End Sub

End Class
