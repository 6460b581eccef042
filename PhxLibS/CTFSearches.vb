' Looks up stored document records through a set of stored procedures and turns each returned row
' into a CTFDocument inside a CTFDocuments collection. Every public search fills a SqlCommand with
' its procedure name and parameters, then hands it to GetTFiles, which runs the command on the
' agency's database proxy and maps the columns. CreateCollection does the same mapping itself for
' one multi-key procedure. The constructor must run first, because it caches the database proxy
' and file-system object that every query and every new document depends on. Failures surface as a
' new Exception whose message holds a context line followed by the full text of the underlying
' error.
Imports System.Data.SqlClient

Public Class CTFSearches

	'variables for resto of class
	Private mclsAgency As CAgency
	''' <summary>
	''' Every reader in the class is opened through this proxy. It is taken from the agency once, so
	''' all searches share the same database access.
	''' </summary>
	Private mclsAgencyDB As MelviVan.CDatabase
	''' <summary>
	''' Passed to each new CTFDocuments and CTFDocument, so every returned object is built with the
	''' agency's file system.
	''' </summary>
	Private mclsTFileSystem As CTFileSystem

	''' <summary>
	''' Only caches references. If clsAgency is Nothing, reading DatabaseProxy below throws
	''' NullReferenceException here; otherwise a bad agency shows up only at the first search.
	''' </summary>
	<CLSCompliant(False)> _
	Public Sub New(ByVal clsAgency As CAgency)

		mclsAgency = clsAgency
		mclsAgencyDB = clsAgency.DatabaseProxy
		mclsTFileSystem = clsAgency.TFileSystem

	End Sub

	''' <summary>
	''' Returns an empty collection rather than Nothing when no rows match, because GetTFiles
	''' creates the collection before reading.
	''' </summary>
	Public Function CurrentDocument(ByVal lTFDocumentID As Long) As CTFDocuments

		Try

			Dim sqmQuery As New SqlCommand

			'This function is called when you have a document that is not the current
			'version and you want the related current version.  It will only return multiple
			'records for this event if there is a refile that has not been resolved with the consolidator

			sqmQuery.CommandText = "sTF_GetCurrentDocument"
			sqmQuery.CommandType = CommandType.StoredProcedure
			' A Long argument makes AddWithValue infer a bigint parameter, while the IDs coming
			' back are read as int with GetInt32.
			sqmQuery.Parameters.AddWithValue("TFDocumentID", lTFDocumentID)

			'Selects the current version of document as defined by the object type and ticklers
			CurrentDocument = GetTFiles(sqmQuery)

		Catch ex As Exception

			' The original error travels only as text: ex.ToString() puts its type, message and
			' stack trace into the new message.
			Throw New Exception("Failed to get current document." & vbNewLine & ex.ToString())

		End Try

	End Function

	''' <summary>
	''' Unlike the other searches, this one sends a text batch that executes the procedure, so the
	''' parameter names carry the @ prefix to match the placeholders in the command text.
	''' </summary>
	Public Function ByClassReference(ByVal lOwnerID As Long, ByVal lObjectTypeID As Long, ByVal eClassType As CTFileSystem.enumTFObjectClass) As CTFDocuments

		Try

			Dim sqmQuery As New SqlCommand("EXEC sTF_GetByClassReference @OwnerID, @ObjectTypeID, @ClassType")

			sqmQuery.Parameters.Add(New SqlParameter("@OwnerID", lOwnerID))
			sqmQuery.Parameters.Add(New SqlParameter("@ObjectTypeID", lObjectTypeID))
			' eClassType goes in as the enum value itself, so the parameter's SQL type follows the
			' enum's underlying integer type.
			sqmQuery.Parameters.Add(New SqlParameter("@ClassType", eClassType))

			ByClassReference = GetTFiles(sqmQuery)

		Catch ex As Exception

			Throw New Exception("Failed to get current documents by class reference." & vbNewLine & ex.ToString())

		End Try

	End Function

	Public Function ByClass(ByVal lOwnerID As Long, ByVal eClassType As CTFileSystem.enumTFObjectClass) As CTFDocuments

		Try

			Dim sqmQuery As New SqlCommand

			sqmQuery.CommandText = "sTF_GetByClassType"
			sqmQuery.CommandType = CommandType.StoredProcedure
			sqmQuery.Parameters.AddWithValue("OwnerID", lOwnerID)
			' The class enum is passed uncast here, while ObjectsOfType and RefersTo convert their
			' object-type enum with CInt. Either way the procedure receives an integer.
			sqmQuery.Parameters.AddWithValue("ClassType", eClassType)

			ByClass = GetTFiles(sqmQuery)

		Catch ex As Exception

			Throw New Exception("Failed to get current documents by class." & vbNewLine & ex.ToString())

		End Try

	End Function

	Public Function AllVersions(ByVal lTFDocumentID As Long) As CTFDocuments

		Try

			Dim sqmQuery As New SqlCommand

			' Every row the procedure returns becomes its own member, in the order the rows
			' arrive. No de-duplication or sorting is done here.
			sqmQuery.CommandText = "sTF_GetAllVersions"
			sqmQuery.CommandType = CommandType.StoredProcedure

			sqmQuery.Parameters.AddWithValue("TFDocumentID", lTFDocumentID)

			'Selects the current version of document as defined by the object type and ticklers
			AllVersions = GetTFiles(sqmQuery)

		Catch ex As Exception

			Throw New Exception("Failed to get all document versions." & vbNewLine & ex.ToString())

		End Try

	End Function

	Public Function OwnerDocuments(ByVal lOwnerID As Long) As CTFDocuments

		Try

			Dim sqmQuery As New SqlCommand

			sqmQuery.CommandText = "sTF_GetOwnerDocuments"
			sqmQuery.CommandType = CommandType.StoredProcedure

			' Filters by owner alone, so all matching rows are read into memory before the
			' collection is returned.
			sqmQuery.Parameters.AddWithValue("OwnerID", lOwnerID)

			'Selects the current version of document as defined by the object type and ticklers
			OwnerDocuments = GetTFiles(sqmQuery)

		Catch ex As Exception

			Throw New Exception("Failed to get owner documents." & vbNewLine & ex.ToString())

		End Try

	End Function


	Public Function ObjectsOfType(ByVal lOwnerID As Long, ByVal eObjectType As CTFileSystem.enumTFObjectTypes) As CTFDocuments

		Try

			Dim sqmQuery As New SqlCommand

			sqmQuery.CommandText = "sTF_GetObjectTypesForOwner"
			sqmQuery.CommandType = CommandType.StoredProcedure

			sqmQuery.Parameters.AddWithValue("OwnerID", lOwnerID)
			' CInt turns the enum into a plain Integer, so the parameter is sent as int rather
			' than inferred from the enum type.
			sqmQuery.Parameters.AddWithValue("ObjectType", CInt(eObjectType))

			'Selects the current version of document as defined by the object type and ticklers
			ObjectsOfType = GetTFiles(sqmQuery)

		Catch ex As Exception

			Throw New Exception("Failed to get documents for object type." & vbNewLine & ex.ToString())

		End Try

	End Function

	Public Function RefersTo(ByVal lOwnerID As Long, ByVal eObjectType As CTFileSystem.enumTFObjectTypes, ByVal lObjectTypeID As Long) As CTFDocuments

		Try

			Dim sqmQuery As New SqlCommand

			'Selects the current version of document as defined by the object type and ticklers
			sqmQuery.CommandText = "sTF_GetRefereals"
			sqmQuery.CommandType = CommandType.StoredProcedure

			sqmQuery.Parameters.AddWithValue("OwnerID", lOwnerID)
			sqmQuery.Parameters.AddWithValue("ObjectType", CInt(eObjectType))
			' None of the three values is checked here. A combination that matches nothing simply
			' yields an empty collection.
			sqmQuery.Parameters.AddWithValue("ObjectTypeID", lObjectTypeID)

			RefersTo = GetTFiles(sqmQuery)

		Catch ex As Exception

			Throw New Exception("Failed to get current referenced documents." & vbNewLine & ex.ToString())

		End Try

	End Function

	''' <summary>
	''' Fetches documents for whichever of these identifiers the procedure uses. Any failure is
	''' thrown to the caller with its own context message.
	''' </summary>
	Friend Function CreateCollection(ByVal lTFDocumentID As Long, ByVal lTFItemID As Long, ByVal lOwnerID As Long, ByVal eObjectType As CTFileSystem.enumTFObjectTypes, ByVal lObjectTypeID As Long, ByVal eClassType As CTFileSystem.enumTFObjectClass) As CTFDocuments

		' Created outside the Try. It is returned only when every row maps without error;
		' otherwise the caller gets the wrapped exception instead.
		Dim clsTFInstance As New CTFDocuments(mclsTFileSystem)

		Try

			Dim cmdQuery As SqlCommand = New SqlCommand
      cmdQuery.CommandText = "sTF_FetchTFileFor"
      cmdQuery.CommandType = CommandType.StoredProcedure
      ' All six keys are sent on every call. A key the caller does not care about still goes as
      ' its Long or enum value, so 0 is sent as 0, not as NULL.
      cmdQuery.Parameters.AddWithValue("TFDocumentID", lTFDocumentID)
      cmdQuery.Parameters.AddWithValue("TFItemID", lTFItemID)
      cmdQuery.Parameters.AddWithValue("OwnerID", lOwnerID)
      cmdQuery.Parameters.AddWithValue("ObjectType", CInt(eObjectType))
      cmdQuery.Parameters.AddWithValue("ObjectTypeID", lObjectTypeID)
      cmdQuery.Parameters.AddWithValue("ClassType", eClassType)

      ' Using closes the reader even when a column lookup or cast throws, before the Catch wraps
      ' the error.
      Using rdrTFile As SqlDataReader = mclsAgencyDB.ExecuteReader(cmdQuery)

         ' An empty result skips all column lookups and returns the empty collection. Otherwise
         ' the first row is already current when the Do loop starts.
         If rdrTFile.Read() Then

            'recordset loop
            Dim lngTFDocumentID As Integer = rdrTFile.GetOrdinal("TFDocumentID")
            Dim lngFileName As Integer = rdrTFile.GetOrdinal("FileName")
            Dim lngDocDesc As Integer = rdrTFile.GetOrdinal("DocDesc")
            Dim lngExt As Integer = rdrTFile.GetOrdinal("Ext")
            Dim lngOwnerID As Integer = rdrTFile.GetOrdinal("OwnerID")
            Dim lngObjectType As Integer = rdrTFile.GetOrdinal("ObjectType")
            Dim lngObjectTypeID As Integer = rdrTFile.GetOrdinal("ObjectTypeID")
            Dim lngTFGroupID As Integer = rdrTFile.GetOrdinal("TFGroupID")
            Dim lngGroupName As Integer = rdrTFile.GetOrdinal("GroupName")
            Dim lngPurgeCycle As Integer = rdrTFile.GetOrdinal("PurgeCycle")
            Dim lngLockedBy_EmployeeID As Integer = rdrTFile.GetOrdinal("LockedBy_EmployeeID")
            Dim lngLastUpdatedDt As Integer = rdrTFile.GetOrdinal("LastUpdatedDt")
            Dim lngVersionCount As Integer = rdrTFile.GetOrdinal("VersionCount")
            Dim lngTFItemID As Integer = rdrTFile.GetOrdinal("TFItemID")
            Dim lngTFFolderID As Integer = rdrTFile.GetOrdinal("TFFolderID")
            Dim lngFolderDt As Integer = rdrTFile.GetOrdinal("FolderDt")
            Dim lngFiledDt As Integer = rdrTFile.GetOrdinal("FiledDt")
            Dim lngEmployeeID As Integer = rdrTFile.GetOrdinal("EmployeeID")
            Dim lngTFileIndex As Integer = rdrTFile.GetOrdinal("TFileIndex")
            Dim lngClosedDt As Integer = rdrTFile.GetOrdinal("ClosedDt")
            Dim lngTFMediaID As Integer = rdrTFile.GetOrdinal("TFMediaID")
            Dim lngMediaName As Integer = rdrTFile.GetOrdinal("MediaName")
            Dim lngPath As Integer = rdrTFile.GetOrdinal("Path")
            Dim lngCurr_TFItemID As Integer = rdrTFile.GetOrdinal("Curr_TFItemID")
            Dim lngVersionRefID As Integer = rdrTFile.GetOrdinal("VersionRefID")
            Dim lngPrevious_TFItemID As Integer = rdrTFile.GetOrdinal("Previous_TFItemID")
            Dim lngFileSize As Integer = rdrTFile.GetOrdinal("FileSize")

            ' Do...Loop While handles the row already read before calling Read again, so the first
            ' row is not skipped.
            Do

               'Add a new member to the collection
               Dim clsTFDocument As CTFDocument = New CTFDocument(mclsTFileSystem)

               ' A column is copied only when it is not NULL; for a NULL column the CTFDocument
               ' keeps its own default. The typed getters throw InvalidCastException unless the
               ' SQL type matches: int for GetInt32, tinyint for GetByte, smallint for GetInt16.
               If Not (rdrTFile.IsDBNull(lngTFDocumentID)) Then clsTFDocument.TFDocumentID = rdrTFile.GetInt32(lngTFDocumentID)
               If Not (rdrTFile.IsDBNull(lngFileName)) Then clsTFDocument.Filename = rdrTFile.GetString(lngFileName)
               If Not (rdrTFile.IsDBNull(lngDocDesc)) Then clsTFDocument.DocDesc = rdrTFile.GetString(lngDocDesc)
               If Not (rdrTFile.IsDBNull(lngExt)) Then clsTFDocument.Ext = rdrTFile.GetString(lngExt)
               If Not (rdrTFile.IsDBNull(lngOwnerID)) Then clsTFDocument.OwnerID = rdrTFile.GetInt32(lngOwnerID)
               ' ObjectType has to come back as a tinyint, so only values 0 to 255 can be mapped.
               If Not (rdrTFile.IsDBNull(lngObjectType)) Then clsTFDocument.ObjectType = rdrTFile.GetByte(lngObjectType)
               If Not (rdrTFile.IsDBNull(lngObjectTypeID)) Then clsTFDocument.ObjectTypeID = rdrTFile.GetInt32(lngObjectTypeID)
               If Not (rdrTFile.IsDBNull(lngTFGroupID)) Then clsTFDocument.TFGroupID = rdrTFile.GetInt32(lngTFGroupID)
               If Not (rdrTFile.IsDBNull(lngGroupName)) Then clsTFDocument.GroupName = rdrTFile.GetString(lngGroupName)
               If Not (rdrTFile.IsDBNull(lngPurgeCycle)) Then clsTFDocument.PurgeCycle = rdrTFile.GetByte(lngPurgeCycle)
               ' LockedBy here, and EmployeeID further down, are read as smallint, unlike the int
               ' IDs around them.
               If Not (rdrTFile.IsDBNull(lngLockedBy_EmployeeID)) Then clsTFDocument.LockedBy = rdrTFile.GetInt16(lngLockedBy_EmployeeID)
               If Not (rdrTFile.IsDBNull(lngLastUpdatedDt)) Then clsTFDocument.LastUpdated = rdrTFile.GetDateTime(lngLastUpdatedDt)
               If Not (rdrTFile.IsDBNull(lngVersionCount)) Then clsTFDocument.VersionCount = rdrTFile.GetInt32(lngVersionCount)
               If Not (rdrTFile.IsDBNull(lngTFItemID)) Then clsTFDocument.TFItemID = rdrTFile.GetInt32(lngTFItemID)
               If Not (rdrTFile.IsDBNull(lngFolderDt)) Then clsTFDocument.FolderDate = rdrTFile.GetDateTime(lngFolderDt)
               If Not (rdrTFile.IsDBNull(lngFiledDt)) Then clsTFDocument.Filed = rdrTFile.GetDateTime(lngFiledDt)
               If Not (rdrTFile.IsDBNull(lngEmployeeID)) Then clsTFDocument.EmployeeID = rdrTFile.GetInt16(lngEmployeeID)
               ' The TFileIndex column feeds the TFIndexID property; the column and property names
               ' differ.
               If Not (rdrTFile.IsDBNull(lngTFileIndex)) Then clsTFDocument.TFIndexID = rdrTFile.GetInt32(lngTFileIndex)
               ' Unlike GetTFiles, this mapping reads no TFCategoryID, so that column is neither
               ' required nor set here.
               If Not (rdrTFile.IsDBNull(lngVersionRefID)) Then clsTFDocument.VersionRefID = rdrTFile.GetInt32(lngVersionRefID)

               clsTFInstance.Add(clsTFDocument, "")

            Loop While rdrTFile.Read()

         End If

      End Using

		Catch ex As Exception

			Throw New Exception("Failed to create document collection." & vbNewLine & ex.ToString())

		End Try

		Return clsTFInstance

	End Function

	''' <summary>
	''' Shared reader for every public search. It runs the command the caller built, maps each row
	''' the same way CreateCollection does, and returns a collection, which is empty when no rows
	''' come back.
	''' </summary>
	Private Function GetTFiles(ByVal cmQuery As System.Data.SqlClient.SqlCommand) As CTFDocuments

		Dim clsTFInstance As New CTFDocuments(mclsTFileSystem)

		Try

			Using rsTfile As SqlDataReader = mclsAgencyDB.ExecuteReader(cmQuery)

				If rsTfile.Read() Then

					'recordset loop
					Dim lngTFDocumentID As Integer = rsTfile.GetOrdinal("TFDocumentID")
					Dim lngFileName As Integer = rsTfile.GetOrdinal("FileName")
					Dim lngDocDesc As Integer = rsTfile.GetOrdinal("DocDesc")
					Dim lngExt As Integer = rsTfile.GetOrdinal("Ext")
					Dim lngOwnerID As Integer = rsTfile.GetOrdinal("OwnerID")
					Dim lngObjectType As Integer = rsTfile.GetOrdinal("ObjectType")
					Dim lngObjectTypeID As Integer = rsTfile.GetOrdinal("ObjectTypeID")
					Dim lngTFGroupID As Integer = rsTfile.GetOrdinal("TFGroupID")
					Dim lngGroupName As Integer = rsTfile.GetOrdinal("GroupName")
					Dim lngPurgeCycle As Integer = rsTfile.GetOrdinal("PurgeCycle")
					Dim lngLockedBy_EmployeeID As Integer = rsTfile.GetOrdinal("LockedBy_EmployeeID")
					Dim lngLastUpdatedDt As Integer = rsTfile.GetOrdinal("LastUpdatedDt")
					Dim lngVersionCount As Integer = rsTfile.GetOrdinal("VersionCount")
					Dim lngTFItemID As Integer = rsTfile.GetOrdinal("TFItemID")
					Dim lngTFFolderID As Integer = rsTfile.GetOrdinal("TFFolderID")
					Dim lngFolderDt As Integer = rsTfile.GetOrdinal("FolderDt")
					Dim lngFiledDt As Integer = rsTfile.GetOrdinal("FiledDt")
					Dim lngEmployeeID As Integer = rsTfile.GetOrdinal("EmployeeID")
					Dim lngTFileIndex As Integer = rsTfile.GetOrdinal("TFileIndex")
					Dim lngClosedDt As Integer = rsTfile.GetOrdinal("ClosedDt")
					Dim lngTFMediaID As Integer = rsTfile.GetOrdinal("TFMediaID")
					Dim lngMediaName As Integer = rsTfile.GetOrdinal("MediaName")
					Dim lngPath As Integer = rsTfile.GetOrdinal("Path")
					Dim lngCurr_TFItemID As Integer = rsTfile.GetOrdinal("Curr_TFItemID")
					Dim lngVersionRefID As Integer = rsTfile.GetOrdinal("VersionRefID")
					Dim lngPrevious_TFItemID As Integer = rsTfile.GetOrdinal("Previous_TFItemID")
					Dim lngFileSize As Integer = rsTfile.GetOrdinal("FileSize")
					' This lookup makes TFCategoryID mandatory. Every procedure behind the public
					' searches must return it, or GetOrdinal throws before any row is mapped.
					Dim lngTFCatID As Integer = rsTfile.GetOrdinal("TFCategoryID")

					Do

						'Add a new member to the collection
						Dim clsTFDocument As CTFDocument = New CTFDocument(mclsTFileSystem)

						If Not (rsTfile.IsDBNull(lngTFDocumentID)) Then clsTFDocument.TFDocumentID = rsTfile.GetInt32(lngTFDocumentID)
						If Not (rsTfile.IsDBNull(lngFileName)) Then clsTFDocument.Filename = rsTfile.GetString(lngFileName)
						If Not (rsTfile.IsDBNull(lngDocDesc)) Then clsTFDocument.DocDesc = rsTfile.GetString(lngDocDesc)
						If Not (rsTfile.IsDBNull(lngExt)) Then clsTFDocument.Ext = rsTfile.GetString(lngExt)
						If Not (rsTfile.IsDBNull(lngOwnerID)) Then clsTFDocument.OwnerID = rsTfile.GetInt32(lngOwnerID)
						If Not (rsTfile.IsDBNull(lngObjectType)) Then clsTFDocument.ObjectType = rsTfile.GetByte(lngObjectType)
						If Not (rsTfile.IsDBNull(lngObjectTypeID)) Then clsTFDocument.ObjectTypeID = rsTfile.GetInt32(lngObjectTypeID)
						If Not (rsTfile.IsDBNull(lngTFGroupID)) Then clsTFDocument.TFGroupID = rsTfile.GetInt32(lngTFGroupID)
						If Not (rsTfile.IsDBNull(lngGroupName)) Then clsTFDocument.GroupName = rsTfile.GetString(lngGroupName)
						If Not (rsTfile.IsDBNull(lngPurgeCycle)) Then clsTFDocument.PurgeCycle = rsTfile.GetByte(lngPurgeCycle)
						If Not (rsTfile.IsDBNull(lngLockedBy_EmployeeID)) Then clsTFDocument.LockedBy = rsTfile.GetInt16(lngLockedBy_EmployeeID)
						If Not (rsTfile.IsDBNull(lngLastUpdatedDt)) Then clsTFDocument.LastUpdated = rsTfile.GetDateTime(lngLastUpdatedDt)
						If Not (rsTfile.IsDBNull(lngVersionCount)) Then clsTFDocument.VersionCount = rsTfile.GetInt32(lngVersionCount)
						If Not (rsTfile.IsDBNull(lngTFItemID)) Then clsTFDocument.TFItemID = rsTfile.GetInt32(lngTFItemID)
						If Not (rsTfile.IsDBNull(lngFolderDt)) Then clsTFDocument.FolderDate = rsTfile.GetDateTime(lngFolderDt)
						If Not (rsTfile.IsDBNull(lngFiledDt)) Then clsTFDocument.Filed = rsTfile.GetDateTime(lngFiledDt)
						If Not (rsTfile.IsDBNull(lngEmployeeID)) Then clsTFDocument.EmployeeID = rsTfile.GetInt16(lngEmployeeID)
						If Not (rsTfile.IsDBNull(lngTFileIndex)) Then clsTFDocument.TFIndexID = rsTfile.GetInt32(lngTFileIndex)
						' Category is the one field this mapping copies that CreateCollection does
						' not.
						If Not (rsTfile.IsDBNull(lngTFCatID)) Then clsTFDocument.TFCategoryID = rsTfile.GetInt32(lngTFCatID)
						If Not (rsTfile.IsDBNull(lngVersionRefID)) Then clsTFDocument.VersionRefID = rsTfile.GetInt32(lngVersionRefID)

						clsTFInstance.Add(clsTFDocument, "")

					Loop While rsTfile.Read()

				End If

			End Using

		Catch ex As Exception
			' Passes the error up; each public caller then wraps it with its own context message.
			Throw ex
		End Try

		Return clsTFInstance

	End Function

End Class
