' Builds CXSet objects for a line of business in one of two ways: by filling the LOB structure
' with stored node data for an existing header id (BuildXSet), or by creating an empty set with a
' fresh header (CreateNewXSet). The constructor loads the node definitions and the LOB-to-node
' mapping from the policy config, builds an empty node header recordset and initializes CXDB. Both
' build paths resolve a base LOB code through CLOBInfo and take the node structure from that base
' code. Each path fills a VBA collection with an "XSETHeader" entry plus one recordset per top-set
' node, then passes it to CreatePolicyXSetAsXSet. Both paths reassign the Filter on the shared
' mrsLOBNode and mrsNodeDef recordsets on every call.
Imports TalleVo


'************************************************************************************************
'* ClassName:   CBuildXSETStream
'************************************************************************************************
Public Class CBuildXSETStream

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '
    ' Private Classes
    '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private Class CNodeInfo
        ''' <summary>
        ''' Key into the node dictionary, and also the name that CopyData matches against chapter
        ''' field names in the destination recordset.
        ''' </summary>
        Public NodeName As String
        ''' <summary>
        ''' Only top-set nodes go directly into the collection; other nodes are filled through
        ''' recursion from their parent's chapter fields.
        ''' </summary>
        Public IsTopSet As Boolean
        ''' <summary>
        ''' Filled in BuildXSet from the first table returned by GetNodeData; CopyData filters it by
        ''' ParentXSetID for child rows.
        ''' </summary>
        Public DataSource As DataTable

        Public Sub New(ByVal sNodeName As String, ByVal bIsTopSet As Boolean)
            NodeName = sNodeName
            IsTopSet = bIsTopSet
        End Sub

    End Class 'CNodeInfo

    ''' <summary>
    ''' Version value passed to CreatePolicyXSetAsXSet on both build paths.
    ''' </summary>
    Private Const XSET_VERSION As Byte = 221


    '''''''''''''''''''''''''''''''''''''''''''''''''''
    ' CBuildXSETStream Member Variables
    '''''''''''''''''''''''''''''''''''''''''''''''''''
    Private mrsNodeDef As ADODB.Recordset
    ''' <summary>
    ''' LOB-to-node mapping from the policy config, filtered by LOB code at the start of each build
    ''' method.
    ''' </summary>
    Private mrsLOBNode As ADODB.Recordset
    ''' <summary>
    ''' Empty node header recordset from GetNodeHeader, reused for every CreatePolicyXSetAsXSet
    ''' call.
    ''' </summary>
    Private mrsNodeHeader As ADODB.Recordset
    Private mclsDatabase As MelviVan.CDatabase
    Private mclsXDB As CXDB
    Private mclsPolConfig As LANVEMEXPolicyCfg.CPolConfig


    '''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Constructor Methods
    '''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Sub New(ByVal clsDatabase As MelviVan.CDatabase, ByVal clsPolConfig As LANVEMEXPolicyCfg.CPolConfig)

        mclsPolConfig = clsPolConfig
        ' The node definitions and LOB-node mapping must be loaded before the build methods run,
        ' because both methods filter these recordsets.
        mrsNodeDef = clsPolConfig.GetNodeDef
        mrsLOBNode = clsPolConfig.LOBNode
        mrsNodeHeader = GetNodeHeader()

        ' CXDB gets a Clone, a separate cursor, so the Filter changes applied to mrsNodeDef in the
        ' build methods do not move the cursor CXDB holds.
        Dim objClone As Object = mrsNodeDef.Clone
        mclsXDB = New CXDB
        Dim result As Boolean = mclsXDB.Initialize(objClone)
        ' The database is only stored here; it is used later for the header, LOB info and node
        ' data queries.
        mclsDatabase = clsDatabase

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Public Methods
    ''''''''''''''''''''''''''''''''''''''''''''''''''''

    'Merge and Pivot goes here
    Public Function BuildXSet(ByVal iXSetHeaderId As Integer) As CXSet

        Dim clsCollection As VBA.Collection = mclsXDB.CreateVBACollection
        Dim dsNodeData As DataSet
        Dim clsXSetBytes As Byte()
        Dim rsXSETHeader As ADODB.Recordset
        Dim sLOB As String
        Dim clsNodeInfo As CNodeInfo
        Dim sNodeName As String
        Dim sBaseLOBCd As String
        Dim clsNodeList As Dictionary(Of String, CNodeInfo)
        Dim clsXSet As CXSet
        Dim clsLOBInfo As CLOBInfo

        Dim vKey As Object

        ' The header's LOB field drives both the base LOB lookup and the LOB code stamped on the
        ' resulting XSet.
        rsXSETHeader = GetXSETHeader(iXSetHeaderId)
        sLOB = CStr(rsXSETHeader.Fields("LOB").Value)
        vKey = rsXSETHeader
        ' The header recordset is added first, under the fixed key "XSETHeader".
        clsCollection.Add(vKey, "XSETHeader")

        clsLOBInfo = CLOBInfo.GetLOBInfo(mclsDatabase, sLOB)

        ' Falls back to the LOB itself when there is no LOB info or its base code is empty; for
        ' example, LOB "ABC" with an empty BaseLOB gives sBaseLOBCd "ABC".
        If (Not clsLOBInfo Is Nothing) AndAlso clsLOBInfo.BaseLOBCd.Length > 0 Then
            sBaseLOBCd = clsLOBInfo.BaseLOBCd
        Else
            sBaseLOBCd = sLOB
        End If

        'Determine which nodes should be created for each LOB
        'Get nodes for LOB
        clsNodeList = New Dictionary(Of String, CNodeInfo)
        ' Nodes come from the base LOB, while the header and the final XSet keep the specific LOB
        ' in sLOB.
        mrsLOBNode.Filter = "LOBCd = '" & sBaseLOBCd & "'"
        Do While (Not mrsLOBNode.EOF)
            sNodeName = mrsLOBNode.Fields("NodeName").Value & ""
            ' Just add if it's not already present.
            If (Not clsNodeList.ContainsKey(sNodeName)) Then
                mrsNodeDef.Filter = "NodeName='" & sNodeName & "'"
                If (Not mrsNodeDef.EOF) Then
                    ' A null IsTopSet is treated as False.
                    clsNodeInfo = New CNodeInfo(sNodeName, CBool(IIf(mrsNodeDef.Fields("IsTopSet").Value Is System.DBNull.Value, False, mrsNodeDef.Fields("IsTopSet").Value)))
                    clsNodeList.Add(clsNodeInfo.NodeName, clsNodeInfo)
                Else
                    ' Don't Add
                End If
            End If
            mrsLOBNode.MoveNext()
        Loop

        'Create the XSET by pivoting node data onto LOB Structure
        Dim clsStructXSet As CXSet = GetXSETStruct(sBaseLOBCd)
        ' Data for every node is loaded before any copy starts, because CopyData recurses into
        ' child nodes whose DataSource must already be set.
        For Each clsNodeInfo In clsNodeList.Values
            dsNodeData = GetNodeData(mclsDatabase, iXSetHeaderId, clsNodeInfo.NodeName)
            clsNodeInfo.DataSource = dsNodeData.Tables(0)
        Next

        For Each clsNodeInfo In clsNodeList.Values
            ' Only top sets become collection entries, keyed by node name; their children are
            ' reached through chapter fields inside CopyTopset.
            If (clsNodeInfo.IsTopSet) Then
                vKey = clsNodeInfo.NodeName
                clsCollection.Add(CopyTopset(clsNodeList, clsNodeInfo, clsStructXSet), vKey)
            End If
        Next


        ' The specific LOB code is passed, while LOBType comes from the base structure.
        clsXSet = mclsXDB.CreatePolicyXSetAsXSet(clsCollection, sLOB, clsStructXSet.LOBType, XSET_VERSION, mrsNodeHeader)
        ' The following two lines are temporary until XSET hydration is implemented
        clsXSetBytes = mclsXDB.XSetToBytes(clsXSet)
        clsXSet = mclsXDB.BytesToXSet(clsXSetBytes)
        Return clsXSet

    End Function

    ''' <summary>
    ''' Resolves the base LOB code the same way as BuildXSet, then builds the structure from the
    ''' base code and stamps the header with the requested code.
    ''' </summary>
    Public Function CreateNewXSet(ByVal sLOBCd As String) As CXSet
        Dim sBaseLOBCd As String
        Dim clsLOBInfo As CLOBInfo = CLOBInfo.GetLOBInfo(mclsDatabase, sLOBCd)
        If (Not clsLOBInfo Is Nothing) AndAlso clsLOBInfo.BaseLOBCd.Length > 0 Then
            sBaseLOBCd = clsLOBInfo.BaseLOBCd
        Else
            sBaseLOBCd = sLOBCd
        End If

        Return CreateNewXSet(sBaseLOBCd, sLOBCd)

    End Function

    ''' <summary>
    ''' Creates an XSet with no node data: the header is built from the structure's own values, and
    ''' the node recordsets are taken from the structure as they are.
    ''' </summary>
    Public Function CreateNewXSet(ByVal sStructLOBCd As String, ByVal sLOBCd As String) As CXSet
        Dim clsStructXSet As CXSet = GetXSETStruct(sStructLOBCd)
        Dim clsCollection As VBA.Collection = mclsXDB.CreateVBACollection
        Dim iTemp As Integer
        Dim vID As Object
        Dim clsNode As ADODB.Recordset
        Dim sNodeName As String
        Dim vKey As Object
        Dim clsXSet As CXSet
        Dim clsXSETHeader As ADODB.Recordset
        Dim clsXSetBytes As Byte()
        Dim clsRequiredNodes As List(Of String)

        clsXSETHeader = CreateXSetHeader(clsStructXSet, sLOBCd)

        vKey = clsXSETHeader
        clsCollection.Add(vKey, "XSETHeader")

        clsRequiredNodes = New List(Of String)
        ' Collects the top-set node names for the structure LOB; the combined filter leaves
        ' mrsNodeDef at EOF for names that are not top sets.
        mrsLOBNode.Filter = "LOBCd = '" & sStructLOBCd & "'"
        Do While (Not mrsLOBNode.EOF)
            mrsNodeDef.Filter = "NodeName='" & mrsLOBNode.Fields("NodeName").Value & "' AND IsTopSet=1"
            If Not mrsNodeDef.EOF Then clsRequiredNodes.Add(mrsLOBNode.Fields("NodeName").Value & "")
            mrsLOBNode.MoveNext()
        Loop

        For iTemp = 0 To clsRequiredNodes.Count - 1
            ' Names are trimmed before the structure lookup and used as collection keys.
            sNodeName = clsRequiredNodes.Item(iTemp).Trim
            vKey = sNodeName
            clsNode = clsStructXSet.Node(sNodeName, "")
            vID = clsNode
            ' A top-set node listed in the mapping but absent from the structure stops creation
            ' with an exception.
            If vID Is Nothing Then
                Throw New Exception("Error: XSet did not return the node '" & sNodeName & "' in LOB '" & sStructLOBCd & ". The most likely cause is a mismatched LOBNode.xst and " & sStructLOBCd & ".XSR in the Conversion.SDB configuration file. XSet could not be created.")
            End If
            clsCollection.Add(vID, vKey)
        Next

        clsXSet = mclsXDB.CreatePolicyXSetAsXSet(clsCollection, sLOBCd, clsStructXSet.LOBType, XSET_VERSION, mrsNodeHeader)
        ' The following two lines are temporary until XSET hydration is implemented
        clsXSetBytes = mclsXDB.XSetToBytes(clsXSet)
        clsXSet = mclsXDB.BytesToXSet(clsXSetBytes)

        ' Checked after the byte round-trip, so a null result from BytesToXSet is also reported
        ' here.
        If clsXSet Is Nothing Then
            Throw New Exception("Error: CXDB.CreatePolicyXSET returned a Null reference. XSet for '" & sStructLOBCd & "' could not be created.")
        End If
        Return clsXSet

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Private Methods
    ''''''''''''''''''''''''''''''''''''''''''''''''''''

    Private Function CreateXSetHeader(ByVal clsXSet As CXSet, ByVal sLOBCd As String) As ADODB.Recordset

        ' Builds a one-row, in-memory header recordset that mirrors the XSETHeader columns;
        ' XSETHeaderId, PolicyTrackingID, FileDateTime and TransDTS are left unset on the new row.
        Dim rsXSETHeader As ADODB.Recordset

        ' Create the in-memory XSETHeader recordset
        rsXSETHeader = New ADODB.Recordset
        With rsXSETHeader
            .Fields.Append("XSETHeaderId", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("PolicyTrackingID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("CompanyID", ADODB.DataTypeEnum.adVarChar, 20)
            .Fields.Append("ControllingStateCd", ADODB.DataTypeEnum.adChar, 2)
            .Fields.Append("DatabaseKey", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("FileDateTime", ADODB.DataTypeEnum.adDate)
            .Fields.Append("LastXSETID", ADODB.DataTypeEnum.adInteger)
            .Fields.Append("LOB", ADODB.DataTypeEnum.adVarChar, 6)
            .Fields.Append("LOBType", ADODB.DataTypeEnum.adChar, 1)
            .Fields.Append("NAICCode", ADODB.DataTypeEnum.adVarChar, 15)
            .Fields.Append("SourceType", ADODB.DataTypeEnum.adChar, 2)
            .Fields.Append("TransDTS", ADODB.DataTypeEnum.adDate)
            .Fields.Append("TransStatus", ADODB.DataTypeEnum.adVarChar, 6)
            .Fields.Append("XSETVersion", ADODB.DataTypeEnum.adSmallInt)
            .Open()

            .AddNew()
            ' Every value except LOB is copied from the structure XSet, so a new header carries
            ' the structure's defaults.
            .Fields("SourceType").Value = clsXSet.SourceType
            .Fields("ControllingStateCd").Value = clsXSet.ControllingState
            .Fields("LOB").Value = sLOBCd
            .Fields("LOBType").Value = clsXSet.LOBType
            .Fields("CompanyId").Value = clsXSet.CompanyID
            .Fields("NAICCode").Value = clsXSet.NAICCode
            .Fields("LastXSETID").Value = clsXSet.LastIDUsed
            .Fields("TransStatus").Value = clsXSet.TransStatus
            .Fields("DatabaseKey").Value = clsXSet.DatabaseKey
            .Fields("XSETVersion").Value = clsXSet.XSetVersion
            .Update()
        End With

        Return rsXSETHeader

    End Function

    ''' <summary>
    ''' Reads the stored "XMLStruct" bytes for the LOB from the policy config and turns them into a
    ''' CXSet whose node recordsets serve as the template.
    ''' </summary>
    Private Function GetXSETStruct(ByVal sLOBCd As String) As CXSet

        Dim clsXSet As CXSet
        Dim clsXSetBytes As Byte()

        clsXSetBytes = mclsPolConfig.GetXSetStruct("XMLStruct", sLOBCd, "")
        clsXSet = mclsXDB.BytesToXSet(clsXSetBytes)
        Return clsXSet

    End Function

    ''' <summary>
    ''' Builds an empty, opened recordset with the four node header columns; no rows are added here.
    ''' </summary>
    Private Function GetNodeHeader() As ADODB.Recordset

        Dim rsNodeHeader As ADODB.Recordset

        Try

            ' Create the in-memory recordset.

            rsNodeHeader = New ADODB.Recordset
            rsNodeHeader.Fields.Append("NodeId", ADODB.DataTypeEnum.adVarChar, 4)
            rsNodeHeader.Fields.Append("NodeName", ADODB.DataTypeEnum.adVarChar, 50)
            rsNodeHeader.Fields.Append("NodeStart", ADODB.DataTypeEnum.adInteger)
            rsNodeHeader.Fields.Append("NodeSize", ADODB.DataTypeEnum.adInteger)
            rsNodeHeader.Open()

        Catch ex As Exception

            Throw ex

        Finally

        End Try

        Return rsNodeHeader

    End Function

    Private Function GetXSETHeader(ByVal iXSetHeaderID As Integer) As ADODB.Recordset

        Dim sSQL As String

        ' The numeric id is appended to the query text as is.
        sSQL = "SELECT * FROM XSETHeader WHERE XSetHeaderID = " & iXSetHeaderID

        Try

            GetXSETHeader = mclsDatabase.OpenADORecordset(sSQL, False)

        Catch ex As Exception

            Throw ex

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Takes the node's recordset from the structure XSet by trimmed name, copies every row of the
    ''' node's DataTable into it (Select with no filter returns all rows), and returns that same
    ''' recordset.
    ''' </summary>
    Private Function CopyTopset(ByVal clsNodeList As Dictionary(Of String, CNodeInfo), ByVal clsNodeInfo As CNodeInfo, ByVal clsXSet As CXSet) As ADODB.Recordset
        Dim clsRows As DataTable = clsNodeInfo.DataSource
        Dim rsOut As ADODB.Recordset

        Try
            rsOut = clsXSet.Node(Trim(clsNodeInfo.NodeName), "")
            CopyData(clsNodeList, clsRows.Select(), rsOut)
            Return rsOut
        Catch ex As Exception
            ' Wrap and re-throw the exception
            Throw New Exception(ex.ToString, ex)
        End Try

        Return rsOut

    End Function
    ''' <summary>
    ''' Copies source rows into the destination recordset, then recurses into each chapter field of
    ''' the new record using the child node's rows.
    ''' </summary>
    Private Sub CopyData(ByVal clsNodeList As Dictionary(Of String, CNodeInfo), ByVal clsSource() As DataRow, ByVal rsDest As ADODB.Recordset)

        Dim clsNodeInfo As CNodeInfo
        Dim clsRows() As DataRow
        Dim vValue As Object
        Dim clsField As ADODB.Field
        Dim sName As String
        Dim clsRow As DataRow
        Dim clsColumn As DataColumn
        Dim ex As Exception

        For Each clsRow In clsSource
            ' One destination record per source row; columns are matched by name, and a column
            ' missing from the destination leaves that field unset.
            rsDest.AddNew()
            For Each clsColumn In clsRow.Table.Columns
                ' For now, ignore. Ideally we need to eliminate this case, but there are cases right now
                ' where we don't want to flesh out the schema for all columns immediately, so we are just leaving
                ' things as-is.
                Try
                    rsDest.Fields(clsColumn.ColumnName).Value = clsRow(clsColumn)
                Catch ex
                End Try
            Next

            ' The record is saved before the chapter fields are read, so the child recordsets
            ' belong to the record just added.
            rsDest.Update()

            ' Loop through the child XSet's and recurse.
            For Each clsField In rsDest.Fields
                ' Each chapter field's name must be a key in the node list, or the dictionary
                ' lookup below throws.
                If clsField.Type = ADODB.DataTypeEnum.adChapter Then
                    sName = clsField.Name
                    vValue = Nothing
                    Try
                        vValue = clsField.Value
                    Catch ex
                    End Try
                    If (Not vValue Is Nothing) Then
                        clsNodeInfo = clsNodeList.Item(sName)

                        ' Child rows are those whose ParentXSetID equals this row's XSETID; for
                        ' example, XSETID 5 gives the filter "ParentXSetID = 5".
                        clsRows = clsNodeInfo.DataSource.Select("ParentXSetID = " & clsRow("XSETID"))
                        CopyData(clsNodeList, clsRows, vValue)
                    End If
                End If
            Next
        Next

    End Sub

    Private Function GetNodeData(ByVal clsDatabase As MelviVan.CDatabase, ByVal iXSetHeaderID As Integer, ByVal sNodeName As String) As DataSet

        ' Returns the whole DataSet; BuildXSet uses only its first table.
        Return clsDatabase.ExecuteDataset(GetNodeCommand(sNodeName, iXSetHeaderID))


    End Function

    Private Function GetNodeCommand(ByVal sNodeName As String, ByVal iXSetHeaderID As Integer) As System.Data.IDbCommand

        Dim sCommandText As String

        ' Builds the text "sXSET_<node> <id>"; for example, node "Driver" and id 42 give
        ' "sXSET_Driver 42". The returned command has no connection set here.
        sCommandText = "sXSET_" & sNodeName & " " & iXSetHeaderID.ToString()

        Return New System.Data.SqlClient.SqlCommand(sCommandText)

    End Function

End Class 'CBuildXSETStream
