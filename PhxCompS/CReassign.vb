Option Strict On
Option Explicit On 

Imports PhxLibS
Imports MelviVan

#Region " CReassign - Implementation of the CReassign Class "

#Region " CReassign "
''' <summary>
''' Handles remote calls by decoding a CRPCBag request, running one stored procedure through the
''' agency's database proxy, and writing a reply bag whose first value is a status.
''' </summary>
Public Class CReassign
		Implements IPhxHandler

#Region " Member Variables "
    Const OBJTYPE As Integer = 27000
    Const CLASS_NAME As String = "CReassign"
		''' <summary>
		''' HandleCall sets the agency and caller employee fields on every call. Reassign,
		''' ReassignByName and GetClientCount read them, so they depend on HandleCall having run
		''' first on this instance.
		''' </summary>
		Private mclsAgency As CAgency

    Private msState As String
    ''' <summary>
    ''' Entity ID taken from the first long of every request and passed as the first argument to
    ''' every stored procedure built here.
    ''' </summary>
    Private miEntityID As Integer
    ''' <summary>
    ''' ID of the calling employee; only the client-prospect reassignment sends it to the database.
    ''' </summary>
    Private miEmployeeId As Integer

		Private Property State() As String
			Get
				State = msState
			End Get
			Set(ByVal value As String)
				msState = value
			End Set
		End Property
#End Region

#Region " Enumerations "
    ''' <summary>
    ''' Values run from 1 to 8 by implicit increment, so eReassignClientProducer is 2 and
    ''' eReassignClientCSR is 3, the numbers Reassign tests literally; 6 and 7 are the only values
    ''' ReassignByName and GetClientCount match.
    ''' </summary>
    Private Enum enumReassignmentType
        eReassignNotes = 1
        eReassignClientProducer
        eReassignClientCSR
        eReassignPolicyProducer
        eReassignPolicyCSR
        eReassignProducerAlpha
        eReassignCSRAlpha
        eReassignClientProspect
    End Enum

    Private Enum enumClientReassignmentScope
        enumAllClients
        enumSelectedClient
    End Enum

    ''' <summary>
    ''' Matched against clsMethod.MethodType; any other value makes HandleCall throw.
    ''' </summary>
    Private Enum enumMethodType
        efuncReassignment = 1
        efuncReassignmentByName = 2
        efuncGetClientCount = 3
    End Enum

#End Region

#Region " HandleCall "
		Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod, ByVal clsAgency As CAgency, ByVal iEmployeeId As Integer) As CPhxParam Implements IPhxHandler.HandleCall
			'DESCRIPTION: Examine the MethodType and make the appropriate call to
			'				complete the method.
			'----------------------------------------------------------------------------------------
			Dim clsParam As New CPhxParam
			Dim clsBag As CRPCBag
			Dim lAllOrIndividual As Long, lReassignmentType As Long, lReassignmentScope As Long
      Dim lClientOrEmployee As Long
      Dim sFromName As String, sToName As String
      Dim lAllOrClient As Long
      Dim lCountCSROrProducer As Long
      Dim sReassignmentList As String
      Dim lResult As Long, lCountError As Long, lDeleteError As Long

      mclsAgency = clsAgency
      miEmployeeId = iEmployeeId

			With clsMethod
				' The request payload is the third parameter (index 2), deserialized to a byte
				' array and wrapped in a bag that must be read strictly in the order it was
				' written.
				clsBag = New CRPCBag(CType(.Params.Item(2).DeSerializeParamData(True), Byte()))
      End With

      ' This is read before the Try, so a malformed payload propagates without the "CReassign: "
      ' prefix.
      Me.miEntityID = clsBag.GetLong()

			Try
				Select Case clsMethod.MethodType

        Case enumMethodType.efuncReassignment
          ' Values pass to Reassign by position: the first long read here becomes lEmployeeFromID,
          ' the second lEmployeeToID, then the type, then the scope.
          lAllOrIndividual = clsBag.GetLong
          lReassignmentScope = clsBag.GetLong
          lReassignmentType = clsBag.GetLong
          lClientOrEmployee = clsBag.GetLong
          sReassignmentList = clsBag.GetString()
          ' A fresh bag replaces the spent request bag, and the called method fills it with the
          ' reply.
          clsBag = New CRPCBag
          lResult = Reassign(lAllOrIndividual, lReassignmentScope, lReassignmentType, lClientOrEmployee, sReassignmentList, clsBag)

        Case enumMethodType.efuncReassignmentByName
          sFromName = clsBag.GetString()
          sToName = clsBag.GetString()
          ' This third value is passed as ReassignByName's lEmployeeToID.
          lAllOrClient = clsBag.GetLong
          lReassignmentType = clsBag.GetLong
          clsBag = New CRPCBag
          lDeleteError = ReassignByName(sFromName, sToName, lAllOrClient, lReassignmentType, clsBag)

        Case enumMethodType.efuncGetClientCount
          sFromName = clsBag.GetString()
          sToName = clsBag.GetString()
          ' This must be 6 (producer) or 7 (CSR) to select a procedure in GetClientCount.
          lCountCSROrProducer = clsBag.GetLong
          clsBag = New CRPCBag
          lCountError = GetClientCount(sFromName, sToName, lCountCSROrProducer, clsBag)

        Case Else
          ' Reports a combined reference; for example, ObjType 27 and MethodType 9 give "Not
          ' implemented MethodRef: 27009".
          Throw New Exception("Not implemented MethodRef: " & CStr(clsMethod.ObjType * 1000 + clsMethod.MethodType))

        End Select

        ' Database failures caught inside the called methods also arrive here as a reply bag,
        ' because each method replaces clsBag ByRef and returns normally.
        clsParam.SerializeRPCBag(clsBag)

				Return clsParam
			Catch e As Exception
				clsParam.SerializeRPCBag(clsBag)
				Throw New Exception("CReassign: " & e.Message)
			End Try
		End Function
#End Region

#Region " Reassign "
    '----------------------------------------------------------------------------------------
    ' Reassign - This function reassigns all of the CSR or Producer for either all Clients
    '				or a single Client.
    '----------------------------------------------------------------------------------------
    <CLSCompliant(False)> Public Function Reassign(ByVal lEmployeeFromID As Long, ByVal lEmployeeToID As Long, _
          ByVal lReassignmentType As Long, ByVal lReassignmentScope As Long, ByVal sReassignmentList As String, ByRef clsBag As CRPCBag) As Long

      Dim rs As ADODB.Recordset
      Dim sSQL As String = ""
      Dim cmd As New ADODB.Command

      ' Only the two policy types take the list. Every other type embeds its numeric arguments
      ' directly in the command text.
      Select Case lReassignmentType
        Case enumReassignmentType.eReassignNotes
          sSQL = String.Format("EXEC sDSK_Reassign_Notes {0}, {1}, {2}", miEntityID, lEmployeeFromID, lEmployeeToID)
        Case enumReassignmentType.eReassignClientProducer
          sSQL = String.Format("EXEC sDSK_Reassign_Client_Producer {0}, {1}, {2}, {3}", miEntityID, lEmployeeFromID, lEmployeeToID, lReassignmentScope)
        Case enumReassignmentType.eReassignClientCSR
          sSQL = String.Format("EXEC sDSK_Reassign_Client_CSR {0}, {1}, {2}, {3}", miEntityID, lEmployeeFromID, lEmployeeToID, lReassignmentScope)
        Case enumReassignmentType.eReassignPolicyProducer
          sSQL = String.Format("EXEC sDSK_Reassign_Policy_Producer {0}, {1}, {2}, ?", miEntityID, lEmployeeFromID, lEmployeeToID)
          ' The list is bound to the ? placeholder as an input varchar of up to 8000 characters;
          ' Trim removes single quotes only at either end, so "'12,34'" becomes "12,34".
          cmd.Parameters.Append(cmd.CreateParameter("@PolicyList", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 8000, sReassignmentList.Trim("'"c)))
        Case enumReassignmentType.eReassignPolicyCSR
          sSQL = String.Format("EXEC sDSK_Reassign_Policy_CSR {0}, {1}, {2}, ?", miEntityID, lEmployeeFromID, lEmployeeToID)
          cmd.Parameters.Append(cmd.CreateParameter("@PolicyList", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 8000, sReassignmentList.Trim("'"c)))
        Case enumReassignmentType.eReassignClientProspect
          ' The fourth argument here is the calling employee from HandleCall rather than the
          ' scope.
          sSQL = String.Format("EXEC sDSK_Reassign_Client_Prospect {0}, {1}, {2}, {3}", miEntityID, lEmployeeFromID, lEmployeeToID, Me.miEmployeeId)
      End Select

      Try
        cmd.CommandText = sSQL
        ' ADO timeouts are in seconds, so a reassignment may run for two minutes before failing
        ' into the Catch.
        cmd.CommandTimeout = 120
        rs = mclsAgency.DatabaseProxy.OpenADOCommand(cmd, False)

        ' Field 0 is the procedure's status: 0 means success and anything else means an error.
        If CLng(rs.Fields.Item(0).Value) = 0 Then
          clsBag.AddLong(0)
          clsBag.AddLong(CInt(CLng(rs.Fields.Item(1).Value)))
          ' Client producer and client CSR reassignments return an extra count in field 2, so
          ' their success reply has three values instead of two.
          If lReassignmentType = 2 Or lReassignmentType = 3 Then clsBag.AddLong(CInt(CLng(rs.Fields.Item(2).Value)))
        Else
          clsBag.AddLong(1)
          ' The error reply layout is 1, a number from field 1, then a message from field 2.
          clsBag.AddLong(CInt(rs.Fields.Item(1).Value))
          clsBag.AddString(CStr(rs.Fields.Item(2).Value))
        End If

        rs.Close()
        rs = Nothing
        ' -1 signals that the procedure ran; when the Catch runs instead, the function ends with
        ' no Return and yields 0.
        Return -1
      Catch e As Exception
        If rs IsNot Nothing AndAlso rs.State <> CInt(ADODB.ObjectStateEnum.adStateClosed) Then rs.Close()
        rs = Nothing
        ' The partly written bag is discarded, so the caller always gets the same three-value
        ' error layout of 1, 0 and the exception text.
        clsBag = New CRPCBag
        clsBag.AddLong(1)
        clsBag.AddLong(0)
        clsBag.AddString(e.ToString)
      End Try
    End Function
#End Region

#Region " ReassignByName "
    '----------------------------------------------------------------------------------------
    ' ReassignByName - This function reassigns all of the CSR or Producer for either all Clients
    '				   with a given name. By name reassignment is Client CSR or Client Producer
    '					 only.
    '----------------------------------------------------------------------------------------
		<CLSCompliant(False)> Public Function ReassignByName(ByVal sFromName As String, ByVal sToName As String, ByVal lEmployeeToID As Long, ByVal lReassignmentType As Long, ByRef clsBag As CRPCBag) As Long
			'DESCRIPTION: This function reassigns all of the CSR or Producer for either all Clients
			'					with a given name. By name reassignment is Client CSR or Client Producer
   		'						only.
			'----------------------------------------------------------------------------------------
      Dim rs As ADODB.Recordset
      Dim sSQL As String = ""

      Select Case lReassignmentType
        Case enumReassignmentType.eReassignProducerAlpha
          ' Names pass through DBString before being placed in the command text; the fourth
          ' argument is HandleCall's all-or-client value.
          sSQL = String.Format("EXEC sDSK_Reassign_Client_Producer_By_Name {0}, {1}, {2}, {3}", miEntityID, DBString(sFromName, False), DBString(sToName, False), lEmployeeToID)
        Case enumReassignmentType.eReassignCSRAlpha
          sSQL = String.Format("EXEC sDSK_Reassign_Client_CSR_By_Name {0}, {1}, {2}, {3}", miEntityID, DBString(sFromName, False), DBString(sToName, False), lEmployeeToID)
      End Select

      Try
        rs = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)

        ' The success reply here is only 0 and field 1, with no third value for either type.
        If CLng(rs.Fields.Item(0).Value) = 0 Then
          clsBag.AddLong(0)
          clsBag.AddLong(CInt(CLng(rs.Fields.Item(1).Value)))
        Else
          clsBag.AddLong(1)
          clsBag.AddLong(CInt(rs.Fields.Item(1).Value))
          clsBag.AddString(CStr(rs.Fields.Item(2).Value))
        End If

        rs.Close()
        rs = Nothing
        Return -1
      Catch e As Exception
        If rs IsNot Nothing AndAlso rs.State <> CInt(ADODB.ObjectStateEnum.adStateClosed) Then rs.Close()
        rs = Nothing
        clsBag = New CRPCBag
        clsBag.AddLong(1)
        clsBag.AddLong(0)
        clsBag.AddString(e.ToString)
      End Try
    End Function
#End Region

#Region " GetClientCount "
    '----------------------------------------------------------------------------------------
    ' GetClientCount - Get the number of clients a particular producer or CSR is assigned to
    '----------------------------------------------------------------------------------------
		<CLSCompliant(False)> Public Function GetClientCount(ByVal sFromName As String, ByVal sToName As String, ByVal lReassignmentType As Long, ByRef clsBag As CRPCBag) As Long
			Dim rs As ADODB.Recordset
  		Dim sSQL As String = ""

    	' Count queries take only the entity and the two names, and the reply uses the same
    	' status-first layout as ReassignByName.
    	Select Case lReassignmentType
				Case enumReassignmentType.eReassignProducerAlpha
			    sSQL = String.Format("EXEC sDSK_Reassign_Producer_Count {0}, {1}, {2}", miEntityID, DBString(sFromName, False), DBString(sToName, False))
  			Case enumReassignmentType.eReassignCSRAlpha
    		  sSQL = String.Format("EXEC sDSK_Reassign_CSR_Count {0}, {1}, {2}", miEntityID, DBString(sFromName, False), DBString(sToName, False))
      End Select

  		Try
      	rs = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)

    		If CLng(rs.Fields.Item(0).Value) = 0 Then
      			clsBag.AddLong(0)
      			' CInt throws OverflowException for a count beyond the Integer range, and the
      			' Catch turns that into an error reply.
      			clsBag.AddLong(CInt(CLng(rs.Fields.Item(1).Value)))
  			Else
  				clsBag.AddLong(1)
				  clsBag.AddLong(CInt(rs.Fields.Item(1).Value))
  				clsBag.AddString(CStr(rs.Fields.Item(2).Value))
  			End If

  			rs.Close()
  			rs = Nothing
  			Return -1
      Catch e As Exception
  			If rs IsNot Nothing AndAlso rs.State <> CInt(ADODB.ObjectStateEnum.adStateClosed) Then rs.Close()
  			rs = Nothing
  			' Errors are handled as in the other methods: a rebuilt bag of 1, 0 and the exception
  			' text, and a return value of 0.
  			clsBag = New CRPCBag
  			clsBag.AddLong(1)
  			clsBag.AddLong(0)
  			clsBag.AddString(e.ToString)
  		End Try
  	End Function
#End Region

	End Class
#End Region

#End Region
