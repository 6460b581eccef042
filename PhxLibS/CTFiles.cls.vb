Imports BelnoBex

''' <summary>
''' Serves requests for stored files and documents. HandleCall selects one operation by the
''' request's method type. Most operations turn into a stored procedure call or a call on the
''' agency's file system and its folders. The reply is a single CPhxParam holding a string, an
''' integer, a boolean, a recordset or an RPC bag.
''' </summary>
Public Class CTFileRequest
    Implements IPhxHandler

    Const OBJTYPE As Int64 = 4000
    Const CLASS_NAME As String = "CTFileRequest"
    ''' <summary>
    ''' Logger used only by Delete, to record why a delete was refused.
    ''' </summary>
    Private mclsLog As New MelviVan.CLog(Me.GetType(), "ENTERPRISE")
    ''' <summary>
    ''' The agency whose database and file system every operation uses. The constructor, the Agency
    ''' setter and each HandleCall overwrite it, so an instance works against the agency it was
    ''' given most recently.
    ''' </summary>
    Private mclsAgency As CAgency
    ''' <summary>
    ''' Database proxy taken from the agency at the same moment mclsAgency is set. Every stored
    ''' procedure and SQL call in this class runs through it, except efuncModify, which goes through
    ''' mclsAgency.DatabaseProxy directly.
    ''' </summary>
    Private mclsAgencyDB As MelviVan.CDatabase
    ''' <summary>
    ''' File system of the agency, cached next to mclsAgency. Locking, folder lookup, contents
    ''' retrieval and document lookup all go through it.
    ''' </summary>
    Private mclsTFileSystem As CTFileSystem

    'implementation for IPhxHandler

#Region "Private Enums"
    ''' <summary>
    ''' These numbers must match the MethodType values the callers send. efuncAdd is 1 and each
    ''' later member is one higher, so efuncGetCategories is 26. Inserting or reordering members
    ''' shifts every later value and sends requests to the wrong case.
    ''' </summary>
    Private Enum enumMethodType
        efuncAdd = 1
        efuncFetch
        efuncUpdate
        efuncCloseDay
        efuncUnLock
        efuncLock
        efuncAddMedia
        efuncGetList
        efuncLoad
        efuncRename
        efuncRenameGroup
        efuncDeleteGroup
        efuncCopyTo
        efuncMoveOwner
        efuncCreateGroup
        efuncGetFolderDesc
        efuncFetchDesc
        efuncGetVersions
        efuncSearch
        efuncDelete
        efuncMoveToArchive
        efuncGetGroupID
        efuncMoveTFGroup
        efuncModify
        efuncAddContents
        efuncGetCategories
    End Enum
    ''' <summary>
    ''' Backing field for State. It holds the first request parameter from the time HandleCall reads
    ''' it until HandleCall writes it back into the request.
    ''' </summary>
    Private msState As String
#End Region
    Private Property State() As String
        Get
            State = msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter reads DatabaseProxy and TFileSystem straight from the new value. Assigning
    ''' Nothing therefore throws instead of clearing the three fields.
    ''' </summary>
    Public Property Agency() As PhxLibS.CAgency
        Get
            Agency = mclsAgency
        End Get
        Set(ByVal value As PhxLibS.CAgency)
            mclsAgency = value
            mclsAgencyDB = mclsAgency.DatabaseProxy
            mclsTFileSystem = mclsAgency.TFileSystem
        End Set
    End Property
    ''' <summary>
    ''' Leaves all agency fields empty. Either HandleCall or the Agency setter must run before any
    ''' other method, because they all dereference mclsAgency or its cached parts.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal clsAgency As CAgency)
        mclsAgency = clsAgency
        mclsAgencyDB = clsAgency.DatabaseProxy
        mclsTFileSystem = clsAgency.TFileSystem
    End Sub

    ''' <summary>
    ''' Rebinds the agency fields from clsAgency, then dispatches on clsMethod.MethodType. Params(1)
    ''' always carries State. The operation's own arguments start at Params(2), in positions fixed
    ''' by each case. The employee and raw request arguments are not read here; the cases take any
    ''' employee ID from their own parameters. Any failure is rethrown wrapped, with
    ''' "CTFileRequest:" prefixed to its message.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod, ByVal clsAgency As CAgency, ByVal iEmployeeId As Integer) As CPhxParam Implements IPhxHandler.HandleCall
        Dim clsTfParam As New CPhxParam

        mclsAgency = clsAgency
        mclsAgencyDB = mclsAgency.DatabaseProxy
        mclsTFileSystem = mclsAgency.TFileSystem

        Try
            With clsMethod
                'Make sure state is populated for all pertinent functions
                State = CType(.Params(1).DeSerializeParamData(), String)

                Select Case .MethodType
                    Case enumMethodType.efuncAdd
                        Dim clsTFDoc As New CTFDocument
                        clsTFDoc.Filename = CType(.Params(2).DeSerializeParamData, String)
                        clsTFDoc.Ext = CType(.Params(3).DeSerializeParamData, String)
                        clsTFDoc.DocDesc = CType(.Params(4).DeSerializeParamData, String)
                        clsTFDoc.TFGroupID = CType(.Params(5).DeSerializeParamData, Integer)
                        clsTFDoc.OwnerID = CType(.Params(6).DeSerializeParamData, Integer)
                        clsTFDoc.ObjectType = CType(.Params(7).DeSerializeParamData, Integer)
                        clsTFDoc.ObjectTypeID = CType(.Params(8).DeSerializeParamData, Integer)
                        clsTFDoc.VersionRefID = CType(.Params(9).DeSerializeParamData, Integer)
                        clsTFDoc.EmployeeID = CType(.Params(10).DeSerializeParamData, Integer)
                        clsTFDoc.PurgeCycle = CType(.Params(11).DeSerializeParamData, CTFileSystem.enumTFPurgeCycles)
                        clsTFDoc.FolderDate = CPhxCommUtil.BytesToDate(CType(.Params(12).DeSerializeParamData(True), Byte()), 0)
                        clsTFDoc.TFCategoryID = CType(.Params(17).DeSerializeParamData, Integer)
                        ' A filename beginning with "$" names a file that is read on the server.
                        ' Params(14) is ignored in that case. For "$Reports\May\a.pdf", the server
                        ' file "Reports\May\a.pdf" is read and the stored filename becomes
                        ' "a.pdf", which is everything after the last backslash.
                        If clsTFDoc.Filename.StartsWith("$") Then
                            Dim clsServerFile As New CServerFile(mclsAgency)
                            clsTFDoc.Contents = clsServerFile.ReadFile(clsTFDoc.Filename.Substring(1))
                            clsTFDoc.Filename = clsTFDoc.Filename.Remove(0, clsTFDoc.Filename.LastIndexOf("\") + 1)
                        Else
                            clsTFDoc.Contents = CType(.Params(14).DeSerializeParamData(True), Byte())
                        End If
                        Dim dtLastPrintedDate As Date = CPhxCommUtil.BytesToDate(CType(.Params(15).DeSerializeParamData(True), Byte()), 0)
                        Dim sFileAddID As String = CType(.Params(16).DeSerializeParamData(), String)
                        ' A last-printed date in the year 1899, or exactly 1/1/1900, is stored as
                        ' Nothing, meaning the document has never been printed. Any other date is
                        ' kept as sent.
                        If IsDBNull(dtLastPrintedDate.Year) OrElse dtLastPrintedDate.Year = 1899 OrElse dtLastPrintedDate = CDate("1/1/1900") Then
                            clsTFDoc.LastPrintedDate = Nothing
                        Else
                            clsTFDoc.LastPrintedDate = dtLastPrintedDate
                        End If
                        ' Params(13) is the bImmediate flag for Add, and sFileAddID names any temp
                        ' file built up by earlier efuncAddContents calls. On success the reply is
                        ' "documentID|itemID|indexID|Filed". When Add returns False, the reply
                        ' parameter is left empty.
                        If Add(clsTFDoc, CType(.Params(13).DeSerializeParamData(), Boolean), sFileAddID) Then
                            clsTfParam.SerializeStringParam(clsTFDoc.TFDocumentID & "|" & clsTFDoc.TFItemID & "|" & clsTFDoc.TFIndexID & "|" & clsTFDoc.Filed)
                        End If
                    Case enumMethodType.efuncAddContents
                        ' The bag holds the chunk bytes, then the temp file ID, in that order. The
                        ' reply bag carries the ID to send with the next chunk, or with the final
                        ' efuncAdd.
                        Dim clsBag As New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))
                        Dim sAddedId As String = AddContents(clsBag.GetByteArray(), clsBag.GetString())

                        Dim clsBagOut As New MelviVan.CRPCBag
                        clsBagOut.AddString(sAddedId)
                        clsTfParam.SerializeRPCBag(clsBagOut)

                    Case enumMethodType.efuncFetch
                        Dim clsBag As New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))
                        Dim bagTFile As MelviVan.CRPCBag

                        ' Arguments are pulled from the bag in Fetch's parameter order: item ID,
                        ' version flag, employee ID, lock flag, fetch ID and sequence. The bag
                        ' reads are positional, so the caller must pack them in exactly this
                        ' order.
                        bagTFile = Fetch(clsBag.GetLong(), clsBag.GetBoolean(), clsBag.GetLong(), clsBag.GetBoolean(), clsBag.GetString(), clsBag.GetLong())
                        clsTfParam.SerializeRPCBag(bagTFile)

                    Case enumMethodType.efuncUpdate
                        Dim clsTFDoc As New CTFDocument

                        clsTFDoc.TFDocumentID = CType(.Params(2).DeSerializeParamData, Integer)
                        clsTFDoc.TFItemID = CType(.Params(3).DeSerializeParamData, Integer)
                        clsTFDoc.Filename = CType(.Params(4).DeSerializeParamData, String)
                        clsTFDoc.Ext = CType(.Params(5).DeSerializeParamData, String)
                        clsTFDoc.DocDesc = CType(.Params(6).DeSerializeParamData, String)
                        clsTFDoc.TFGroupID = CType(.Params(7).DeSerializeParamData, Integer)
                        clsTFDoc.OwnerID = CType(.Params(8).DeSerializeParamData, Integer)
                        clsTFDoc.ObjectType = CType(.Params(9).DeSerializeParamData, Integer)
                        clsTFDoc.ObjectTypeID = CType(.Params(10).DeSerializeParamData, Integer)
                        clsTFDoc.VersionRefID = CType(.Params(11).DeSerializeParamData, Integer)
                        clsTFDoc.EmployeeID = CType(.Params(12).DeSerializeParamData, Integer)
                        clsTFDoc.PurgeCycle = CType(.Params(13).DeSerializeParamData, CTFileSystem.enumTFPurgeCycles)
                        clsTFDoc.FolderDate = CPhxCommUtil.BytesToDate(CType(.Params(14).DeSerializeParamData(True), Byte()), 0)
                        clsTFDoc.Contents = CType(.Params(15).DeSerializeParamData(True), Byte())
                        clsTFDoc.LastPrintedDate = CPhxCommUtil.BytesToDate(CType(.Params(16).DeSerializeParamData(True), Byte()), 0)

                        ' The reply string is "result:indexID", for example "1:0". The index ID
                        ' comes from whatever Update leaves in the document.
                        Dim iResult As Integer = Update(clsTFDoc)

                        clsTfParam.SerializeStringParam(iResult & ":" & clsTFDoc.TFIndexID)

                    Case enumMethodType.efuncCloseDay
                        Dim dtFolderDate As Date = CType(.Params(2).DeSerializeParamData, Date)
                        Dim lEmployeeID As Integer = CType(.Params(3).DeSerializeParamData, Integer)

                        'Set value in clsTfParam
                        clsTfParam.SerializeIntegerParam(CloseDay(dtFolderDate, lEmployeeID))
                    Case enumMethodType.efuncUnLock
                        Dim lTFDocumentID As Integer = CType(.Params(2).DeSerializeParamData, Integer)

                        'Unlock file and set value in clsTfParam
                        clsTfParam.SerializeIntegerParam(UnlockFile(lTFDocumentID))
                    Case enumMethodType.efuncLock
                        Dim lTFDocumentID As Integer = CType(.Params(2).DeSerializeParamData, Integer)
                        Dim lEmployeeID As Integer = CType(.Params(3).DeSerializeParamData, Integer)
                        Dim bLocked As Boolean

                        'Lock file by employeeID and set value in clsTfParam
                        bLocked = LockFile(lTFDocumentID, lEmployeeID)
                        ' Converting the Boolean to Integer yields -1 when the lock was obtained
                        ' and 0 when it was not.
                        clsTfParam.SerializeIntegerParam(CType(bLocked, Integer))

                    Case enumMethodType.efuncAddMedia
                        'Add a new media to the tfile system and send the TFMediaID back
                        clsTfParam.SerializeIntegerParam(AddMedia(CType(.Params(2).DeSerializeParamData, String), CType(.Params(3).DeSerializeParamData, String), CBool(CType(.Params(4).DeSerializeParamData, Integer))))
                    Case enumMethodType.efuncGetList
                        'Restrieve a list of tfiles from the server based on the TFGroupID,
                        'OwnerID and FolderDate
                        Dim adoCommand As New ADODB.Command
                        Dim adoRS As ADODB.Recordset

                        adoCommand.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                        adoCommand.CommandText = "sTF_FolderDocuments"

                        ' The tinyint purge cycle and the folder date select the folder.
                        ' @IncVersions is fixed at 0.
                        AddParam(adoCommand, "@PurgeCycle", ADODB.DataTypeEnum.adTinyInt, 1) = CType(.Params(2).DeSerializeParamData, Byte)
                        AddParam(adoCommand, "@FolderDate", ADODB.DataTypeEnum.adDate, 4) = CPhxCommUtil.BytesToDate(CType(.Params(3).DeSerializeParamData(True), Byte()), 0)
                        AddParam(adoCommand, "@IncVersions", ADODB.DataTypeEnum.adInteger, 4) = 0

                        'Execute and return recordset
                        adoRS = mclsAgencyDB.OpenADOCommand(adoCommand, False)
                        clsTfParam.SerializeRecordsetParam(adoRS)
                    Case enumMethodType.efuncLoad
                        Dim adoCommand As New ADODB.Command
                        Dim adoRS As ADODB.Recordset

                        adoCommand.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                        adoCommand.CommandText = "sTF_FetchTFileFor"

                        ' The six arguments map one to one, in order, onto Params(2) to Params(7).
                        AddParam(adoCommand, "@TFDocumentID", ADODB.DataTypeEnum.adInteger, 4) = CType(.Params(2).DeSerializeParamData, Integer)
                        AddParam(adoCommand, "@TFItemID", ADODB.DataTypeEnum.adInteger, 4) = CType(.Params(3).DeSerializeParamData, Integer)
                        AddParam(adoCommand, "@OwnerID", ADODB.DataTypeEnum.adInteger, 4) = CType(.Params(4).DeSerializeParamData, Integer)
                        AddParam(adoCommand, "@ObjectType", ADODB.DataTypeEnum.adTinyInt, 1) = CType(.Params(5).DeSerializeParamData, Byte)
                        AddParam(adoCommand, "@ObjectTypeID", ADODB.DataTypeEnum.adInteger, 4) = CType(.Params(6).DeSerializeParamData, Integer)
                        AddParam(adoCommand, "@ClassType", ADODB.DataTypeEnum.adInteger, 4) = CType(.Params(7).DeSerializeParamData, Integer)

                        adoRS = mclsAgencyDB.OpenADOCommand(adoCommand, False)

                        clsTfParam.SerializeRecordsetParam(adoRS)
                    Case enumMethodType.efuncRename
                        Dim iTFDocumentID As Integer = CType(.Params(2).DeSerializeParamData, Integer)
                        Dim sFileName As String = CType(.Params(3).DeSerializeParamData, String)
                        Dim sSql As String = "sTF_ModifyTFDocument"

                        Dim cmd As New Data.SqlClient.SqlCommand(sSql)
                        cmd.CommandType = Data.CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@TFDocumentID", iTFDocumentID)
                        cmd.Parameters.AddWithValue("@FileName", sFileName)
                        ' The reply is a fixed -1 once the procedure runs without throwing.
                        ' Callers cannot tell from it how many rows changed. efuncRenameGroup,
                        ' efuncDeleteGroup and efuncModify reply the same way.
                        mclsAgencyDB.ExecuteNonQuery(cmd)
                        clsTfParam.SerializeIntegerParam(-1)

                    Case enumMethodType.efuncRenameGroup
                        Dim iTFGroupID As Integer = CType(.Params(2).DeSerializeParamData, Integer)
                        Dim sGroupName As String = CType(.Params(3).DeSerializeParamData, String)
                        Dim sSql As String = "sTF_RenameTFGroup"

                        Dim cmd As New Data.SqlClient.SqlCommand(sSql)
                        cmd.CommandType = Data.CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@TFGroupID", iTFGroupID)
                        cmd.Parameters.AddWithValue("@GroupName", sGroupName)
                        mclsAgencyDB.ExecuteNonQuery(cmd)
                        clsTfParam.SerializeIntegerParam(-1)

                    Case enumMethodType.efuncDeleteGroup
                        Dim iTFGroupID As Integer = CType(.Params(2).DeSerializeParamData, Integer)
                        Dim sSql As String = "sTF_DeleteTFGroup"

                        Dim cmd As New Data.SqlClient.SqlCommand(sSql)
                        cmd.CommandType = Data.CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@TFGroupID", iTFGroupID)
                        mclsAgencyDB.ExecuteNonQuery(cmd)

                        clsTfParam.SerializeIntegerParam(-1)
                    Case enumMethodType.efuncCopyTo
                        'Copy the tfile for this object to a new object
                        Dim iTFDocumentID As Integer = CType(.Params(2).DeSerializeParamData, Integer)
                        Dim iNewOwnerID As Integer = CType(.Params(3).DeSerializeParamData, Integer)
                        ' The object type travels as a byte and is widened into the enum, so only
                        ' values 0 to 255 can be sent.
                        Dim eNewObjectType As CTFileSystem.enumTFObjectTypes = CType(.Params(4).DeSerializeParamData, Byte)
                        Dim iNewObjectTypeID As Integer = CType(.Params(5).DeSerializeParamData, Integer)
                        Dim iNewVersionID As Integer = CType(.Params(6).DeSerializeParamData, Integer)

                        clsTfParam.SerializeIntegerParam(CopyTo(iTFDocumentID, iNewOwnerID, eNewObjectType, iNewObjectTypeID, iNewVersionID))

                    Case enumMethodType.efuncMoveOwner
                        'Move the tfile for this object to a new object
                        Dim iTFDocumentID As Integer = CType(.Params(2).DeSerializeParamData, Integer)
                        Dim iNewOwnerID As Integer = CType(.Params(3).DeSerializeParamData, Integer)
                        Dim eNewObjectType As CTFileSystem.enumTFObjectTypes = CType(.Params(4).DeSerializeParamData, Byte)
                        Dim iNewObjectTypeID As Integer = CType(.Params(5).DeSerializeParamData, Integer)
                        Dim iNewVersionID As Integer = CType(.Params(6).DeSerializeParamData, Integer)

                        ' MoveOwner returns True whenever the procedure runs, so this reply is -1
                        ' after any call that does not throw.
                        clsTfParam.SerializeIntegerParam(CInt(MoveOwner(iTFDocumentID, iNewOwnerID, eNewObjectType, iNewObjectTypeID, iNewVersionID)))

                    Case enumMethodType.efuncCreateGroup
                        Dim iTFGroupID As Integer = AddGroup(CType(.Params(2).DeSerializeParamData, String))
                        clsTfParam.SerializeIntegerParam(iTFGroupID)

                    Case enumMethodType.efuncGetFolderDesc
                        Dim eCycleType As CTFileSystem.enumTFPurgeCycles = CType(.Params(2).DeSerializeParamData, Integer)
                        Dim dtFolderDate As Date = CPhxCommUtil.BytesToDate(CType(.Params(3).DeSerializeParamData(True), Byte()), 0)

                        ' The folder object is fetched here, but the description itself comes from
                        ' sTF_FolderDesc. Its two parameters are built from the same cycle and
                        ' date.
                        Dim clsTFFolder As CTFFolder = mclsAgency.TFileSystem.Folder(eCycleType, dtFolderDate)
                        Dim adoCommand As New ADODB.Command
                        Dim adoRS As ADODB.Recordset

                        adoCommand.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                        adoCommand.CommandText = "sTF_FolderDesc"

                        AddParam(adoCommand, "@PurgeCycle", ADODB.DataTypeEnum.adTinyInt, 1) = CByte(eCycleType)
                        ' The size argument is omitted here, so AddParam's default of 4 applies to
                        ' this date parameter.
                        AddParam(adoCommand, "@FolderDate", ADODB.DataTypeEnum.adDate) = dtFolderDate

                        'Execute and return recordset
                        adoRS = mclsAgencyDB.OpenADOCommand(adoCommand, False)
                        clsTfParam.SerializeRecordsetParam(adoRS)

                    Case enumMethodType.efuncFetchDesc
                        Dim adoCommand As New ADODB.Command
                        Dim adoRS As ADODB.Recordset

                        adoCommand.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                        adoCommand.CommandText = "sTF_FetchTFileFor"

                        ' Params(3) chooses what Params(2) means. 0 makes it a document ID; any
                        ' other value makes it an item ID. The other key is then sent as 0.
                        If .Params(3).DeSerializeParamData = 0 Then
                            AddParam(adoCommand, "@TFDocumentID", ADODB.DataTypeEnum.adInteger, 4) = CType(.Params(2).DeSerializeParamData, Integer)
                            AddParam(adoCommand, "@TFItemID", ADODB.DataTypeEnum.adInteger, 4) = 0
                        Else
                            AddParam(adoCommand, "@TFDocumentID", ADODB.DataTypeEnum.adInteger, 4) = 0
                            AddParam(adoCommand, "@TFItemID", ADODB.DataTypeEnum.adInteger, 4) = CType(.Params(2).DeSerializeParamData, Integer)
                        End If
                        AddParam(adoCommand, "@OwnerID", ADODB.DataTypeEnum.adInteger, 4) = 0
                        AddParam(adoCommand, "@ObjectType", ADODB.DataTypeEnum.adInteger, 4) = 0
                        AddParam(adoCommand, "@ObjectTypeID", ADODB.DataTypeEnum.adInteger, 4) = 0
                        AddParam(adoCommand, "@ClassType", ADODB.DataTypeEnum.adInteger, 4) = 0

                        adoRS = mclsAgencyDB.OpenADOCommand(adoCommand, False)

                        clsTfParam.SerializeRecordsetParam(adoRS)
                    Case enumMethodType.efuncGetVersions
                        Dim adoCommand As New ADODB.Command
                        Dim adoRS As ADODB.Recordset

                        adoCommand.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                        adoCommand.CommandText = "sTF_FetchTFileFor"

                        AddParam(adoCommand, "@TFDocumentID", ADODB.DataTypeEnum.adInteger, 4) = CType(.Params(2).DeSerializeParamData, Integer)
                        ' Passes -1 as the item ID, instead of the 0 used by efuncFetchDesc, with
                        ' the owner and object filters zeroed.
                        AddParam(adoCommand, "@TFItemID", ADODB.DataTypeEnum.adInteger, 4) = -1
                        AddParam(adoCommand, "@OwnerID", ADODB.DataTypeEnum.adInteger, 4) = 0
                        AddParam(adoCommand, "@ObjectType", ADODB.DataTypeEnum.adInteger, 4) = 0
                        AddParam(adoCommand, "@ObjectTypeID", ADODB.DataTypeEnum.adInteger, 4) = 0
                        AddParam(adoCommand, "@ClassType", ADODB.DataTypeEnum.adInteger, 4) = 0

                        adoRS = mclsAgencyDB.OpenADOCommand(adoCommand, False)

                        clsTfParam.SerializeRecordsetParam(adoRS)
                    Case enumMethodType.efuncSearch
                        'Search for Tfile documents based on the owner id, Object type and CLASS type
                        'Get a Search business object to search for the document
                        Dim clsBag As New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))
                        Dim clsSearches As CTFSearches = Search
                        ' The six Longs are read from the bag positionally, in CreateCollection's
                        ' parameter order. The result collection is then serialized back into a
                        ' fresh bag for the reply.
                        Dim clsCollection As CTFDocuments = clsSearches.CreateCollection(clsBag.GetLong(),
                                                                                         clsBag.GetLong(),
                                                                                         clsBag.GetLong(),
                                                                                         clsBag.GetLong(),
                                                                                         clsBag.GetLong(),
                                                                                         clsBag.GetLong())

                        clsBag = clsCollection.RPCData()
                        clsTfParam.SerializeRPCBag(clsBag)

                    Case enumMethodType.efuncDelete
                        Dim iTFDocumentID As Integer = CType(.Params(2).DeSerializeParamData, Integer)

                        ' Delete builds its own reply: either a boolean result or an error
                        ' parameter. The empty parameter created at the top is replaced.
                        clsTfParam = Delete(iTFDocumentID)

                    Case enumMethodType.efuncMoveToArchive
                        Dim iTFDocumentID As Integer = CType(.Params(2).DeSerializeParamData, Integer)

                        ' The reply is -1 when the document was already archived, its item ID when
                        ' archiving succeeded, and 0 otherwise.
                        clsTfParam.SerializeIntegerParam(MoveToArchive(iTFDocumentID))

                    Case enumMethodType.efuncGetGroupID
                        Dim iRefID As Integer = CType(.Params(2).DeSerializeParamData, Integer)

                        clsTfParam.SerializeIntegerParam(GetTFGroupID(iRefID))

                    Case enumMethodType.efuncMoveTFGroup
                        Dim iTFDocumentID As Integer = CType(.Params(2).DeSerializeParamData, Integer)
                        Dim iTFGroupID As Integer = CType(.Params(3).DeSerializeParamData, Integer)

                        ' Replies with False only when the update reports a row count of -1.
                        clsTfParam.SerializeBooleanParam(MoveTFGroup(iTFDocumentID, iTFGroupID))
                    Case enumMethodType.efuncModify
                        Dim iTFDocumentID As Integer = CType(.Params(2).DeSerializeParamData, Integer)
                        ' CBool accepts whatever type the parameter deserializes to. Any nonzero
                        ' number counts as printed.
                        Dim bPrinted As Boolean = CBool(.Params(3).DeSerializeParamData)
                        Dim iModEmployeeID As Integer = CType(.Params(4).DeSerializeParamData, Integer)

                        Dim sSql As String = "sTF_ModifyTFDocument"
                        Dim cmd As New Data.SqlClient.SqlCommand(sSql)
                        cmd.CommandType = Data.CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@TFDocumentID", iTFDocumentID)
                        cmd.Parameters.AddWithValue("@IsPrinted", bPrinted)
                        cmd.Parameters.AddWithValue("@EmployeeID", iModEmployeeID)

                        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                        clsTfParam.SerializeIntegerParam(-1)

                    Case enumMethodType.efuncGetCategories
                        'Restrieve a list of tfile categories
                        Dim cmd As New ADODB.Command
                        cmd.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                        cmd.CommandText = "sDOC_GetCategories"
                        ' Passes 1 for @HideArchived, so the category list is requested without
                        ' archived entries.
                        AddParam(cmd, "@HideArchived", ADODB.DataTypeEnum.adInteger) = 1
                        Dim rsCategories As ADODB.Recordset = mclsAgencyDB.OpenADOCommand(cmd, False)
                        clsTfParam.SerializeRecordsetParam(rsCategories)

                    Case Else
                        ' The message combines the object and method numbers. ObjType 4 with
                        ' MethodType 27 reports "4027".
                        Throw New Exception("Not implemented MethodRef: " & CStr(.ObjType * 1000 + .MethodType))
                End Select
                'Reserialize the State paramater in case it has changed
                .Params(1).SerializeStringParam(State)
            End With

            Return clsTfParam

        Catch ex As Exception
            ' The original exception is kept as InnerException, so its stack survives the rethrow.
            Throw New Exception("CTFileRequest:" & ex.Message, ex)
        End Try
    End Function
    Private WriteOnly Property AddParam(ByVal cmObj As ADODB.Command, ByVal sName As String,
                                          Optional ByVal eType As ADODB.DataTypeEnum = ADODB.DataTypeEnum.adInteger,
                                            Optional ByVal lSize As Long = 4) As Object
        Set(ByVal value As Object)
            Dim prm As ADODB.Parameter
            prm = New ADODB.Parameter
            prm.Direction = ADODB.ParameterDirectionEnum.adParamInput
            prm.Name = sName
            prm.Size = lSize
            prm.Type = eType
            prm.Value = value

            cmObj.Parameters.Append(prm)
        End Set
    End Property
    ''' <summary>
    ''' Each read of this property returns a new CTFSearches bound to the current agency. Nothing is
    ''' cached between calls.
    ''' </summary>
    ReadOnly Property Search() As CTFSearches
        Get
            Return New CTFSearches(mclsAgency)
        End Get
    End Property

    Function AddMedia(ByVal sPath As String, ByVal sName As String, ByVal bDefault As Boolean) As Integer
        Return mclsTFileSystem.AddMedia(sPath, sName, bDefault)

    End Function
    ''' <summary>
    ''' Returns the folder's Add result, or throws if the folder is closed. Before that, it can pull
    ''' the contents from a temp file built by AddContents. That happens only when the document
    ''' arrives with zero-length contents and a non-empty temp ID.
    ''' </summary>
    Function Add(ByVal clsTFDoc As CTFDocument, ByVal bImmediate As Boolean, Optional ByVal sFileAddedID As String = "") As Boolean
        'Folder Date cannot be nothing. If it is Nothing, set it to today's date
        If clsTFDoc.FolderDate = Nothing Then
            clsTFDoc.FolderDate = DateTime.Today.Date
        End If
        ' Folder lookup comes after the FolderDate default, so a document sent without a date
        ' lands in today's folder for its purge cycle.
        Dim clsFolder As CTFFolder = mclsTFileSystem.Folder(clsTFDoc.PurgeCycle, clsTFDoc.FolderDate)

        If clsTFDoc.Contents.Length = 0 AndAlso sFileAddedID.Length > 0 Then
            ' Validated before the ID is joined into a path, so it cannot point outside the Temp
            ' directory.
            CheckTempFileID(sFileAddedID)
            Dim serverFile As New CServerFile(mclsAgency)

            clsTFDoc.Contents = serverFile.ReadFile("Temp\" + sFileAddedID)

            serverFile = Nothing
            ' The temp file is removed after its bytes are copied into the document. A failed
            ' delete is ignored, because the contents are already in memory.
            Try
                Dim sTempPath As String = mclsAgency.ResolvePath("Temp")
                If System.IO.File.Exists(sTempPath + "\" + sFileAddedID) Then
                    System.IO.File.Delete(sTempPath + "\" + sFileAddedID)
                End If
            Catch
                'no problem if this fails
            End Try
        End If

        ' The open check runs after the temp file has been read and deleted. A closed folder
        ' therefore throws with the temp file already gone.
        If clsFolder.Opened() Then
            Return clsFolder.Add(clsTFDoc, bImmediate)
        Else
            Throw New Exception("CTFileRequest.Add: Folder is closed - unable to add document to folder:" &
                    vbNewLine &
                    "Folder Date: " & clsTFDoc.FolderDate & vbNewLine &
                    "Filename: " & clsTFDoc.Filename)
        End If
    End Function

    ''' <summary>
    ''' Appends one chunk to a temp file and returns the file's ID. An empty ID starts a new file
    ''' under a new GUID. A repeated ID keeps appending, so chunks must arrive in order. The final
    ''' ID is passed to Add to consume the assembled file.
    ''' </summary>
    Function AddContents(ByVal byaContents() As Byte, ByVal sFileAddID As String) As String
        Dim strm As System.IO.FileStream
        Dim sTempPath As String = mclsAgency.ResolvePath("Temp")

        CheckTempFileID(sFileAddID)

        'Create a new temp file if the ID is empty
        If sFileAddID.Length = 0 Then
            sFileAddID = System.Guid.NewGuid.ToString
            If Not System.IO.Directory.Exists(sTempPath) Then
                System.IO.Directory.CreateDirectory(sTempPath)
            End If
        End If
        ' FileMode.Append creates the file when it is missing and otherwise writes at its end.
        ' FileShare.None makes a concurrent writer to the same ID fail instead of interleaving
        ' bytes.
        strm = New System.IO.FileStream(sTempPath + "\" + sFileAddID, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)
        strm.Write(byaContents, 0, byaContents.Length)
        strm.Close()
        Return sFileAddID
    End Function

    ''' <summary>
    ''' An empty ID passes, because callers treat empty as "start a new file". A non-empty ID is
    ''' rejected if it contains a character that is invalid in a file name, such as "\", or if it is
    ''' made only of dots. For example, "a\b" and ".." both throw ArgumentException.
    ''' </summary>
    Private Sub CheckTempFileID(ByVal sFileID As String)
        If sFileID.Length > 0 AndAlso (sFileID.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 OrElse sFileID.Trim("."c).Length = 0) Then
            Throw New ArgumentException("Invalid temporary file ID: " & sFileID)
        End If
    End Sub

    ''' <summary>
    ''' Returns the new TFDocumentID from the first row of sTF_CopyTFDocument's recordset. The bytes
    ''' written for an unarchived copy are read from the source document lTFDocumentID, not from the
    ''' copy.
    ''' </summary>
    Function CopyTo(ByVal lTFDocumentID As Integer, ByVal lNewOwnerID As Integer, ByVal eNewObjectType As CTFileSystem.enumTFObjectTypes, ByVal lNewObjectTypeID As Integer, ByVal lNewVersionID As Integer) As Integer
        'Create a new command object to run the procedure to copy the tfdocument record to
        'a new object
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset

        cmd.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
        cmd.CommandText = "sTF_CopyTFDocument"

        AddParam(cmd, "@TFDocumentID", ADODB.DataTypeEnum.adInteger, 4) = lTFDocumentID
        AddParam(cmd, "@NewOwnerID", ADODB.DataTypeEnum.adInteger, 4) = lNewOwnerID
        AddParam(cmd, "@NewObjectType", ADODB.DataTypeEnum.adTinyInt, 1) = CByte(eNewObjectType)
        AddParam(cmd, "@NewObjectTypeID", ADODB.DataTypeEnum.adInteger, 4) = lNewObjectTypeID
        AddParam(cmd, "@NewVersionID", ADODB.DataTypeEnum.adInteger, 4) = lNewVersionID

        'Execute and return recordset
        rs = mclsAgencyDB.OpenADOCommand(cmd, False)
        'A copy not yet archived needs its own file in the open folder, named by its new item
        Dim clsCopy As CTFDocument = mclsTFileSystem.GetTFDocument(rs.Fields("TFDocumentID").Value)
        If clsCopy.TFIndexID = 0 Then
            Dim clsFile As New CServerFile(mclsAgency)
            ' The file path is the folder's FolderPath followed directly by the copy's item ID.
            ' The folder is looked up with the copy's own purge cycle and folder date.
            clsFile.SaveFile(mclsTFileSystem.Folder(clsCopy.PurgeCycle, clsCopy.FolderDate).FolderPath & clsCopy.TFItemID, mclsTFileSystem.GetContents(lTFDocumentID, False))
        End If
        Return rs.Fields("TFDocumentID").Value
    End Function
    ''' <summary>
    ''' The recordset from sTF_MoveOwner is not inspected. The result is True whenever the procedure
    ''' completes, and any database error propagates as an exception.
    ''' </summary>
    Function MoveOwner(ByVal lTFDocumentID As Integer, ByVal lNewOwnerID As Integer, ByVal eNewObjectType As CTFileSystem.enumTFObjectTypes, ByVal lNewObjectTypeID As Integer, ByVal lNewVersionID As Integer) As Boolean
        'Create a new command object to run the procedure to move the tfdocument record to
        'a new object
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset

        cmd.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
        cmd.CommandText = "sTF_MoveOwner"

        AddParam(cmd, "@TFDocumentID", ADODB.DataTypeEnum.adInteger, 4) = lTFDocumentID
        AddParam(cmd, "@NewOwnerID", ADODB.DataTypeEnum.adInteger, 4) = lNewOwnerID
        AddParam(cmd, "@NewObjectType", ADODB.DataTypeEnum.adTinyInt, 1) = CByte(eNewObjectType)
        AddParam(cmd, "@NewObjectTypeID", ADODB.DataTypeEnum.adInteger, 4) = lNewObjectTypeID
        AddParam(cmd, "@NewVersionID", ADODB.DataTypeEnum.adInteger, 4) = lNewVersionID

        'Execute and return recordset
        rs = mclsAgencyDB.OpenADOCommand(cmd, False)
        Return True
    End Function
    ''' <summary>
    ''' The group name goes in as a varchar of up to 255 characters. The new group's ID is read from
    ''' the TFGroupID column of the returned row.
    ''' </summary>
    Function AddGroup(ByVal sGroupName As String) As Integer
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset

        cmd.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
        cmd.CommandText = "sTF_AddTFGroup"

        AddParam(cmd, "@GroupName", ADODB.DataTypeEnum.adVarChar, 255) = sGroupName


        'Execute and return recordset
        rs = mclsAgencyDB.OpenADOCommand(cmd, False)

        Return rs.Fields("TFGroupID").Value
    End Function

    Function Fetch(ByVal lItemID As Integer, ByVal bVersionFlag As Boolean, ByVal lEmployeeID As Integer, ByVal bLockFlag As Boolean, ByVal sFileFetchID As String, ByVal lSequence As Integer) As MelviVan.CRPCBag
        'Do not return anymore than 256 KB at a time.  The FileFetchID was added so that
        'calling functions can fetch "pages" of the file one at a time in case the request
        'comes in out of order or if a page times out during the request (this technique has
        'not been fully realized in the comm module, but it is coded for down the road)
        'The BytesRead is returned so that the calling function knows if the last page has
        'been returned or whether more reads are needed

        Dim bytaContents() As Byte
        ' bLast marks the page that finishes the file. It decides whether the cached temp file is
        ' deleted at the end.
        Dim bLast As Boolean = False
        Dim bagTFile As MelviVan.CRPCBag
        ' The page size is 262144 bytes. For a 600000-byte file, sequence 0 returns bytes 0 to
        ' 262143 and sequence 1 returns 262144 to 524287. Sequence 2 returns the remaining 75712
        ' bytes and sets bLast.
        Dim lMaxReadSize As Long = 256 * 1024
        Dim clsTFile As CTFileSystem = mclsTFileSystem
        Dim lTFDocumentID As Integer
        Dim strm As System.IO.FileStream
        Dim bytaBuffer() As Byte
        Dim sTempPath As String

        ' The fetch ID is validated before being used to build any path under Temp.
        CheckTempFileID(sFileFetchID)

        'Get the Document record because it may be a version record that is needed
        'before locking to get the CurrentTFDocumentID
        If bLockFlag Then
            If bVersionFlag Then
                Dim objTmpTFDoc As CTFDocument = clsTFile.GetTFDocument(lItemID, True)
                lTFDocumentID = objTmpTFDoc.TFDocumentID
            Else
                lTFDocumentID = lItemID
            End If
            'lock the file so no one else can make changes to it.
            If Not clsTFile.LockFile(lTFDocumentID, lEmployeeID) Then
                Throw New Exception("CTFileRequest.Fetch: Unable to obtain lock on file before reading")
            End If
        End If
        sTempPath = mclsAgency.ResolvePath("Temp")

        'Cache the whole file to disk in the Temp directory of the agency folder
        If lSequence = 0 Or sFileFetchID.Length = 0 Then
            bytaContents = clsTFile.GetContents(lItemID, bVersionFlag)
            'Create the temp file
            If Not bytaContents Is Nothing Then
                sFileFetchID = System.Guid.NewGuid.ToString
                If Not System.IO.Directory.Exists(sTempPath) Then
                    System.IO.Directory.CreateDirectory(sTempPath)
                End If
                strm = New System.IO.FileStream(sTempPath + "\" + sFileFetchID, System.IO.FileMode.Create)
                strm.Write(bytaContents, 0, bytaContents.Length)
                strm.Close()
            End If
            bytaContents = Nothing
        End If

        bLast = False

        'Get our buffer variable
        bytaBuffer = Nothing

        'Create return bag
        bagTFile = New MelviVan.CRPCBag

        ' The reply bag always has three entries in this order: the fetch ID, the total length
        ' minus one, and a byte array. A 600000-byte file reports 599999. The empty reply is "", 0
        ' and a zero-length array.
        If sFileFetchID.Length > 0 Then
            'Return the FetchID
            bagTFile.AddString(sFileFetchID)

            'Go to the page being requested
            Dim lTotalByteLen As Long
            Dim lReadSize As Long

            strm = New System.IO.FileStream(sTempPath + "\" + sFileFetchID, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            lTotalByteLen = strm.Length

            bagTFile.AddLong(lTotalByteLen - 1)
            ' Paging applies when the file exceeds one page, or when a page after the first is
            ' requested. A file of 262144 bytes or less fetched at sequence 0 comes back whole, in
            ' a single reply.
            If lTotalByteLen > lMaxReadSize Or lSequence > 0 Then
                'we need to return just part of the array
                If lTotalByteLen - (lSequence * lMaxReadSize) >= lMaxReadSize Then
                    lReadSize = lMaxReadSize
                    System.Array.Resize(bytaBuffer, lMaxReadSize)
                Else
                    lReadSize = lTotalByteLen - (lSequence * lMaxReadSize)
                    System.Array.Resize(bytaBuffer, lTotalByteLen - (lSequence * lMaxReadSize))
                    bLast = True
                End If
                strm.Seek((lSequence * lMaxReadSize), IO.SeekOrigin.Begin)
                strm.Read(bytaBuffer, 0, lReadSize)
                bagTFile.AddByteArray(bytaBuffer)
            Else
                'Put the entire Array in the buffer then 
                System.Array.Resize(bytaBuffer, lTotalByteLen)
                strm.Read(bytaBuffer, 0, lTotalByteLen)
                bagTFile.AddByteArray(bytaBuffer)
                bLast = True
            End If
            strm.Close()
            strm = Nothing
        Else
            bagTFile.AddString("")
            bagTFile.AddLong(0)
            System.Array.Resize(bytaBuffer, 0)
            bagTFile.AddByteArray(bytaBuffer)
            bLast = True
        End If

        ' The temp file is kept until the last page has been served, because each page reopens it.
        ' An abandoned fetch leaves its file in Temp.
        If bLast Then
            'Go ahead and delete the temp file, since it is no longer needed
            If System.IO.File.Exists(sTempPath + "\" + sFileFetchID) Then
                System.IO.File.Delete(sTempPath + "\" + sFileFetchID)
            End If
        End If

        Return bagTFile
    End Function

    ''' <summary>
    ''' Returns the folder's Update result. Changes are refused with an exception once the
    ''' document's folder, found by its purge cycle and folder date, is closed.
    ''' </summary>
    Function Update(ByVal clsTFDoc As CTFDocument) As Integer
        Dim clsFolder As CTFFolder = mclsTFileSystem.Folder(clsTFDoc.PurgeCycle, clsTFDoc.FolderDate)


        If clsFolder.Opened() Then
            Return clsFolder.Update(clsTFDoc)
        Else
            Throw New Exception("CTFileRequest.Update: Folder is closed - no updates to this folder allowed:" &
                        vbNewLine &
                        "Folder: " & clsTFDoc.FolderDate & vbNewLine &
                        "Filename: " & clsTFDoc.Filename)
        End If
    End Function

    Function UnlockFile(ByVal lTFDocumentID As Integer) As Boolean
        Dim bStatus As Boolean

        Try
            bStatus = mclsTFileSystem.UnlockFile(lTFDocumentID)

            Return bStatus

        Catch ex As Exception
            ' ex.ToString is folded into the message, so the new exception's message carries the
            ' full inner text and stack. No InnerException is attached.
            Throw New Exception("CTFileRequest.UnlockFile: Unable to unlock document - File still locked" & vbCrLf & ex.ToString())
        End Try
    End Function

    Function LockFile(ByVal lTFDocumentID As Integer, ByVal lEmployeeID As Integer) As Boolean
        Dim bStatus As Boolean
        Try
            bStatus = mclsTFileSystem.LockFile(lTFDocumentID, lEmployeeID)
            Return bStatus
        Catch ex As Exception
            Throw New Exception("CTFileRequest.LockFIle: Unable to lock document:" & vbCrLf & ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Always closes the folder of the normal purge cycle for the given date. Folders of other
    ''' cycles are not touched by this call.
    ''' </summary>
    Function CloseDay(ByVal sFolderDate As Date, ByVal lEmployeeID As Integer) As Boolean
        Dim bStatus As Boolean

        Try
            bStatus = mclsTFileSystem.CloseDay(CTFileSystem.enumTFPurgeCycles.pcycleNormal, sFolderDate)

            Return bStatus
        Catch ex As Exception
            Throw New Exception("CTFileRequest.CloseDay: Error occured:" & vbCrLf & ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Refusals are returned as an error parameter in the reply rather than thrown, and each is
    ''' logged. Both an archived document (TFIndexID above 0) and a closed folder lead to this path.
    ''' </summary>
    Private Function Delete(ByVal iTFDocumentID As Integer) As CPhxParam
        Dim clsTfParam As New CPhxParam

        Dim clsDoc As CTFDocument = mclsTFileSystem.GetTFDocument(iTFDocumentID, False)

        'Can only delete this Tfile Document if it has not been archived
        If clsDoc.TFIndexID > 0 Then
            'Error - cannot delete a document that has been archived.  
            'Must create a new version of the document
            Dim sMsg As String = "TFile has already been archived and cannot be removed!"
            mclsLog.LogError(String.Format("CTFileRequest.Delete( {0} ): {1}", iTFDocumentID, sMsg))
            clsTfParam.SerializeErrorParam(sMsg)
            Return clsTfParam
        End If

        ' The folder is looked up under the normal purge cycle with the document's folder date.
        ' The document's own PurgeCycle is not used here.
        Dim clsFolder As CTFFolder = mclsTFileSystem.Folder(CTFileSystem.enumTFPurgeCycles.pcycleNormal, clsDoc.FolderDate)

        If clsFolder.Opened Then
            ' The second argument to the folder's Delete is passed as False.
            clsTfParam.SerializeBooleanParam(clsFolder.Delete(clsDoc, False))
        Else
            Dim sMsg As String = "Folder is closed - unable to Delete document from folder"
            mclsLog.LogError(String.Format("CTFileRequest.Delete( {0} ): {1}", iTFDocumentID, sMsg))
            clsTfParam.SerializeErrorParam(sMsg)
        End If

        Return clsTfParam
    End Function
    Function MoveToArchive(ByVal iTFDocumentID As Integer) As Integer
        Dim clsDisk As CTFileSystem
        Dim clsFolder As CTFFolder
        Dim iResult As Long
        Dim clsDoc As CTFDocument

        clsDisk = mclsTFileSystem
        clsDoc = clsDisk.GetTFDocument(iTFDocumentID, False)
        clsFolder = clsDisk.Folder(CTFileSystem.enumTFPurgeCycles.pcycleNormal, clsDoc.FolderDate)

        ' The open-folder check comes first. A closed folder throws even for a document that is
        ' already archived, which would otherwise have returned -1.
        If clsFolder.Opened Then
            'Can only move this Tfile Document to Archive if it has not been archived already
            If clsDoc.TFIndexID > 0 Then
                'Error - cannot archive a document that has been archived.  
                'Must create a new version of the document
                Return -1
            Else

                iResult = clsFolder.MoveToArchive(clsDoc)
                ' The folder's result is read as a count. Any positive value is reported as
                ' success by returning the document's item ID. Zero or a negative value returns 0.
                If iResult > 0 Then
                    Return clsDoc.TFItemID
                Else
                    Return 0
                End If
            End If
        Else
            Throw New Exception("CTFileRequest.MoveToArchive: Folder is closed - unable to Archive document to folder:")
        End If
    End Function
    ''' <summary>
    ''' Calls the scalar SQL function fTF_GetTFGroupID with the reference ID bound as a parameter.
    ''' The single value returned is converted to Integer.
    ''' </summary>
    Function GetTFGroupID(ByVal iRefID As Integer) As Integer
        Dim cmd As New Data.SqlClient.SqlCommand
        Dim iGroupID As Integer

        cmd.CommandText = "Select dbo.fTF_GetTFGroupID(@RefID)"
        cmd.CommandType = Data.CommandType.Text
        cmd.Parameters.AddWithValue("@RefID", iRefID)

        iGroupID = CType(mclsAgencyDB.ExecuteScalar(cmd), Integer)

        Return iGroupID
    End Function
    ''' <summary>
    ''' The result depends only on whether the row count from sTF_MoveTFGroup is -1. A count of 0
    ''' still returns True.
    ''' </summary>
    Function MoveTFGroup(ByVal iTFDocumentID As Integer, ByVal iTFGroupID As Integer) As Boolean
        Dim sSql As String = "sTF_MoveTFGroup"
        Dim cmd As New Data.SqlClient.SqlCommand(sSql)
        cmd.CommandType = Data.CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@TFDocumentID", iTFDocumentID)
        cmd.Parameters.AddWithValue("@TFGroupID", iTFGroupID)

        Dim iRows As Integer = mclsAgencyDB.ExecuteNonQuery(cmd)

        Return (iRows <> -1)
    End Function

End Class
