' Answers two access-control requests. It reads two Long values from an RPC bag sent in the call,
' runs a stored procedure with them, and returns a new RPC bag as a serialized parameter.
' HandleCall stores the inputs in instance fields before it calls GetACLs or GetDefaultBranchID,
' because those functions build their SQL from the fields, so the fields must be set first. A
' permission request also returns the full permission list from SecACLItem. Any failure inside
' HandleCall's Try is logged and rethrown with a "CACL: " prefix.
Option Strict On
Option Explicit On 

Imports System.Data.SqlClient

Public Class CACL
    Implements PhxLibS.IPhxHandler


    ''' <summary>
    ''' Members are matched against the incoming MethodType. efuncGetDefaultBranchID takes the value
    ''' 2 implicitly, so reordering the members changes what a caller's number selects.
    ''' </summary>
    Private Enum enumMethodType
        'General table functions
        efuncGetACLs = 1
        efuncGetDefaultBranchID
    End Enum

    Const OBJTYPE As Long = 26
    Const CLASS_NAME As String = "CACL"

    Private mclsLog As New MelviVan.CLog(Me.GetType)
    Private mclsAgency As PhxLibS.CAgency
    Private msState As String
    ''' <summary>
    ''' HandleCall sets these from each request, and the Get functions below read them. They keep
    ''' the last request's values between calls.
    ''' </summary>
    Private m_iEntityID As Integer
    Private m_iBranchID As Integer
    Private m_iUserID As Integer

    Private Property State() As String
        Get
            Return msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property

    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall

        ' { iEntityID, BranchID, iEmployeeId, LastAccessDate, bytaSecureBytes }
        Dim clsPhxParam As New PhxLibS.CPhxParam
        Dim clsRPCBag As MelviVan.CRPCBag
        Dim retVal As Integer
        Dim rsTemp As ADODB.Recordset
        Dim clsMsgIn As MelviVan.CRPCBag, bytaMsgIn() As Byte
        Dim sRoleDesc As String
        'Initalize the database proxy
        mclsAgency = clsAgency
        Try

            'pull the rpcbag apart here
            'Send this off to a new function to get the details
            'add the fields together and send them back

            Dim clsMeth As PhxLibS.CPhxMethod = clsMethod

            ' Only the parameter at index 2 is read. It holds the bytes of an RPC bag, whose
            ' values must be pulled in the same order the caller packed them.
            bytaMsgIn = CType(clsMeth.Params(2).DeSerializeParamData(True), Byte())

            clsMsgIn = New MelviVan.CRPCBag(bytaMsgIn)

            ' These defaults are what gets sent back when the procedure returns no rows: an empty
            ' description and 0.
            retVal = 0
            sRoleDesc = ""

            Select Case clsMeth.MethodType
                Case enumMethodType.efuncGetACLs
                    'clsMsgIn message contains {  BranchID, iEmployeeID  }
                    m_iBranchID = clsMsgIn.GetLong 'pull branchID
                    ' The second Long is the user. Swapping these two reads would pass branch and
                    ' user to the procedure in the wrong positions.
                    m_iUserID = clsMsgIn.GetLong

                    rsTemp = GetACLs()
                    clsRPCBag = New MelviVan.CRPCBag
                    'if eof and bof then will be nothing in rsTemp
                    If Not (rsTemp.EOF And rsTemp.BOF) Then
                        ' Only the first row is read. ACList supplies the returned string and
                        ' RoleList the returned number.
                        sRoleDesc = CStr(rsTemp.Fields("ACList").Value)
                        retVal = CInt(rsTemp.Fields("RoleList").Value)
                    End If

                    clsRPCBag.AddString(sRoleDesc)
                    ' CShort narrows the value, so a RoleList above 32767 raises an overflow,
                    ' which the Catch reports as a CACL failure. The reply is a string, a short
                    ' and a recordset, in that order.
                    clsRPCBag.AddInteger(CShort(retVal))
                    'then save these into rpcbag and  send back
                    clsRPCBag.AddRecordSet((GetPermissionList()))
                Case enumMethodType.efuncGetDefaultBranchID
                    'clsMsgIn message contains {  iEntityID, iEmployeeID  }
                    m_iEntityID = clsMsgIn.GetLong
                    m_iUserID = clsMsgIn.GetLong

                    rsTemp = GetDefaultBranchID()
                    clsRPCBag = New MelviVan.CRPCBag
                    'if eof and bof then will be nothing in rsTemp
                    If Not (rsTemp.EOF And rsTemp.BOF) Then
                        retVal = CInt(rsTemp.Fields("BranchID").Value)
                    End If
                    ' The reply holds only the branch ID as a short, or 0 when no row comes back.
                    clsRPCBag.AddInteger(CShort(retVal))

                Case Else
                    ' Example: ObjType 26 and MethodType 3 give the reference 26003. The throw
                    ' leaves before clsRPCBag, unassigned on this path, is serialized.
                    Throw New Exception("Not implemented MethodRef: " & CStr(clsMeth.ObjType * 1000 + clsMeth.MethodType))
            End Select

            clsPhxParam.SerializeRPCBag(clsRPCBag)

            Return clsPhxParam

        Catch exc As Exception

            mclsLog.LogError("CACL.HandleCall failed", exc)
            ' Only the message goes into the rethrown exception. The full exception, with its
            ' stack trace, goes to the log.
            Throw New Exception("CACL: " & exc.Message)

        End Try

    End Function

    Private Function GetACLs() As ADODB.Recordset
        Dim sSQL As String = "EXEC sSEC_EmployeeBranchPermissions_Get {0}, {1}"
        Try
            ' Both values are integers, so branch 5 and user 12 produce "EXEC
            ' sSEC_EmployeeBranchPermissions_Get 5, 12".
            sSQL = String.Format(sSQL, m_iBranchID, m_iUserID)
            Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
        Catch ex As Exception
            mclsLog.LogError("CACL.sSEC_EmployeeBranchPermissions_Get: Problem in calling", ex)
            Throw New Exception("CACL.sSEC_EmployeeBranchPermissions_Get: Problem in calling :" & Chr(13) & Chr(10) _
                          & ex.ToString)

        End Try

    End Function

    Private Function GetDefaultBranchID() As ADODB.Recordset

        Dim sSQL As String = "EXEC sSEC_DefaultBranchID_Get {0}, {1}"
        Try
            sSQL = String.Format(sSQL, m_iEntityID, m_iUserID)
            ' Failures here are not logged locally. HandleCall's Catch logs them after this
            ' exception is rethrown.
            Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
        Catch ex As Exception
            Throw New Exception("CACL.sSEC_DefaultBranchID_Get: Problem in calling :" & Chr(13) & Chr(10) _
                          & ex.ToString)

        End Try

    End Function


    Private Function GetPermissionList() As ADODB.Recordset
        ' Returns every ACL item, ordered by OrdinalPos, whatever the branch or user.
        Dim sSQL As String = "Select OrdinalPos, [Description] FROM SecACLItem order by OrdinalPos"
        Try
            Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
        Catch ex As Exception
            Throw New Exception("CACL.GetPermissionList: Problem in calling :" & Chr(13) & Chr(10) _
                          & ex.ToString)

        End Try

    End Function


End Class
