Imports System.Data.SqlClient

Imports PhxLibS
Imports SELRENOR = ObvaNex

Public Class CMarketing : Implements IPhxHandler

    ''' <summary>
    ''' Only the first member is given a value, so the values run from 1 to 31 in declaration order:
    ''' efuncMKT_List_Select is 2 and efuncMKT_Get_Marketing_Campaign is 31. Inserting or reordering
    ''' a member renumbers every member after it, which breaks clients that send the old numbers.
    ''' </summary>
    Private Enum enumMethodType As Integer
        efuncMKT_List_Data_Get = 1
        efuncMKT_List_Select
        efuncMKT_ToDoStep_Data_Get
        efuncMKT_List_Data_Add
        efuncMKT_List_Data_Mod
        efuncMKT_ToDoStep_Data_Mod
        efuncMKT_QuickView_Get
        efuncMKT_Load_Import_History
        efuncMKT_Get_Import_History_Record_Count
        efuncMKT_Delete_Import_History
        efuncMKT_Load_Import_Criteria
        efuncMKT_Delete_Import_Criteria
        efuncMKT_Save_Import_Criteria
        efuncMKT_Delete_Unsaved_Criteria
        efuncMKT_Load_Matched_Data
        efuncMKT_Get_Partner_XE_Fields
        efuncMKT_Get_Profile_Classes
        efuncMKT_Get_Profile_Statuses
        efuncMKT_Get_Profile_Types
        efuncMKT_Load_Combo_Data
        efuncMKT_Validate_Import_Data
        efuncMKT_Overwrite_Import_Criteria
        efuncMKT_Delete_Import_Table
        efuncMKT_Create_Import_Table
        efuncMKT_Populate_Import_Table
        efuncMKT_Get_Import_Criteria_Counts
        efuncMKT_Import_Marketing_Data
        efuncMKT_Get_Import_Table
        efuncMKT_Delete_Campaign_Reminder
        efuncMKT_Get_Campaign_Reminder
        efuncMKT_Get_Marketing_Campaign
    End Enum

    Private Const OBJTYPE As Long = 30000
    Private Const CLASS_NAME As String = "CMarketing"

    ''' <summary>
    ''' These parameter names are shared by every worker. SqlClient binds stored-procedure
    ''' parameters by name, so each procedure must declare parameters spelled exactly like these.
    ''' </summary>
    Private Const PARAM_ENTITY_ID As String = "@EntityID"
    Private Const PARAM_EMPLOYEE_ID As String = "@EmployeeID"

    ''' <summary>
    ''' The logger is keyed to the runtime type. Each worker logs its error here before rethrowing.
    ''' </summary>
    Private mclsLog As New MelviVan.CLog(Me.GetType)
    ''' <summary>
    ''' Assigned at the start of every HandleCall. Workers reach the database only through its
    ''' DatabaseProxy.
    ''' </summary>
    Private mclsAgency As CAgency
    Private miEntityID As Integer
    Private miEmployeeID As Integer
    Private msState As String

    ''' <summary>
    ''' Read only to add the client state to each worker's error message.
    ''' </summary>
    Private Property State() As String
        Get
            Return msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property

    '************************************************************************************************ 
    '**  Handles the call to the function from the ordinary client 
    '************************************************************************************************ 
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod, ByVal clsAgency As CAgency, ByVal iEmployeeID As Integer) As CPhxParam Implements IPhxHandler.HandleCall

        ' These locals hold the unpacked values. Only those belonging to the case that runs get
        ' filled.
        Dim lparam As String
        Dim bag As MelviVan.CRPCBag
        Dim rsList As ADODB.Recordset
        Dim rsListItem As ADODB.Recordset
        Dim rsNotes As ADODB.Recordset
        Dim rsToDoList As ADODB.Recordset
        Dim rsAssignedEmps As ADODB.Recordset

        Dim clsPhxRes As New CPhxParam
        Dim lListID As Integer
        Dim lNoteID As Integer
        Dim iMarketingID As Integer
        Dim lCampaginID As Long
        Dim lCampaignItemID As Long
        Dim iImportHistoryID As Integer
        Dim iProfileClassID As Integer
        Dim iImportCriteriaID As Integer
        Dim sCriteriaName As String
        Dim iImportCriteriaID1 As Integer
        Dim iProfileTypeID As Integer
        Dim iProfileStatusID As Integer
        Dim iImportCriteriaID2 As Integer
        Dim sTableName As String
        Dim sImportTableName As String
        Dim sFieldList As String
        Dim sInsertStatement As String
        Dim sValueStatement As String
        Dim sCriteriaName1 As String
        Dim sQueryType As String
        Dim sCriteria As String
        Dim iListID As Integer

        Dim sCampaign As String
        Dim sCampaignItem As String
        Dim sNote As String
        Dim sToDoList As String
        Dim sAssignedEmpsOrg As String
        Dim sActionType As String

        ' Must be assigned before the Select runs, because every worker reads
        ' mclsAgency.DatabaseProxy.
        mclsAgency = clsAgency

        Try


            '****************************************************************************************** 
            '****  We look at all the indivdual methods that are available to be called *************** 
            '****  be the ordinary client. 
            '******************************************************************************************


            '****************************************************************************************** 
            '****  Load up the details from the request 
            '******************************************************************************************

            Dim clsMeth = clsMethod

            ' All method arguments travel inside this single byte array at position 2. If the
            ' deserialized value is not a Byte array, CType throws InvalidCastException, and the
            ' handler's catch wraps it.
            Dim bytParamData() As Byte = CType(clsMeth.Params.Item(2).DeSerializeParamData(True), Byte())

            ' The bag is read in sequence: each Get call consumes the next value. The Get calls
            ' below, starting with the entity id, must therefore follow the exact order in which
            ' the client added the values.
            bag = New MelviVan.CRPCBag(bytParamData)

            '****************************************************************************************** 
            '****  The very first thing to do is to un-pack all the variables from the call ******** 
            '******************************************************************************************

            miEntityID = bag.GetLong
            ' The employee id comes from the handler argument, not from the bag, so the client
            ' cannot supply it in the payload.
            miEmployeeID = iEmployeeID

            '****************************************************************************************** 
            '****  Now we look at the different methods that are available and switch on them ********* 
            '******************************************************************************************
            Select Case clsMeth.MethodType



                ' Read methods reuse the bag the worker returns, which holds one recordset, as the
                ' reply.
                Case enumMethodType.efuncMKT_List_Data_Get
                    '****  Unpack the parameters
                    lListID = bag.GetLong

                    '****  Carry out the action
                    bag = MarketingList_Get(lListID)

                ' A free-text parameter is read first and then the query type. Both reach the
                ' select procedure unchanged.
                Case enumMethodType.efuncMKT_List_Select
                    '****  Unpack the parameters
                    lparam = bag.GetString
                    sQueryType = bag.GetString

                    '****  Carry out the action
                    bag = MarketingList_Select(lparam, sQueryType)

                ' The list id is read into iListID here, while the list fetch uses lListID; both
                ' are Integer.
                Case enumMethodType.efuncMKT_ToDoStep_Data_Get
                    '****  Unpack the parameters
                    iListID = bag.GetLong

                    '****  Carry out the action
                    bag = Marketing_ToDoStep_Get(iListID)

                ' Write methods return a Boolean, so these cases build a fresh bag that holds only
                ' that flag.
                Case enumMethodType.efuncMKT_List_Data_Add

                    '****  Unpack the parameters
                    rsList = CType(bag.GetRecordSet, ADODB.Recordset)
                    ' Five recordsets must arrive in this order: list, list item, notes, to-do
                    ' list, assigned employees.
                    rsListItem = CType(bag.GetRecordSet, ADODB.Recordset)
                    rsNotes = CType(bag.GetRecordSet, ADODB.Recordset)
                    rsToDoList = CType(bag.GetRecordSet, ADODB.Recordset)
                    rsAssignedEmps = CType(bag.GetRecordSet, ADODB.Recordset)

                    '****  load the return bag with the relevant data
                    bag = New MelviVan.CRPCBag
                    bag.AddBoolean(Marketing_List_Add(rsList, rsListItem, rsNotes, rsToDoList, rsAssignedEmps))

                ' Six strings come first, then the marketing id. The modify procedure's @Result
                ' bit becomes the flag sent back.
                Case enumMethodType.efuncMKT_List_Data_Mod

                    '****  Unpack the parameters
                    sCampaign = bag.GetString
                    sCampaignItem = bag.GetString
                    sNote = bag.GetString
                    sToDoList = bag.GetString
                    sAssignedEmpsOrg = bag.GetString
                    sActionType = bag.GetString
                    ' Read last, after the action type, matching its position in the client's bag.
                    iMarketingID = bag.GetLong

                    '****  load the return bag with the relevant data
                    bag = New MelviVan.CRPCBag
                    bag.AddBoolean(Marketing_List_Mod(sCampaign, sCampaignItem, sNote, sToDoList, sAssignedEmpsOrg, sActionType, iMarketingID))

                ' The list item id is read first, then the new note id.
                Case enumMethodType.efuncMKT_ToDoStep_Data_Mod

                    '****  Unpack the parameters
                    lListID = bag.GetLong
                    lNoteID = bag.GetLong

                    '****  load the return bag with the relevant data
                    bag = New MelviVan.CRPCBag
                    bag.AddBoolean(Marketing_ToDoStep_Mod(lListID, lNoteID))

                ' The campaign id is read first, then the campaign item id.
                Case enumMethodType.efuncMKT_QuickView_Get
                    '****  Unpack the parameters
                    lCampaginID = bag.GetLong
                    lCampaignItemID = bag.GetLong

                    '****  Carry out the action
                    bag = Marketing_QuickView_Get(lCampaginID, lCampaignItemID)

                ' This method takes no values beyond the entity id that was already read.
                Case enumMethodType.efuncMKT_Load_Import_History
                    '****  Carry out the action
                    bag = LoadImportHistory()

                Case enumMethodType.efuncMKT_Get_Import_History_Record_Count
                    '****  Unpack the parameters
                    iImportHistoryID = bag.GetLong

                    '****  Carry out the action
                    bag = GetImportHistoryRecordCount(iImportHistoryID)

                ' The reply is the bag that DeleteImportHistory builds, which holds the
                ' procedure's result set.
                Case enumMethodType.efuncMKT_Delete_Import_History
                    '****  Unpack the parameters
                    iImportHistoryID = bag.GetLong

                    '****  Carry out the action
                    bag = DeleteImportHistory(iImportHistoryID)

                Case enumMethodType.efuncMKT_Load_Import_Criteria
                    '****  Unpack the parameters
                    iProfileClassID = bag.GetLong

                    '****  Carry out the action
                    bag = LoadImportCriteria(iProfileClassID)

                Case enumMethodType.efuncMKT_Delete_Import_Criteria
                    '****  Unpack the parameters
                    iImportCriteriaID = bag.GetLong

                    '****  Carry out the action
                    bag = DeleteImportCriteria(iImportCriteriaID)

                ' The criteria id is read first, then the name, which the worker caps at 60
                ' characters.
                Case enumMethodType.efuncMKT_Save_Import_Criteria
                    '****  Unpack the parameters
                    iImportCriteriaID = bag.GetLong
                    sCriteriaName = bag.GetString
                    '****  Carry out the action
                    bag = SaveImportCriteria(iImportCriteriaID, sCriteriaName)

                ' Only the entity id read above is used.
                Case enumMethodType.efuncMKT_Delete_Unsaved_Criteria
                    '****  Carry out the action
                    bag = DeleteUnsavedCriteria()

                ' GetLong with empty parentheses is the same call as the bare GetLong used
                ' elsewhere.
                Case enumMethodType.efuncMKT_Load_Matched_Data
                    '****  Unpack the parameters
                    iImportCriteriaID1 = bag.GetLong()

                    '****  Carry out the action
                    bag = LoadMatchedData(iImportCriteriaID1)

                Case enumMethodType.efuncMKT_Get_Partner_XE_Fields
                    '****  Unpack the parameters
                    iProfileClassID = bag.GetLong

                    '****  Carry out the action
                    bag = GetPartnerXEFields(iProfileClassID)

                Case enumMethodType.efuncMKT_Get_Profile_Classes
                    '****  Carry out the action
                    bag = GetProfileClasses()

                Case enumMethodType.efuncMKT_Get_Profile_Statuses
                    '****  Carry out the action
                    bag = GetProfileStatuses()

                Case enumMethodType.efuncMKT_Get_Profile_Types
                    '****  Unpack the parameters
                    iProfileClassID = bag.GetLong

                    '****  Carry out the action
                    bag = GetProfileTypes(iProfileClassID)

                Case enumMethodType.efuncMKT_Load_Combo_Data
                    '****  Unpack the parameters
                    iImportCriteriaID = bag.GetLong

                    '****  Carry out the action
                    bag = LoadComboData(iImportCriteriaID)

                ' The table name is passed to the validation procedure as read; the worker caps it
                ' at 50 characters.
                Case enumMethodType.efuncMKT_Validate_Import_Data
                    '****  Unpack the parameters
                    sTableName = bag.GetString

                    '****  Carry out the action
                    bag = ValidateImportData(sTableName)

                Case enumMethodType.efuncMKT_Overwrite_Import_Criteria
                    '****  Unpack the parameters
                    iImportCriteriaID2 = bag.GetLong
                    sCriteriaName1 = bag.GetString

                    '****  Carry out the action
                    bag = OverwriteImportCriteria(iImportCriteriaID2, sCriteriaName1)

                ' The same table-name value is read by the delete, create and get cases; each
                ' worker sends at most 50 characters of it.
                Case enumMethodType.efuncMKT_Delete_Import_Table
                    '****  Unpack the parameters
                    sImportTableName = bag.GetString

                    '****  Carry out the action
                    bag = DeleteImportTable(sImportTableName)

                Case enumMethodType.efuncMKT_Create_Import_Table
                    '****  Unpack the parameters
                    sImportTableName = bag.GetString
                    ' The field list follows the table name and is sent as at most 4000
                    ' characters.
                    sFieldList = bag.GetString

                    '****  Carry out the action
                    bag = CreateImportTable(sImportTableName, sFieldList)

                ' The insert and value texts are passed to sMKT_PopulateImportTable unchanged. The
                ' worker's parameters cap them at 1000 and 3000 characters.
                Case enumMethodType.efuncMKT_Populate_Import_Table
                    '****  Unpack the parameters
                    sInsertStatement = bag.GetString
                    sValueStatement = bag.GetString

                    '****  Carry out the action
                    bag = PopulateImportTable(sInsertStatement, sValueStatement)

                ' The criteria name is read first, then the criteria id.
                Case enumMethodType.efuncMKT_Get_Import_Criteria_Counts
                    '****  Unpack the parameters
                    sCriteriaName = bag.GetString
                    ' The second value is read as a number and held in the String sCriteria.
                    ' Passing it to GetImportCriteriaCounts converts it back to Integer, sent as
                    ' @ImportCriteriaID; for example, 42 becomes "42" and then 42 again.
                    sCriteria = bag.GetLong()

                    '****  Carry out the action
                    bag = GetImportCriteriaCounts(sCriteriaName, sCriteria)

                ' The table name comes first, then the profile class, type and status ids, in that
                ' order.
                Case enumMethodType.efuncMKT_Import_Marketing_Data
                    '****  Unpack the parameters
                    sTableName = bag.GetString
                    iProfileClassID = bag.GetLong
                    iProfileTypeID = bag.GetLong
                    iProfileStatusID = bag.GetLong

                    '****  Carry out the action
                    bag = ImportMarketingData(sTableName, iProfileClassID, iProfileTypeID, iProfileStatusID)

                Case enumMethodType.efuncMKT_Get_Import_Table

                    sImportTableName = bag.GetString

                    '****  Carry out the action
                    bag = GetImportTable(sImportTableName)
                ' The reply holds True unless the procedure throws.
                Case enumMethodType.efuncMKT_Delete_Campaign_Reminder
                    'Unpack the parameters
                    iListID = bag.GetLong

                    'Carry out the action
                    bag = DeleteCampaignReminder(iListID)

                Case enumMethodType.efuncMKT_Get_Campaign_Reminder
                    'Unpack the parameters
                    iListID = bag.GetLong

                    '****  load the return bag with the relevant data
                    bag = GetCampaignReminder(iListID)
                Case enumMethodType.efuncMKT_Get_Marketing_Campaign
                    '****  Unpack the parameters and carry out the action
                    bag = GetMarketingCampaign(bag.GetString)
                Case Else
                    ' Concatenation binds more loosely than addition, so the number is computed
                    ' first. For example, ObjType 30 with MethodType 32 gives "Not implemented
                    ' MethodRef: 30032".
                    Throw New Exception("Not implemented MethodRef: " & (clsMeth.ObjType * 1000) + clsMeth.MethodType)

            End Select

            '****************************************************************************************** 
            '****  We have a bag ready to despatch as the return *************************************** 
            '******************************************************************************************

            clsPhxRes.SerializeRPCBag(bag)
            ' Reached only when a case ran, because Case Else throws.
            Return clsPhxRes

        Catch ex As Exception

            ' Only the message is kept. The worker has already logged the full exception and
            ' embedded ex.ToString in that message.
            Throw New Exception("CMarketing: " & ex.Message)

        End Try

    End Function


    ''' <summary>
    ''' Fetches one marketing list for the current entity and returns it as a single ADO recordset
    ''' in a new bag. The bag is assigned to the function name before the Try, but an error still
    ''' throws rather than returning it empty.
    ''' </summary>
    Private Function MarketingList_Get(ByVal iListID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        ' sSQL holds a stage label, not SQL: "Building command object", "Executing SQL" or
        ' "Converting to ADO classic recordset". The error message uses it to say which step
        ' failed.
        Dim sSQL As String = ""

        MarketingList_Get = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_MarketingList_GET"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                ' Parameters.Count - 1 points at the parameter just added, so each Add must be
                ' followed at once by its value assignment. Moving a line between them sets the
                ' value on the wrong parameter.
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iListID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            ' The conversion has to stay inside the Using block, because the reader is disposed at
            ' End Using.
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                MarketingList_Get.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using


        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in Getting Marketing List. Client State is {1}", sSQL, Me.State)
            ' The error is logged before the rethrow, so the log keeps the original exception even
            ' if the caller discards the wrapper.
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.sMKT_MarketingList_GET: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Runs the list select procedure with a free-text parameter and a query type, and returns the
    ''' rows as one recordset.
    ''' </summary>
    Private Function MarketingList_Select(ByVal sParam As String, ByVal sQueryType As String) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        MarketingList_Select = New MelviVan.CRPCBag

        Try

            With objCmd


                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_MarketingList_SELECT"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                ' No size is given, so SqlClient takes the length from the value sent.
                .Parameters.Add("@Para", SqlDbType.VarChar)
                .Parameters(.Parameters.Count - 1).Value = sParam

                .Parameters.Add("@QueryType", SqlDbType.VarChar)
                .Parameters(.Parameters.Count - 1).Value = sQueryType

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                MarketingList_Select.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using


        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in Selecting Marketing List. Client State is {1}", sSQL, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.MarketingList_Select: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Returns the to-do steps of one list for the current entity as one recordset.
    ''' </summary>
    Private Function Marketing_ToDoStep_Get(ByVal lListID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        Marketing_ToDoStep_Get = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_MarketingListToDoSteps_GET"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lListID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                Marketing_ToDoStep_Get.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in getting Marketing ToDo List. Client State is {1}", sSQL, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.Marketing_ToDoStep_Get: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Runs the insert procedure for the current entity.
    ''' </summary>
    Private Function Marketing_List_Add(ByVal rsList As ADODB.Recordset, ByVal rsListItem As ADODB.Recordset, ByVal rsNotes As ADODB.Recordset, ByVal rsToDoList As ADODB.Recordset, ByVal rsAssignedEmps As ADODB.Recordset) As Boolean

        Dim objCmd As New SqlCommand
        ' Stays False unless the row-count check below passes.
        Dim bReturnFromTry As Boolean = False
        Dim sSQL As String = ""

        Try

            With objCmd

                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_MarketingList_INSERT"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            ' True only when more than zero rows are reported affected. A count of 0 or a negative
            ' count gives False, and a database error throws instead.
            If mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd) > 0 Then
                bReturnFromTry = True
            End If

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in adding Marketing List. Client State is {1}", sSQL, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.Marketing_List_Add: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bReturnFromTry

    End Function


    Private Function Marketing_List_Mod(ByVal sCampaign As String, ByVal sCampaignItem As String, ByVal sNote As String, ByVal sToDoList As String,
    ByVal sAssignedEmpsOrg As String, ByVal sActionType As String, ByVal iMarketingID As Integer) As Boolean

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd

                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_MarketingList_MOD"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add(PARAM_EMPLOYEE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID

                ' @sCampaign is capped at 500 characters, while @sCampaignItem is sent as Text
                ' with no size cap.
                .Parameters.Add("@sCampaign", SqlDbType.VarChar, 500)
                .Parameters(.Parameters.Count - 1).Value = sCampaign

                .Parameters.Add("@sCampaignItem", SqlDbType.Text)
                .Parameters(.Parameters.Count - 1).Value = sCampaignItem

                .Parameters.Add("@sNote", SqlDbType.VarChar, 1000)
                .Parameters(.Parameters.Count - 1).Value = sNote

                .Parameters.Add("@sToDoList", SqlDbType.VarChar, 1000)
                .Parameters(.Parameters.Count - 1).Value = sToDoList

                .Parameters.Add("@sAssignedEmpsOrg", SqlDbType.VarChar, 100)
                .Parameters(.Parameters.Count - 1).Value = sAssignedEmpsOrg

                ' The parameter size is 1, so only the first character of sActionType is sent.
                .Parameters.Add("@ActionType", SqlDbType.VarChar, 1)
                .Parameters(.Parameters.Count - 1).Value = sActionType

                .Parameters.Add("@MarketingID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iMarketingID

                ' Output only; no value is set before execution, and the value can be read only
                ' after ExecuteNonQuery completes.
                .Parameters.Add("@Result", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            ' The bit is converted to Boolean on return. A NULL output cannot be converted, and
            ' that error is caught and rethrown below.
            Return objCmd.Parameters.Item("@Result").Value

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in updating Marketing List. Client State is {1}", sSQL, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.Marketing_List_Mod: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function


    ''' <summary>
    ''' Links a new note to a list item's to-do step and returns True when more than zero rows are
    ''' reported affected. The Long arguments are sent as Int, so values outside the Int32 range
    ''' cannot be sent.
    ''' </summary>
    Public Function Marketing_ToDoStep_Mod(ByVal lListItemID As Long, ByVal lNoteID As Long) As Boolean

        Dim objCmd As New SqlCommand
        Dim bReturnFromTry As Boolean = False
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_MarketingListToDoSteps_MOD"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ListItemID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lListItemID

                .Parameters.Add("@NewNoteID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lNoteID

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            If mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd) > 0 Then
                bReturnFromTry = True
            End If

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in updating Marketing ToDo List. Client State is {1}", sSQL, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.Marketing_ToDoStep_Mod: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bReturnFromTry

    End Function


    ''' <summary>
    ''' Returns the quick-view rows for one campaign and campaign item as a single recordset. The
    ''' Long ids go out as Int parameters.
    ''' </summary>
    Public Function Marketing_QuickView_Get(ByVal lCampaginID As Long, ByVal lCampaignItemID As Long) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        Marketing_QuickView_Get = New MelviVan.CRPCBag

        Try

            With objCmd

                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sLST_MarketingQuickView"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                ' The parameter name must match the procedure's declaration exactly as spelled
                ' here.
                .Parameters.Add("@CampaginID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lCampaginID

                .Parameters.Add("@CampaignItemID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lCampaignItemID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                Marketing_QuickView_Get.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in Getting Marketing Quick View. Client State is {1}", sSQL, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.Marketing_QuickView_Get: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Lists the import history of the current entity as one recordset; no argument other than the
    ''' entity id is sent.
    ''' </summary>
    Public Function LoadImportHistory() As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        LoadImportHistory = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_LoadImportHistory"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                LoadImportHistory.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in EntityID. Client State is {1}", sSQL, miEntityID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.LoadImportHistory: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function


    Public Function GetImportHistoryRecordCount(ByVal iImportHistoryID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_GetImportHistoryRecordCount"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportHistoryID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iImportHistoryID

                .Parameters.Add("@Result", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            ' The output value goes straight into AddLong; it is available only because
            ' ExecuteNonQuery has already completed.
            bag.AddLong(objCmd.Parameters.Item("@Result").Value)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} for ImportHistoryID. Client State is {1}", sSQL, iImportHistoryID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.GetImportHistoryRecordCount: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function

    ''' <summary>
    ''' Deletes one import history for the entity and also sends the employee id. It uses
    ''' ExecuteReader, so the procedure's result set can be returned in the bag.
    ''' </summary>
    Public Function DeleteImportHistory(ByVal iImportHistoryID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_DeleteImportHistory"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportHistoryID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iImportHistoryID

                .Parameters.Add(PARAM_EMPLOYEE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            ' The result set produced by the delete procedure is converted like the results of the
            ' read methods.
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                bag.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} for ImportHistoryID. Client State is {1}", sSQL, iImportHistoryID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.DeleteImportHistory: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function

    ''' <summary>
    ''' Returns the import criteria for one profile class of the current entity as one recordset.
    ''' </summary>
    Public Function LoadImportCriteria(ByVal iProfileClassID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        LoadImportCriteria = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_LoadImportCriteria"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ProfileClassID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileClassID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                LoadImportCriteria.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ProfileClassID. Client State is {1}", sSQL, iProfileClassID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.LoadImportCriteria: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function


    ''' <summary>
    ''' Deletes one import criteria entry for the entity. The bag always holds True, because any
    ''' failure is thrown instead.
    ''' </summary>
    Public Function DeleteImportCriteria(ByVal iImportCriteriaID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_DeleteImportCriteria"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportCriteriaID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iImportCriteriaID

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            ' The affected-row count is ignored; only an exception signals failure.
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            bag.AddBoolean(True)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ImportCriteriaID. Client State is {1}", sSQL, iImportCriteriaID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.DeleteImportCriteria: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function

    ''' <summary>
    ''' Stores a name of at most 60 characters against an import criteria id. The reply is True
    ''' unless the procedure throws.
    ''' </summary>
    Public Function SaveImportCriteria(ByVal iImportCriteriaID As Integer, ByVal sCriteriaName As String) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_SaveImportCriteria"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportCriteriaID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iImportCriteriaID

                .Parameters.Add("@CriteriaName", SqlDbType.VarChar, 60)
                .Parameters(.Parameters.Count - 1).Value = sCriteriaName

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            bag.AddBoolean(True)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in CriteriaName. Client State is {1}", sSQL, sCriteriaName, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.SaveImportCriteria: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function


    Public Function DeleteUnsavedCriteria() As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_DeleteUnsavedCriteria"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            bag.AddBoolean(True)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in EntityID. Client State is {1}", sSQL, miEntityID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.DeleteUnsavedCriteria: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function

    ''' <summary>
    ''' Returns the matched data for one import criteria id as one recordset.
    ''' </summary>
    Public Function LoadMatchedData(ByVal iImportCriteriaID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        LoadMatchedData = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_LoadMatchedData"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportCriteriaID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iImportCriteriaID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                LoadMatchedData.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ImportCriteriaID. Client State is {1}", sSQL, iImportCriteriaID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.LoadMatchedData: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function


    ''' <summary>
    ''' Returns the field rows the procedure supplies for one profile class as a single recordset.
    ''' </summary>
    Public Function GetPartnerXEFields(ByVal iProfileClassID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        GetPartnerXEFields = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_GetPartnerXEFields"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ProfileClassID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileClassID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                GetPartnerXEFields.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ProfileClassID. Client State is {1}", sSQL, iProfileClassID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.GetPartnerXEFields: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Lists the profile classes of the current entity as one recordset.
    ''' </summary>
    Public Function GetProfileClasses() As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        GetProfileClasses = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_GetProfileClasses"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                GetProfileClasses.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in EntityID. Client State is {1}", sSQL, miEntityID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.GetProfileClasses: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function


    ''' <summary>
    ''' Lists the profile statuses of the current entity as one recordset.
    ''' </summary>
    Public Function GetProfileStatuses() As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        GetProfileStatuses = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_GetProfileStatuses"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                GetProfileStatuses.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in EntityID. Client State is {1}", sSQL, miEntityID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.GetProfileStatuses: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function


    ''' <summary>
    ''' Lists the profile types of one profile class for the current entity as one recordset.
    ''' </summary>
    Public Function GetProfileTypes(ByVal iProfileClassID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        GetProfileTypes = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_GetProfileTypes"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ProfileClassID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileClassID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                GetProfileTypes.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ProfileClassID. Client State is {1}", sSQL, iProfileClassID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.GetProfileTypes: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function


    ''' <summary>
    ''' Returns the rows for one import criteria id as one recordset.
    ''' </summary>
    Public Function LoadComboData(ByVal iImportCriteriaID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        LoadComboData = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_LoadComboData"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportCriteriaID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iImportCriteriaID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                LoadComboData.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ImportCriteriaID. Client State is {1}", sSQL, iImportCriteriaID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.LoadComboData: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Runs the validation procedure on a named table, sending at most 50 characters of the name.
    ''' The bag holds True whenever the procedure returns without error, so a validation problem
    ''' reaches the client only if the procedure raises one.
    ''' </summary>
    Public Function ValidateImportData(ByVal sTableName As String) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_ValidateImportData"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@TableName", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = sTableName

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            bag.AddBoolean(True)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in TableName. Client State is {1}", sSQL, sTableName, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.ValidateImportData: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function

    ''' <summary>
    ''' Writes a name of at most 60 characters over an existing import criteria id. The reply is
    ''' True unless the procedure throws.
    ''' </summary>
    Public Function OverwriteImportCriteria(ByVal iImportCriteriaID As Integer, ByVal sCriteriaName As String) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_OverwriteImportCriteria"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportCriteriaID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iImportCriteriaID

                .Parameters.Add("@CriteriaName", SqlDbType.VarChar, 60)
                .Parameters(.Parameters.Count - 1).Value = sCriteriaName

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            bag.AddBoolean(True)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in CriteriaName. Client State is {1}", sSQL, sCriteriaName, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.OverwriteImportCriteria: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function


    ''' <summary>
    ''' Runs the delete-import-table procedure for the named table, sending at most 50 characters of
    ''' the name, and replies True unless it throws.
    ''' </summary>
    Public Function DeleteImportTable(ByVal sImportTableName As String) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_DeleteImportTable"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportTableName", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = sImportTableName

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            bag.AddBoolean(True)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ImportTableName. Client State is {1}", sSQL, sImportTableName, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.DeleteImportTable: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function

    ''' <summary>
    ''' Runs the create-import-table procedure with a table name of up to 50 characters and a field
    ''' list of up to 4000. The procedure decides how the field list is used.
    ''' </summary>
    Public Function CreateImportTable(ByVal sImportTableName As String, ByVal sFieldList As String) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_CreateImportTable"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportTableName", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = sImportTableName

                .Parameters.Add("@FieldList", SqlDbType.VarChar, 4000)
                .Parameters(.Parameters.Count - 1).Value = sFieldList

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            bag.AddBoolean(True)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ImportTableName. Client State is {1}", sSQL, sImportTableName, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.CreateImportTable: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function

    Public Function PopulateImportTable(ByVal sInsertStatement As String, ByVal sValueStatement As String) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_PopulateImportTable"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@InsertStatement", SqlDbType.VarChar, 1000)
                .Parameters(.Parameters.Count - 1).Value = sInsertStatement

                .Parameters.Add("@ValueStatement", SqlDbType.VarChar, 3000)
                .Parameters(.Parameters.Count - 1).Value = sValueStatement

                .Parameters.Add("@Result", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            ' The output is read only after ExecuteNonQuery has completed and is passed straight
            ' to AddLong.
            bag.AddLong(objCmd.Parameters.Item("@Result").Value)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in InsertStatement. Client State is {1}", sSQL, sInsertStatement, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.PopulateImportTable: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function


    ''' <summary>
    ''' Returns criteria counts as one recordset. It sends a criteria name of up to 60 characters,
    ''' the criteria id and the employee id together.
    ''' </summary>
    Public Function GetImportCriteriaCounts(ByVal sCriteriaName As String, ByVal iImportCriteriaID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        GetImportCriteriaCounts = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_GetImportCriteriaCounts"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@CriteriaName", SqlDbType.VarChar, 60)
                .Parameters(.Parameters.Count - 1).Value = sCriteriaName

                .Parameters.Add("@ImportCriteriaID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iImportCriteriaID

                .Parameters.Add(PARAM_EMPLOYEE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                GetImportCriteriaCounts.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            ' Len returns 0 for an empty or Nothing name, which Visual Basic treats as False, so
            ' the id-based message is used. Any other length selects the name-based message, and
            ' both branches log and throw.
            If Len(sCriteriaName) Then
                sMsg = String.Format("Exception raised while {0} in CriteriaName. Client State is {1}", sSQL, sCriteriaName, Me.State)
                mclsLog.LogError(sMsg, ex)

                Throw New Exception("CMarketing.GetImportCriteriaCounts: " & sMsg & Environment.NewLine & ex.ToString)
            Else
                sMsg = String.Format("Exception raised while {0} in ImportCriteriaID. Client State is {1}", sSQL, iImportCriteriaID, Me.State)
                mclsLog.LogError(sMsg, ex)

                Throw New Exception("CMarketing.GetImportCriteriaCounts: " & sMsg & Environment.NewLine & ex.ToString)
            End If


        End Try

    End Function


    ''' <summary>
    ''' Imports the rows of a named table for the entity. It sends the employee id and the profile
    ''' class, type and status ids, and replies True unless the procedure throws.
    ''' </summary>
    Public Function ImportMarketingData(ByVal sTableName As String, ByVal iProfileClassID As Integer, ByVal iProfileTypeID As Integer, ByVal iProfileStatusID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_ImportMarketingData"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@TableName", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = sTableName

                .Parameters.Add(PARAM_EMPLOYEE_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEmployeeID

                .Parameters.Add("@ProfileClassID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileClassID

                .Parameters.Add("@ProfileTypeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileTypeID

                .Parameters.Add("@ProfileStatusID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iProfileStatusID

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)

            bag.AddBoolean(True)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in TableName. Client State is {1}", sSQL, sTableName, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.ImportMarketingData: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function


    ''' <summary>
    ''' Returns the rows of a named import table as one recordset, sending at most 50 characters of
    ''' the name.
    ''' </summary>
    Public Function GetImportTable(ByVal sImportTableName As String) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        GetImportTable = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_GetImportTable"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ImportTableName", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = sImportTableName

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                GetImportTable.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ImportTableName. Client State is {1}", sSQL, sImportTableName, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.GetImportTable: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Deletes the campaign reminder of one list for the entity and replies True unless the
    ''' procedure throws.
    ''' </summary>
    Public Function DeleteCampaignReminder(ByVal iListID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim clsParam As New CPhxParam
        Dim bag As New MelviVan.CRPCBag
        Dim sSQL As String = ""

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_DeleteCampaignReminder"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iListID

            End With

            '****  execute the command
            sSQL = "Executing SQL"
            ' The affected-row count is not read, so deleting nothing still yields True.
            Call mclsAgency.DatabaseProxy.ExecuteNonQuery(objCmd)
            bag.AddBoolean(True)
            clsParam.SerializeRPCBag(bag)

        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ListID. Client State is {1}", sSQL, iListID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.DeleteCampaignReminder: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

        Return bag

    End Function

    ''' <summary>
    ''' Returns the campaign reminder of one list as one recordset.
    ''' </summary>
    Public Function GetCampaignReminder(ByVal iListID As Integer) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        GetCampaignReminder = New MelviVan.CRPCBag

        Try

            With objCmd
                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sMKT_GetCampaignReminder"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iListID

            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                GetCampaignReminder.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using


        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in ListID. Client State is {1}", sSQL, iListID, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.GetCampaignReminder: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function
    ''' <summary>
    ''' Runs the campaign procedure with a free-text parameter capped at 1000 characters and returns
    ''' the rows as one recordset. Unlike MarketingList_Select, this parameter has a fixed size.
    ''' </summary>
    Private Function GetMarketingCampaign(ByVal sParam As String) As MelviVan.CRPCBag

        Dim objCmd As New SqlCommand
        Dim sSQL As String = ""

        GetMarketingCampaign = New MelviVan.CRPCBag

        Try

            With objCmd

                '****  build the sql/stored procedure
                sSQL = "Building command object"
                .CommandText = "sLST_MarketingCampaign"
                .CommandType = CommandType.StoredProcedure

                '****  pass the parameters
                .Parameters.Add(PARAM_ENTITY_ID, SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@Para", SqlDbType.VarChar, 1000)
                .Parameters(.Parameters.Count - 1).Value = sParam


            End With

            '****  execute the command Then map into the recordset
            'The underlying stored procedure issues a resultset to client
            sSQL = "Executing SQL"
            Using qReader = mclsAgency.DatabaseProxy.ExecuteReader(objCmd)
                '****  generate the recordset and add it to the array of recordsets to be returned to the client
                sSQL = "Converting to ADO classic recordset"
                GetMarketingCampaign.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(qReader))
            End Using


        Catch ex As Exception

            Dim sMsg As String
            sMsg = String.Format("Exception raised while {0} in retrieving Marketing Campaign. Client State is {1}", sSQL, Me.State)
            mclsLog.LogError(sMsg, ex)

            Throw New Exception("CMarketing.GetMarketingCampaign: " & sMsg & Environment.NewLine & ex.ToString)

        End Try

    End Function

End Class
