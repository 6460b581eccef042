' Copies an XSET object model into the XSET database tables and hands the reverse work, reading an
' XSET back or creating a new one, to CBuildXSETStream. ConvertXSET first writes a header row
' through a stored procedure and takes its returned ID. It then walks each top-level node
' depth-first with TraverseXSETNode, which inserts one row per record into a table named XSET plus
' the node name, each row tagged with that header ID, and then recurses into the node's children.
' Any failure during traversal runs sXSET_RollBack for the header ID before the error is rethrown.
Imports PhxLibS
Imports MelviVan
Imports TalleVo
Imports ADODB

Public Class CXSETData


#Region "Data Element Declarations"

#End Region

#Region "Field Tag Declarations"

#End Region

#Region "Variable Declarations"
   ''' <summary>
   ''' Header ID of the XSET most recently handled by this instance; ConvertXSET sets it from the
   ''' inserted header and BuildXSET from its argument.
   ''' </summary>
   Private mlXSetHeaderID As Integer
   ''' <summary>
   ''' Node definition recordset, loaded at the start of ConvertXSET and closed and cleared in its
   ''' Finally block, so it is open only while a conversion runs.
   ''' </summary>
   Private mrsNodeDef As ADODB.Recordset
#End Region

#Region "Event Handlers"

#End Region

#Region "Private Methods"



#End Region

#Region "Public Methods"

   'Convert Existing XSET to XSETData
   Public Function ConvertXSET(ByVal clsXSET As CXSet, _
                               ByVal clsAgency As CAgency) As Integer

      Dim clsPolConfig As PHXPolicyCfg.CPolConfig
      Dim sTopSet As Object
      Dim sFromName As Object

      clsPolConfig = clsAgency.PolicyConfig.getPolConfig

      ' This call is made before the Try, so if it throws, the Finally that closes the recordset
      ' never runs and the exception is not wrapped.
      mrsNodeDef = GetNodeDef(clsPolConfig)

      sTopSet = clsXSET.TopSet

      Try
         ' insert header information and get xsetheaderID
         mlXSetHeaderID = InsertXSetHeader(clsAgency.DatabaseProxy, _
                                           clsXSET.CompanyID, _
                                           clsXSET.ControllingState, _
                                           clsXSET.DatabaseKey, _
                                           clsXSET.LastIDUsed, _
                                           clsXSET.LOB, _
                                           clsXSET.LOBType, _
                                           clsXSET.NAICCode, _
                                           clsXSET.SourceType, _
                                           clsXSET.TransStatus, _
                                           clsXSET.XSetVersion)

         ' Each top-level name is both the starting path and the table suffix, so a top node
         ' "Node" fills [XSETNode] and its children are addressed as "Node.Child".
         For Each sFromName In sTopSet

            Call TraverseXSETNode(sFromName, _
                                  sFromName, _
                                  mlXSetHeaderID, _
                                  clsXSET, _
                                  clsAgency.DatabaseProxy)
         Next

         ' Returned only after every top node and its whole subtree have been inserted; BuildXSET
         ' takes this same ID to read the data back.
         ConvertXSET = mlXSetHeaderID

      Catch SystemEx As Exception
         ' The message carries the method name plus the inner exception's full text, including its
         ' stack trace.
         Throw New Exception("ConvertXSET: " & SystemEx.ToString, SystemEx)

      Finally
         mrsNodeDef.Close()
         mrsNodeDef = Nothing
      End Try

   End Function

   ''' <summary>
   ''' Writes one node, then recurses: sFromPath is the dotted path used to look the node up, and
   ''' sChild is its last segment, used as the table suffix and for the "Locations" check.
   ''' </summary>
   Private Sub TraverseXSETNode(ByVal sFromPath As String, _
                                 ByVal sChild As Object, _
                                 ByVal lXSetHeaderID As Long, _
                                 ByVal clsXSET As CXSet, _
                                 ByVal clsAgencyDB As CDatabase)

      Dim bFound As Boolean

      Dim lCtr As Integer
      Dim lFieldCtr As Integer
      Dim lFieldCount As Integer
      Dim lRecordCount As Integer

      Dim rsLocations As ADODB.Recordset
      Dim sSQLString As String

      Dim sSQLFields As String

      Dim sSQLValues As String

      Dim sChildName As Object

      'Get a disconnected recordset containing the data that we want to insert into XSETData
      Try
         ' A Locations node always reads from LocationsNode rather than from its path, wherever it
         ' sits in the tree.
         If Not (sChild = "Locations") Then
            rsLocations = clsXSET.SuperNode(sFromPath)
         Else
            'Get each location row from the property data itself
            rsLocations = clsXSET.LocationsNode(True)
         End If

      Catch SystemEx As Exception
         ' Rolls back everything written so far under this header ID. Each recursion level also
         ' catches and rolls back, so a deep failure runs the rollback once per level on the way
         ' up.
         clsAgencyDB.ExecuteNonQuery("EXEC sXSET_RollBack " & lXSetHeaderID)
         Throw New Exception(String.Format("Error traversing child. sFromPath = '{0}', sChild ='{1}'", sFromPath, sChild), SystemEx)

      End Try

      sSQLString = ""
      Try
         With rsLocations
            lCtr = 0
            ' An empty recordset inserts nothing and also skips the child loop below, so the
            ' subnodes of a node with no rows are never visited.
            If Not .BOF And Not .EOF Then
               .MoveFirst()
               ' Rows are counted against RecordCount rather than tested for EOF, and one INSERT
               ' is executed per row.
               Do While lCtr < .RecordCount
                  ' The table comes from the node name; for example, child "Vehicle" gives
                  ' [XSETVehicle]. XSETHeaderID leads every column list so that each row links
                  ' back to the header.
                  sSQLString = "Insert into [XSET" & sChild & "] "
                  sSQLFields = "(XSETHeaderID, "
                  sSQLValues = " Values (" & lXSetHeaderID & ", "

                  lFieldCount = .Fields.Count - 1
                  For lFieldCtr = 0 To lFieldCount
                     ' Chapter fields hold nested child recordsets, not values. They are left out
                     ' of the INSERT, and their data is reached through the child traversal below.
                     If Not .Fields(lFieldCtr).Type = ADODB.DataTypeEnum.adChapter Then
                        sSQLFields = sSQLFields & .Fields(lFieldCtr).Name & ", "

                        Select Case .Fields(lFieldCtr).Type
                           Case ADODB.DataTypeEnum.adInteger, _
                                 ADODB.DataTypeEnum.adTinyInt, _
                                 ADODB.DataTypeEnum.adUnsignedTinyInt, _
                                 ADODB.DataTypeEnum.adSmallInt, _
                                 ADODB.DataTypeEnum.adBoolean, _
                                 ADODB.DataTypeEnum.adNumeric, _
                                 ADODB.DataTypeEnum.adDecimal

                              ' Numeric and boolean values are written unquoted through CStr. A
                              ' null becomes the SQL keyword Null in every branch.
                              If IsDBNull(.Fields(lFieldCtr).Value) Then
                                 sSQLValues = sSQLValues & "Null, "
                              Else
                                 sSQLValues = sSQLValues & CStr(.Fields(lFieldCtr).Value) & ", "
                              End If
                           Case ADODB.DataTypeEnum.adChar, _
                                 ADODB.DataTypeEnum.adVarChar, _
                                 ADODB.DataTypeEnum.adLongVarChar
                              If IsDBNull(.Fields(lFieldCtr).Value) Then
                                 sSQLValues = sSQLValues & "Null, "
                              Else
                                 ' Single quotes are doubled so the text stays one literal; for
                                 ' example, O'Brien is written as 'O''Brien'.
                                 sSQLValues = sSQLValues & "'" & Replace(.Fields(lFieldCtr).Value, "'", "''") & "', "
                              End If
                           Case ADODB.DataTypeEnum.adDBTimeStamp, _
                                 ADODB.DataTypeEnum.adDate
                              If IsDBNull(.Fields(lFieldCtr).Value) Then
                                 sSQLValues = sSQLValues & "Null, "
                              Else
                                 ' Dates become quoted text in year-month-day 24-hour form, for
                                 ' example '2000-01-31 13:05:00'.
                                 sSQLValues = sSQLValues & "'" & Format(.Fields(lFieldCtr).Value, "yyyy-MM-dd HH:mm:ss") & "', "
                              End If
                           ' Any other type is quoted and escaped the same way as text.
                           Case Else
                              If IsDBNull(.Fields(lFieldCtr).Value) Then
                                 sSQLValues = sSQLValues & "Null, "
                              Else
                                 sSQLValues = sSQLValues & "'" & Replace(.Fields(lFieldCtr).Value, "'", "''") & "', "
                              End If
                        End Select
                     End If
                  Next lFieldCtr

                  lCtr = lCtr + 1

                  ' Trims the trailing ", " from both lists before closing them. For example,
                  ' header 42 with Name O'Brien and Count 3 gives: Insert into [XSETDriver]
                  ' (XSETHeaderID, Name, Count) Values (42, 'O''Brien', 3). XSETHeaderID keeps
                  ' both lists from ever being empty.
                  sSQLString = sSQLString & Mid$(sSQLFields, 1, Len(sSQLFields) - 2) & ") " & Mid$(sSQLValues, 1, Len(sSQLValues) - 2) & ") "

                  clsAgencyDB.ExecuteNonQuery(sSQLString)

                  .MoveNext()

               Loop

               'Now that any table data has been dumped into its XSET table we can move on to the subtables.
               For Each sChildName In clsXSET.ChildName(sFromPath)
                  ' This probe checks only that the child lookup succeeds. lRecordCount is not
                  ' compared, so a child with zero rows is still traversed.
                  Try
                     'Try to find out if there are any records on a particular subtable for this node
                     If Not (sChildName = "Locations") Then
                        lRecordCount = clsXSET.SuperNode(sFromPath & "." & sChildName).RecordCount
                     Else
                        'Get each location row from the property data itself
                        lRecordCount = clsXSET.LocationsNode(True).RecordCount
                     End If
                     bFound = True

                  Catch xex As Exception
                     ' A child whose lookup throws is skipped without a rollback, so missing
                     ' subnodes do not fail the conversion.
                     bFound = False
                  End Try

                  If bFound Then
                     ' The path grows by one dotted segment per level, for example "Node" to
                     ' "Node.Vehicle".
                     Call TraverseXSETNode(sFromPath & "." & sChildName, sChildName, lXSetHeaderID, clsXSET, clsAgencyDB)
                  End If
               Next

            End If
         End With

      Catch SystemEx As Exception
         ' Catches both failed inserts and errors rethrown by nested calls, so the rollback
         ' repeats at each level.
         sSQLString = "EXEC sXSET_RollBack " & lXSetHeaderID
         clsAgencyDB.ExecuteNonQuery(sSQLString)
         Throw New Exception(SystemEx.ToString, SystemEx)

      Finally
         rsLocations.Close()
         rsLocations = Nothing

      End Try

   End Sub

   ' XSETData to XSET
   Public Function BuildXSET(ByVal lXSetHeaderID As Integer, ByVal clsAgency As CAgency) As CXSet
      Dim clsPolConfig As PHXPolicyCfg.CPolConfig

      clsPolConfig = clsAgency.PolicyConfig.getPolConfig
      mlXSetHeaderID = lXSetHeaderID

      ' Reading back is delegated entirely to CBuildXSETStream, built from the agency's database
      ' proxy and policy configuration.
      Dim clsBuildXSET As New CBuildXSETStream(clsAgency.DatabaseProxy, clsPolConfig)
      BuildXSET = clsBuildXSET.BuildXSet(mlXSetHeaderID)

   End Function

   ''' <summary>
   ''' Builds a fresh XSET for one line-of-business code through CBuildXSETStream.
   ''' </summary>
   Public Function CreateNewXSet(ByVal clsAgency As CAgency, ByVal sLOBCd As String) As CXSet

      Dim clsCFX As New CXDB
      Dim clsPolConfig As PHXPolicyCfg.CPolConfig
      clsPolConfig = clsAgency.PolicyConfig.getPolConfig


      Dim clsBuildXSET As New CBuildXSETStream(clsAgency.DatabaseProxy, clsPolConfig)

      CreateNewXSet = clsBuildXSET.CreateNewXSet(sLOBCd)

   End Function

   ''' <summary>
   ''' This overload passes a separate structure code along with the line-of-business code.
   ''' </summary>
   Public Function CreateNewXSet(ByVal clsAgency As CAgency, ByVal sStructLOBCd As String, ByVal sLOBCd As String) As CXSet
      Dim clsCFX As New CXDB


      Dim clsPolConfig As PHXPolicyCfg.CPolConfig = clsAgency.PolicyConfig.getPolConfig

      Dim clsBuildXSET As New CBuildXSETStream(clsAgency.DatabaseProxy, clsPolConfig)

      CreateNewXSet = clsBuildXSET.CreateNewXSet(sStructLOBCd, sLOBCd)
   End Function


   ''' <summary>
   ''' The header is inserted through stored procedure parameters rather than concatenated SQL.
   ''' FileDateTime and TransDTS are always sent as database nulls.
   ''' </summary>
   Private Function InsertXSetHeader( _
                                   ByVal clsAgencyDB As CDatabase, _
                                   ByVal sCompanyID As String, _
                                   ByVal sControllingStateCd As String, _
                                   ByVal lDatabaseKey As Integer, _
                                   ByVal lLastXSetID As Integer, _
                                   ByVal sLOBCd As String, _
                                   ByVal sLOBType As String, _
                                   ByVal sNAICCd As String, _
                                   ByVal sSourceType As String, _
                                   ByVal sTransStatus As String, _
                                   ByVal iXSetVersion As Short) As Integer

      Dim oCmd As New System.Data.SqlClient.SqlCommand("sPOL_InsertXSetHeader")
      With oCmd
         .CommandType = CommandType.StoredProcedure

         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@CompanyID", sCompanyID))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@ControllingStateCd", sControllingStateCd))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@DatabaseKey", lDatabaseKey))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@FileDateTime", System.DBNull.Value))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@LastXSetID", lLastXSetID))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@LOB", sLOBCd))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@LOBType", sLOBType))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@NAICCode", sNAICCd))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@SourceType", sSourceType))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@TransDTS", System.DBNull.Value))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@TransStatus", sTransStatus))
         .Parameters.Add(New System.Data.SqlClient.SqlParameter("@XSetVersion", iXSetVersion))
      End With

      ' ExecuteScalar yields the first column of the procedure's first result row, implicitly
      ' converted to Integer. ConvertXSET uses that value as the header ID for every row it
      ' inserts.
      InsertXSetHeader = clsAgencyDB.ExecuteScalar(oCmd)

   End Function

#End Region

End Class


' ************************************************************************************************
'
' Name:          CXSETData
' Description:   This class builds XSETData objects from the XSET model.
'
' ************************************************************************************************
