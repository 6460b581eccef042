' Serves lookup, login-user, entity and ACORD form queries through the IPhxHandler dispatch, and
' also offers public task and alert writers for code that constructs the class with an agency
' directly. HandleCall reads a state string from the first method parameter, routes by method type
' to one private query, serializes the result into a new param, and writes the state back into
' that first parameter. Each query builds a stored-procedure SqlCommand and runs it through the
' agency's DatabaseProxy. Reader results are turned into an ADO classic recordset by
' CADOConverter. The processing methods report failure as False instead of throwing.
Option Strict On
Option Explicit On

Imports PhxLibS
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports ADODB
Imports MelviVan
Imports JaltaVo
Imports System.Exception
Imports System.Data.Common

Public Class CSystem
	Implements PhxLibS.IPhxHandler

	'--------------------------------------------------------------------------
	'               The CSystem Class is an Component which provides
	'       access to the System Configuration Variables which are
	'       contained in the SISSysCfg table in SQL and it provides
	'       access to the SIS_DataAccess table which is also in the SQL
	'---------------------------------------------------------------------------
	Private Const OBJTYPE As Integer = 38000
    Private Const CLASS_NAME As String = "CSystem"
    ''' <summary>
    ''' Set either by the agency constructor or by each HandleCall. All database work goes through
    ''' its DatabaseProxy, so on an instance built with the parameterless constructor the public
    ''' processing methods return False until an agency is set.
    ''' </summary>
    Private mclsAgency As PhxLibS.CAgency
    Private miEmployeeId As Integer
	Private msState As String
    ''' <summary>
    ''' Leaves the agency unset; HandleCall or the other constructor must supply it before any
    ''' database call.
    ''' </summary>
    Public Sub New()
		'Used to create as resource object for .NET
	End Sub
	Public Sub New(ByVal clsAgency As PhxLibS.CAgency)
		mclsAgency = clsAgency
	End Sub
	''' <summary>
	''' MethodType values routed by HandleCall; each one also fixes how many arguments HandleCall
	''' reads after the state parameter.
	''' </summary>
	Private Enum enumMethodType
		mtGetLookupInfo = 1
		mtGetLoginUserData = 2
		mtGetEntityData = 3
		mtGetACORDFormList = 4
		mtGetACORDFormInfo = 5
	End Enum

	''' <summary>
	''' Holds the state string that HandleCall reads from the first method parameter and writes back
	''' after dispatch.
	''' </summary>
	Private Property State() As String
		Get
			Return msState
		End Get
		Set(ByVal Value As String)
			msState = Value
		End Set
	End Property


    ''' <summary>
    ''' Parameters are numbered from 1. Params(1) carries the state for every method type, and the
    ''' call's arguments follow from Params(2), e.g. mtGetACORDFormInfo reads nine arguments,
    ''' Params(2) through Params(10), in the order GetACORDFormInfo declares them. Each argument is
    ''' converted with CStr, CInt, CLng or CBool, so a value of the wrong kind fails the call, and
    ''' the message is prefixed with the class name.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal intEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall
        Dim clsParam As New PhxLibS.CPhxParam
        mclsAgency = clsAgency
        miEmployeeId = intEmployeeId

        Try
            Dim clsMeth As PhxLibS.CPhxMethod = clsMethod

            'always have a state sent with the first param
            State = CStr(clsMeth.Params(1).DeSerializeParamData(False))

            Select Case clsMeth.MethodType
                Case enumMethodType.mtGetLookupInfo
                    'lookup table data for an entity, returned as a record set
                    clsParam.SerializeRecordsetParam(GetLookupInfo(CInt(CLng(clsMeth.Params(2).DeSerializeParamData(False))), CStr(clsMeth.Params(3).DeSerializeParamData(False))))

                Case enumMethodType.mtGetLoginUserData
                    clsParam.SerializeRecordsetParam(GetLoginUserData(CStr(clsMeth.Params(2).DeSerializeParamData(False))))

                Case enumMethodType.mtGetEntityData
                    clsParam.SerializeRecordsetParam(GetEntityData(CInt(clsMeth.Params(2).DeSerializeParamData(False))))

                Case enumMethodType.mtGetACORDFormList
                    clsParam.SerializeRecordsetParam(GetACORDFormList(CStr(clsMeth.Params(2).DeSerializeParamData(False)), CStr(clsMeth.Params(3).DeSerializeParamData(False))))

                Case enumMethodType.mtGetACORDFormInfo
                    clsParam.SerializeStringParam(GetACORDFormInfo(CInt(clsMeth.Params(2).DeSerializeParamData(False)), CBool(clsMeth.Params(3).DeSerializeParamData(False)), CStr(clsMeth.Params(4).DeSerializeParamData(False)), CBool(clsMeth.Params(5).DeSerializeParamData(False)), CInt(clsMeth.Params(6).DeSerializeParamData(False)), CInt(clsMeth.Params(7).DeSerializeParamData(False)), CStr(clsMeth.Params(8).DeSerializeParamData(False)), CStr(clsMeth.Params(9).DeSerializeParamData(False)), CInt(clsMeth.Params(10).DeSerializeParamData(False))))

                Case Else
                    ' The reference combines object and method, e.g. ObjType 38 with MethodType 6
                    ' is reported as 38006.
                    Throw New Exception("Not implemented MethodRef: " & ((clsMeth.ObjType * 1000) + clsMeth.MethodType))

            End Select
            'write state of the object to the first param
            clsMeth.Params(1).SerializeStringParam(State)

            Return clsParam

        Catch ex As Exception
            Throw New Exception(CLASS_NAME & ": " & ex.Message)
        End Try
    End Function

#Region "Getters"


#End Region


#Region "Seters"

    ''' <summary>
    ''' Return records attached to the line of business. Also do the language
    ''' ordering query.
    ''' </summary>
    ''' <param name="intEntityID">EntityID of the object that the record links to</param>
    ''' <param name="strTableName">Table name to retrieve a recordset for</param>
    ''' <returns></returns>
    ''' <remarks>Do not pass in user-defined input to this method.</remarks>
    Private Function GetLookupInfo(ByVal intEntityID As Integer, ByVal strTableName As String) As ADODB.Recordset
        ' Each parameter is added and then given its value through the last index, so every Value
        ' lands on the parameter just added. The reader is disposed when the Using block exits,
        ' after CADOConverter has built the recordset. The error message reports the table name
        ' rather than strProgress.
        Dim cmdSQL As New SqlCommand
        Dim strProgress As String = String.Empty
        Try
            With cmdSQL
                strProgress = "Building command object"
                .CommandText = "sSYS_LookupTables"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = intEntityID
                .Parameters.Add("@TableName", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = strTableName
            End With

            strProgress = "Executing SQL"
            Using rdrLookupData As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)
                strProgress = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(rdrLookupData)
            End Using

        Catch ex As System.Exception
            Throw New Exception("CSystem.GetLookupInfo: Unable to retrieve lookup information for table: " & strTableName & ControlChars.CrLf & ex.ToString)
        End Try

    End Function

    Private Function GetLoginUserData(ByVal strLoginID As String) As ADODB.Recordset
        ' Runs sSYS_GetLoginUserData for one login name, which allows up to 50 characters; on
        ' failure, the exception text includes the login id.
        Dim cmdSQL As New SqlCommand
        Dim strProgress As String = String.Empty
        Try
            With cmdSQL
                strProgress = "Building command object"
                .CommandText = "sSYS_GetLoginUserData"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@LoginID", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = strLoginID
            End With

            strProgress = "Executing SQL"
            Using rdrLoginUserData As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)
                strProgress = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(rdrLoginUserData)
            End Using

        Catch ex As System.Exception
            Throw New Exception("CSystem.GetLoginUserData: Unable to retrieve login information for user: " & strLoginID & ControlChars.CrLf & ex.ToString)
        End Try
    End Function

    Private Function GetEntityData(ByVal intEntityID As Integer) As ADODB.Recordset
        ' @EntityID is declared SmallInt although the argument is an Integer, so the id must lie
        ' between -32768 and 32767 for the command to run.
        Dim cmdSQL As New SqlCommand
        Dim strProgress As String = String.Empty
        Try
            With cmdSQL
                strProgress = "Building command object"
                .CommandText = "sSYS_GetEntityData"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.SmallInt)
                .Parameters(.Parameters.Count - 1).Value = intEntityID
            End With

            strProgress = "Executing SQL"
            Using rdrEntityData As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)
                strProgress = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(rdrEntityData)
            End Using

        Catch ex As System.Exception
            Throw New Exception("CSystem.GetEntityData: Unable to retrieve entity information for entity: " & intEntityID & ControlChars.CrLf & ex.ToString)
        End Try
    End Function

    Private Function GetACORDFormList(ByVal strFormState As String, ByVal strFormGroupName As String) As ADODB.Recordset
        ' @State is declared with 11 characters and @FormGroupName with 255; both strings come
        ' straight from the request parameters.
        Dim cmdSQL As New SqlCommand
        Dim strProgress As String = String.Empty
        Try
            With cmdSQL
                strProgress = "Building command object"
                .CommandText = "sFORM_GetACORDForms"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@State", SqlDbType.VarChar, 11)
                .Parameters(.Parameters.Count - 1).Value = strFormState
                .Parameters.Add("@FormGroupName", SqlDbType.VarChar, 255)
                .Parameters(.Parameters.Count - 1).Value = strFormGroupName
            End With

            strProgress = "Executing SQL"
            Using rdrFormList As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)
                strProgress = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(rdrFormList)
            End Using

        Catch ex As System.Exception
            Throw New Exception("CSystem.GetACORDFormList: Unable to retrieve ACORD Form list: " & ControlChars.CrLf & ex.ToString)
        End Try
    End Function

    Private Function GetACORDFormInfo(ByVal ID As Integer, ByVal IsPolicy As Boolean, ByVal TemplateName As String, ByVal UseEnterprise As Boolean, ByVal XSetVehicleID As Integer, ByVal XSetVehicleHeaderID As Integer, ByVal XSetLocationIDs As String, ByVal XSetSubLocationIDs As String, ByVal XSetAdditionalInterestID As Integer) As String
        ' Unlike the other queries, this one returns a single String from ExecuteScalar. It also
        ' puts strProgress in its error message, so a failure shows whether it came while building
        ' the command ("Building command object") or running it ("Executing SQL").
        Dim cmdSQL As New SqlCommand
        Dim strProgress As String = String.Empty
        Try
            With cmdSQL
                strProgress = "Building command object"
                .CommandText = "sFORM_GetFormInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@ID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = ID
                .Parameters.Add("@Policy", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = IsPolicy
                .Parameters.Add("@Template", SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = TemplateName
                .Parameters.Add("@Enterprise", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = UseEnterprise
                .Parameters.Add("@XSetVehicleID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = XSetVehicleID
                .Parameters.Add("@XSetVehicleHeaderID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = XSetVehicleHeaderID
                .Parameters.Add("@XSetLocationIDs", SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = XSetLocationIDs
                .Parameters.Add("@XSetSubLocationIDs", SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = XSetSubLocationIDs
                .Parameters.Add("@XSetAdditionalInterestID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = XSetAdditionalInterestID
            End With

            strProgress = "Executing SQL"
            Return CType(mclsAgency.DatabaseProxy.ExecuteScalar(cmdSQL), String)
        Catch ex As System.Exception
            Throw New Exception("CSystem.GetACORDFormInfo: Unable to retrieve ACORD Form information: " & strProgress & ControlChars.CrLf & ex.ToString)
        End Try
    End Function

#End Region

#Region "Processing"

    ''' <summary>
    ''' The result starts False and becomes True only after ExecuteNonQuery returns. A failure
    ''' disposes the command and is rethrown by the inner handler. The outer handler catches it and
    ''' writes it to the debug output, so callers see False rather than an exception.
    ''' </summary>
    Public Function SetTaskAsProcessed(ByVal iTaskID As Integer) As Boolean

        Dim clsCommand As SqlCommand

        Try
            SetTaskAsProcessed = False
            clsCommand = New SqlCommand

            Try
                With clsCommand
                    .CommandText = "sSYS_SetTaskAsProcessed"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@MktTaskID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iTaskID
                End With

                mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)
            Catch ex As System.Exception
                clsCommand.Dispose()
                Throw New Exception(ex.ToString)

            End Try
            ' The success path disposes the command here, and the inner catch does so on failure,
            ' so the command is disposed on both paths.
            clsCommand.Dispose()
            SetTaskAsProcessed = True

        Catch exL As Exception

            Debug.Write(exL.ToString)

        Finally



        End Try

    End Function

    ''' <summary>
    ''' Follows the same pattern as SetTaskAsProcessed, differing only in running
    ''' sSYS_SetTaskAsInProcess, so callers likewise get False instead of an exception on any
    ''' failure.
    ''' </summary>
    Public Function SetTaskAsInProcess(ByVal iTaskID As Integer) As Boolean

        Dim clsCommand As SqlCommand

        Try
            SetTaskAsInProcess = False
            clsCommand = New SqlCommand

            Try
                With clsCommand
                    .CommandText = "sSYS_SetTaskAsInProcess"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@MktTaskID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iTaskID
                End With

                mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)
            Catch ex As System.Exception
                clsCommand.Dispose()
                Throw New Exception(ex.ToString)

            End Try
            clsCommand.Dispose()
            SetTaskAsInProcess = True

        Catch exL As Exception

            Debug.Write(exL.ToString)

        Finally



        End Try

    End Function


    ''' <summary>
    ''' Inserts an alert through sSYS_Alert_Add and returns True once the command has run. On any
    ''' failure it returns False after the exception text goes to the debug output.
    ''' </summary>
    Public Function AddAlert(ByVal iAlertTypeID As Integer, ByVal iEmployeeID As Integer, ByVal sSubType As String, ByVal sCategory As String, ByVal sMessage As String, ByVal sAdditionalInfo As String, ByVal iAlertStatus As Integer, ByVal iMktTaskId As Integer) As Boolean

        Dim clsCommand As SqlCommand

        Try
            AddAlert = False
            clsCommand = New SqlCommand

            Try
                With clsCommand
                    .CommandText = "sSYS_Alert_Add"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@AlertTypeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iAlertTypeID

                    ' @EmployeeID and @AlertStatus are SmallInt, so their Integer arguments must
                    ' fit between -32768 and 32767. The VarChar parameters are added without a
                    ' size, so each takes its length from the string supplied.
                    .Parameters.Add("@EmployeeID", SqlDbType.SmallInt)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    .Parameters.Add("@SubType", SqlDbType.VarChar)
                    .Parameters(.Parameters.Count - 1).Value = sSubType

                    .Parameters.Add("@Category", SqlDbType.VarChar)
                    .Parameters(.Parameters.Count - 1).Value = sCategory

                    .Parameters.Add("@Message", SqlDbType.VarChar)
                    .Parameters(.Parameters.Count - 1).Value = sMessage

                    .Parameters.Add("@AdditionalInfo", SqlDbType.VarChar)
                    .Parameters(.Parameters.Count - 1).Value = sAdditionalInfo

                    .Parameters.Add("@AlertStatus", SqlDbType.SmallInt)
                    .Parameters(.Parameters.Count - 1).Value = iAlertStatus

                    .Parameters.Add("@ClearInd", SqlDbType.Bit)
                    ' Every alert added here is stored with the clear indicator at 0; no argument
                    ' lets a caller change it.
                    .Parameters(.Parameters.Count - 1).Value = 0

                    .Parameters.Add("@iMktTaskId", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMktTaskId

                End With

                mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)
            Catch ex As System.Exception
                clsCommand.Dispose()

                Throw New Exception(ex.ToString)

            End Try
            clsCommand.Dispose()
            AddAlert = True

        Catch exL As Exception

            Debug.Write(exL.ToString)

        Finally

        End Try

    End Function

#End Region
End Class
