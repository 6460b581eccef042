Imports System.Data.SqlClient
Imports log4net
Imports BelnoBex.CSISDBArchive

''' <summary>
''' One dated folder of one purge cycle. New documents go either straight into the folder's archive
''' file or into the media directory. CloseFolder later moves the media-directory ones into the
''' archive. The database record is written through stored procedures in every case.
''' </summary>
Public Class CTFFolder

    Private Const CLASS_NAME As String = "CTFFolder"
    Private mclsAgency As CAgency       'Current agency
    Private msFolderPath As String      'Path to the Current Folder
    Private msArchiveFile As String     'Path to the Archive File
    Private msMediaName As String       'Path to the Media
    Private mbValid As Boolean          'This file is valid and in the system
    Private mbFolderOpened As Boolean    'This flag notes whether or not this folder has been closed.
    Private msBRADATECName As String
    Private mclsBRADATEC As BelnoBex.CSISDBArchive

    Private mdtFolderDate As Date       'Represents the date this object represents
    Private mePurgeCycle As CTFileSystem.enumTFPurgeCycles

    Public Sub New(ByVal clsAgency As CAgency, ePurgeCycle As CTFileSystem.enumTFPurgeCycles, dtFolder As Date)
        ' Every database and file operation goes through the agency, so it is required up front.
        If clsAgency Is Nothing Then Throw New Exception("CTFFolder.New() : clsAgency must be set to a valid agency.")
        mclsAgency = clsAgency
        mePurgeCycle = ePurgeCycle
        mdtFolderDate = dtFolder

    End Sub

    Public Property BRADATECName() As String
        Get
            If msBRADATECName = "" Then
                ' The default name is the folder date as yyyyMMdd plus ".TFL". Once computed, it
                ' is kept.
                msBRADATECName = mdtFolderDate.ToString("yyyyMMdd") & ".TFL"
            End If
            Return msBRADATECName
        End Get
        Set(ByVal value As String)

            ' The name can only change before ArchivePath opens an archive. After that,
            ' assignments are ignored until Invalidate clears the archive reference.
            If mclsBRADATEC Is Nothing Then
                msBRADATECName = value
            End If
        End Set
    End Property

    Public Property ArchivePath() As String
        Get
            Return msArchiveFile
        End Get
        Set(ByVal value As String)
            msArchiveFile = value

            If Not System.IO.Directory.Exists(msArchiveFile) Then
                System.IO.Directory.CreateDirectory(msArchiveFile)
            End If
            ' The previous archive is released before the new path is opened, so one object never
            ' holds two archives.
            If mclsBRADATEC IsNot Nothing Then
                mclsBRADATEC = Nothing

            End If

            ' The path is a plain concatenation, so ArchivePath must end with a directory
            ' separator. Otherwise the archive file is created beside the directory rather than
            ' inside it.
            If Not System.IO.File.Exists(msArchiveFile & BRADATECName) Then
                mclsBRADATEC = CreateArchive(msArchiveFile & BRADATECName, 0)
            Else
                mclsBRADATEC = OpenArchive(msArchiveFile & BRADATECName)
            End If
        End Set
    End Property
    Public Property FolderPath() As String
        Get
            Return msFolderPath
        End Get
        Set(ByVal value As String)
            msFolderPath = value


        End Set
    End Property

    Public ReadOnly Property PurgeCycle() As CTFileSystem.enumTFPurgeCycles
        Get
            Return mePurgeCycle
        End Get
    End Property

    Public ReadOnly Property Valid() As Boolean
        Get
            Return mbValid
        End Get
    End Property
    Public Property Opened() As Boolean
        Get
            Return mbFolderOpened
        End Get
        Set(ByVal value As Boolean)
            mbFolderOpened = value
        End Set
    End Property
    Public Property MediaName() As String
        Get
            Return msMediaName
        End Get
        Set(ByVal value As String)
            msMediaName = value
        End Set
    End Property
    Public ReadOnly Property FolderDate() As Date
        Get
            Return mdtFolderDate
        End Get

    End Property

    ''' <summary>
    ''' After this, the agency and paths are empty, so any database or file call fails. BRADATECName
    ''' can be set again because the archive reference is cleared.
    ''' </summary>
    Public Sub Invalidate()
        mbValid = False
        mclsAgency = Nothing
        msFolderPath = ""
        msArchiveFile = ""
        If mclsBRADATEC IsNot Nothing Then
            mclsBRADATEC = Nothing
        End If
    End Sub

    ''' <param name="clsTFDoc">T-File document to add</param>
    ''' <param name="bImmediate">True = check into BRADATEC immediately. False = store in Media Directory</param>
    Public Function Add(clsTFDoc As CTFDocument, bImmediate As Boolean) As Boolean
        ' Opened starts False, so the caller must set it before adding documents.
        If Opened = False Then Throw New Exception("CTFFolder.Add: Unable to add a document to a closed folder (" & FolderDate & ")")

        Dim nID As Integer
        Dim clsFile As CServerFile

        Try
            ' The same Filed time is used for the archive CreateTime and for the database record.
            If clsTFDoc.Filed = Nothing Then clsTFDoc.Filed = Date.Now

            ' An immediate add stores the contents in the archive first, so its index can go into
            ' the database record. Otherwise the index is sent as NULL, and the contents are
            ' written to the media directory after the insert.
            If bImmediate = True Then
                ' Adds the file to the stream and returns its index
                '  The returned index is the load time index of the file
                ' within its BRADATEC file.  Will only equal the current index if
                '   this file was loaded via the CSISDBArchice.Add() method
                '   Add a new ID if this is an immediate add. Otherwise skip
                '   and set in the moveto
                Dim sDoc As New BelnoBex.CSISDBDocument
                With sDoc
                    .FileName = clsTFDoc.Filename
                    .BusinessID = clsTFDoc.OwnerID & ":" & clsTFDoc.ObjectTypeID
                    .CreateTime = clsTFDoc.Filed
                    .DocumentType = CType(clsTFDoc.ObjectType, Byte)
                    .Contents = clsTFDoc.Contents

                End With

                nID = mclsBRADATEC.AddDocument(sDoc)
                ' An index of zero or less is the archive's failure result.
                If nID <= 0 Then Throw New Exception("Unable to add file to the BRADATEC Archive:" & vbCrLf & "Filename: " & clsTFDoc.Filename)

                clsTFDoc.TFIndexID = nID
            End If


            ' Without an explicit updater, the filing employee is recorded.
            If clsTFDoc.LastUpdatedBy = Nothing Then clsTFDoc.LastUpdatedBy = clsTFDoc.EmployeeID

            Dim sSQL As String
            Dim sData As String

            sData = clsTFDoc.LastPrintedDate.ToString

            ' An unset date, 1/1/1900 or any date in 1899 is sent as NULL. Only other dates are
            ' quoted as a literal.
            If clsTFDoc.LastPrintedDate = Nothing Then
                sData = "NULL"
            ElseIf clsTFDoc.LastPrintedDate = "1/1/1900" Then
                sData = "NULL"
            ElseIf clsTFDoc.LastPrintedDate.Year <> 1899 Then
                sData = "'" & sData & "'"
            Else
                sData = "NULL"
            End If

            sSQL = "exec sTF_AddTFDocument '" & Replace(clsTFDoc.Filename, "'", "''") & "', " _
                        & "'" & Replace(clsTFDoc.DocDesc, "'", "''") & "', " _
                        & "'" & Replace(clsTFDoc.Ext, "'", "''") & "', " _
                        & IIf(clsTFDoc.TFGroupID = Nothing, "NULL", CStr(clsTFDoc.TFGroupID)) & ", " _
                        & clsTFDoc.OwnerID & ", " _
                        & CInt(clsTFDoc.ObjectType) & ", " _
                        & IIf(clsTFDoc.ObjectTypeID = Nothing, "NULL", CStr(clsTFDoc.ObjectTypeID)) & ", " _
                        & IIf(clsTFDoc.VersionRefID = Nothing, "NULL", CStr(clsTFDoc.VersionRefID)) & ", " _
                        & clsTFDoc.EmployeeID & ", " _
                        & "'" & clsTFDoc.FolderDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " _
                        & Val(clsTFDoc.PurgeCycle) & "," _
                        & IIf(bImmediate, CStr(nID), "NULL") & ", " _
                        & clsTFDoc.Contents.Length & ", '" _
                        & clsTFDoc.Filed & "', " _
                        & sData & ", " _
                        & clsTFDoc.TFCategoryID & ", " _
                        & clsTFDoc.LastUpdatedBy

            Try

                Using drTFItem As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
                    With drTFItem
                        ' With no row or a NULL TFItemID, TFItemID and TFDocumentID keep their
                        ' previous values.
                        If .Read Then
                            If drTFItem.IsDBNull(.GetOrdinal("TFItemID")) = False Then
                                clsTFDoc.TFItemID = drTFItem.GetInt32(.GetOrdinal("TFItemID"))
                                clsTFDoc.TFDocumentID = drTFItem.GetInt32(.GetOrdinal("TFDocumentID"))
                            End If

                        End If
                    End With
                End Using
            Catch exAdd As System.Exception
                Throw New Exception("Unable to insert T-File record into database: Add Failed - DB OPeration unsuccessfull", exAdd)
            End Try

            If bImmediate = False Then
                'Here there is only an item added with the document information
                clsFile = New CServerFile(mclsAgency)

                ' The media file is named by TFItemID alone, with no separator or extension. For
                ' example, "M:\Media\" with item 1234 gives "M:\Media\1234". FolderPath must end
                ' with a separator. GetContents and Delete build the same path. This write must
                ' follow the insert because TFItemID comes from the stored procedure.
                If clsFile.SaveFile(FolderPath & clsTFDoc.TFItemID, clsTFDoc.Contents, False, "") = False Then
                    Throw New Exception("CTFFolder.Add: Unable to write file to BRADATEC Folder path:" & vbCrLf & "Path: " & Me.FolderPath & vbCrLf & "File: " & clsTFDoc.Filename & " [" & clsTFDoc.TFItemID & "]")
                End If
            End If

        Catch exAdd As System.Exception
            ' The wrapped exception's own InnerException is passed on, so for a database failure
            ' the SQL error is carried through.
            Throw New Exception("CTFFolder.Add: Unable to add the document to the T-Filing system:" & vbCrLf & exAdd.Message, exAdd.InnerException)

        End Try

        Return True
    End Function
    ''' <summary>
    ''' A positive lFileIndex reads from the archive. Zero reads the media file named by lTFItemID,
    ''' which needs an open folder.
    ''' </summary>
    Public Function GetContents(ByVal lTFItemID As Integer, Optional ByVal lFileIndex As Integer = 0) As Byte()
        Dim bData() As Byte = Nothing

        Try

            'If not lFile Index then loading this form is open path and lNewFileIndex = item id
            If lFileIndex > 0 Then
                Dim nID As Integer = Val(lFileIndex)

                Dim clsDoc As BelnoBex.CSISDBDocument = mclsBRADATEC.GetDocument(nID)

                If clsDoc Is Nothing Then Throw New Exception("Index " & nID.ToString & " does not exist in TFile " & System.IO.Path.GetFileName(mclsBRADATEC.ArchivePath))
                bData = clsDoc.Contents

            Else
                ' This is an open folder - so the document is a 1to1 match to an item record (will be pulling from directory rather than BRADATEC)  Index = Item + 60,000,000 (arbitrary starting index)

                'OK, this is an open folder - need to check from the Media drive. SO load the document 1 - 1 with the tfitem record
                ' No file index for open folder docs
                If Opened = False Then Throw New Exception("This folder is closed - unable to access file in Open Directory")

                Dim clsFile As New CServerFile(mclsAgency)
                Dim sFile As String


                sFile = FolderPath & lTFItemID

                bData = clsFile.ReadFile(sFile)

            End If

            Return bData

        Catch exIdx As System.Exception
            Throw New Exception("CTFFolder.Item: Unable to locate/retrieve file:" & vbCrLf & "BRADATEC Folder: " & FolderDate.ToString & vbCrLf & "BRADATEC Index: " & lFileIndex & vbCrLf & "BRADATEC DocumentID: " & lTFItemID & vbCrLf & exIdx.Message)

        End Try

    End Function

    Public Function DocumentList(Optional ByVal bIncludeVersions As Boolean = False) As CTFDocuments

        Dim clsList As New CTFDocuments(mclsAgency.TFileSystem)
        Dim clsTFDoc As CTFDocument

        ' The purge cycle goes as its integer value and the date as MM/dd/yyyy. Versions are
        ' included when the last argument is 1.
        Dim sSQL As String = "exec sTF_FolderDocuments " & PurgeCycle & ",'" & FolderDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & IIf(bIncludeVersions, "1", "0")
        Try

            Using drDocs As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
                With drDocs

                    While .Read
                        clsTFDoc = New CTFDocument

                        clsTFDoc.TFDocumentID = drDocs.GetInt32(.GetOrdinal("TFDocumentID"))
                        clsTFDoc.Filename = drDocs.GetString(.GetOrdinal("FileName"))
                        clsTFDoc.DocDesc = drDocs.GetString(.GetOrdinal("DocDesc"))

                        clsTFDoc.TFGroupID = drDocs.GetInt32(.GetOrdinal("TFGroupID"))
                        clsTFDoc.GroupName = drDocs.GetString(.GetOrdinal("GroupName"))
                        clsTFDoc.OwnerID = drDocs.GetInt32(.GetOrdinal("OwnerID"))
                        clsTFDoc.ObjectType = drDocs.GetByte(.GetOrdinal("ObjectType"))
                        clsTFDoc.ObjectTypeID = drDocs.GetInt32(.GetOrdinal("ObjectTypeID"))
                        ' Only LockedBy tolerates NULL. A NULL in any other column throws, and the
                        ' caller gets only the generic message below.
                        If .IsDBNull(.GetOrdinal("LockedBy_EmployeeID")) = False Then clsTFDoc.LockedBy = drDocs.GetInt16(.GetOrdinal("LockedBy_EmployeeID"))
                        clsTFDoc.LastUpdated = drDocs.GetDateTime(.GetOrdinal("LastUpdatedDt"))
                        clsTFDoc.VersionCount = drDocs.GetInt32(.GetOrdinal("VersionCount"))
                        clsTFDoc.TFItemID = drDocs.GetInt32(.GetOrdinal("TFItemID"))
                        clsTFDoc.FolderDate = drDocs.GetDateTime(.GetOrdinal("FolderDt"))
                        clsTFDoc.Filed = drDocs.GetDateTime(.GetOrdinal("FiledDt"))
                        clsTFDoc.PurgeCycle = drDocs.GetByte(.GetOrdinal("PurgeCycle"))
                        clsTFDoc.EmployeeID = drDocs.GetInt16(.GetOrdinal("EmployeeID"))
                        ' CloseFolder treats an index of 0 as a document still in the media
                        ' directory.
                        clsTFDoc.TFIndexID = drDocs.GetInt32(.GetOrdinal("TFileIndex"))

                        clsList.Add(clsTFDoc, "")
                    End While


                End With
            End Using

        Catch exDocs As System.Exception
            Throw New Exception("Failed to get T-File document list")

        End Try

        Return clsList
    End Function

    ''' <summary>
    ''' Locks the document and stores the new contents in the archive. It then adds a version row,
    ''' renames the parent document and unlocks. The return value is the new version's TFItemID, or
    ''' 0 if no row came back.
    ''' </summary>
    Public Function Update(ByVal clsTFDoc As CTFDocument) As Integer

        If Opened = False Then Throw New Exception("CTFFolder.Update: Unable to add a document to a closed folder (" & FolderDate & ")")
        Dim nTFItemID As Integer
        Dim bLocked As Boolean = False
        Try
            Dim sSQL As String
            Dim dbID As Integer
            Dim sDoc As BelnoBex.CSISDBDocument

            If mclsAgency.TFileSystem.LockFile(clsTFDoc.TFDocumentID, clsTFDoc.EmployeeID) = False Then
                Throw New Exception("Unable to obtain a lock for BRADATEC: " & clsTFDoc.Filename)
            End If
            bLocked = True


            sDoc = New BelnoBex.CSISDBDocument
            With sDoc
                .FileName = clsTFDoc.Filename
                .BusinessID = clsTFDoc.OwnerID & ":" & clsTFDoc.ObjectTypeID
                ' A version takes the current time, not the document's Filed time.
                .CreateTime = Now()
                .DocumentType = CType(clsTFDoc.ObjectType, Byte)
                .Contents = clsTFDoc.Contents
            End With

            dbID = mclsBRADATEC.AddDocument(sDoc)
            clsTFDoc.TFIndexID = dbID


            If dbID <= 0 Then Throw New Exception("Unable to add file to the BRADATEC Archive:" & vbCrLf & "Filename: " & clsTFDoc.Filename)

            Dim sData As String

            sData = clsTFDoc.LastPrintedDate.ToString

            If clsTFDoc.LastPrintedDate = Nothing Then
                sData = "NULL"
            ElseIf clsTFDoc.LastPrintedDate = "1/1/1900" Then
                sData = "NULL"
            ElseIf clsTFDoc.LastPrintedDate.Year <> 1899 Then
                sData = "'" & sData & "'"
            Else
                sData = "NULL"
            End If
            sSQL = String.Format("exec sTF_AddTFVersion {0}, '{1}', {2}, {3}, {4}, {5}, {6}, {7}", _
                              clsTFDoc.TFDocumentID.ToString, _
                              mdtFolderDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), _
                              CInt(clsTFDoc.PurgeCycle).ToString, _
                              clsTFDoc.EmployeeID.ToString, _
                              clsTFDoc.TFIndexID.ToString, _
                              clsTFDoc.VersionRefID.ToString, _
                              clsTFDoc.Contents.Length, _
                              sData)

            Using drTFItem As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
                With drTFItem
                    If .Read Then
                        If drTFItem.IsDBNull(.GetOrdinal("TFItemID")) = False Then nTFItemID = drTFItem.GetInt32(.GetOrdinal("TFItemID"))

                    End If
                End With
            End Using

            clsTFDoc.TFItemID = nTFItemID

            ' -----  This updates the parent T-File.Document Record
            sSQL = String.Format("EXEC sTF_ModifyTFDocument {0}, '{1}', {2}", clsTFDoc.TFDocumentID.ToString, clsTFDoc.Filename.Replace("'", "''"), clsTFDoc.EmployeeID.ToString, clsTFDoc.Ext)
            mclsAgency.DatabaseProxy.ExecuteReader(sSQL).Close()

        Catch exAdd As System.Exception
            Throw New Exception("CTFFolder.Update: Unable to add the document to the T-Filing system:" & vbCrLf & exAdd.Message)

        Finally
            'Update to the updated version
            If bLocked Then mclsAgency.TFileSystem.UnlockFile(clsTFDoc.TFDocumentID)
        End Try

        Return nTFItemID
    End Function

    ''' <summary>
    ''' Opened must stay True until the loop ends, because GetContents with no file index reads from
    ''' the media directory and throws on a closed folder. If any step fails, this returns False and
    ''' the folder stays open. Documents already moved keep their new index, so a second run skips
    ''' them.
    ''' </summary>
    Public Function CloseFolder() As Boolean

        Try


            'When closing a folder we need to MOVE everything. We want to work ourselves out of a job

            Dim clsDocList As CTFDocuments = DocumentList(True)

            For Each oEntry As DictionaryEntry In clsDocList
                Dim clsTFDoc As CTFDocument = CType(oEntry.Value, CTFDocument)
                'First, if an immediate flag set then we moved everything immediately upon loading. 
                'If it wasn't moved immediately then we moved everything into the Media Directory.
                If clsTFDoc.TFIndexID = Nothing Then
                    'The file was not moved immediately, therefore is in the media directory

                    ' Adds the file to the stream and returns its index
                    '  The returned index is the load time index of the file
                    ' within its BRADATEC file.  Will only equal the current index if
                    '   this file was loaded via the CSISDBArchice.Add() method
                    '   Add a new ID if this is an immediate add. Otherwise skip
                    '   and set in the moveto
                    Dim sDoc As New BelnoBex.CSISDBDocument
                    With sDoc
                        .FileName = clsTFDoc.Filename
                        .BusinessID = clsTFDoc.OwnerID & ":" & clsTFDoc.ObjectTypeID
                        .CreateTime = Now()
                        .DocumentType = CType(clsTFDoc.ObjectType, Byte)
                        ' The contents are read with no file index, which takes the
                        ' media-directory branch of GetContents.
                        .Contents = GetContents(clsTFDoc.TFItemID)
                    End With

                    Dim nID As Integer = mclsBRADATEC.AddDocument(sDoc)
                    If nID <= 0 Then Throw New Exception("Unable to add file to the BRADATEC Archive:" & vbCrLf & "Filename: " & clsTFDoc.Filename)

                    clsTFDoc.TFIndexID = nID

                    ' This records the new archive index so the item no longer counts as being in
                    ' the media directory.
                    Dim sSQL As String = "exec dbo.sTF_UpdateTFItemIndex " & clsTFDoc.TFItemID & "," & clsTFDoc.TFIndexID

                    mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQL)

                End If
            Next

            ' The folder is marked closed in the database only after every document has an archive
            ' index.
            Dim sSQL2 As String = "exec dbo.sTF_CloseFolder " & CInt(PurgeCycle).ToString & ",'" & FolderDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQL2)


            Opened = False
            Return True

        Catch ex As System.Exception
            Return False

        End Try

    End Function

    Public Function Delete(clsFile As CTFDocument, bOnlyTFItem As Boolean) As Boolean
        Dim sCmd As New SqlCommand()
        Dim clsServerFile As CServerFile
        ' Deleting is only allowed while the folder is open, the same as adding.
        If Opened = False Then Throw New Exception("CTFFolder.Add: Unable to delete a document from a closed folder (" & FolderDate & ")")
        Dim sSQL As String

        Try

            With sCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sTF_DeleteTFDocument"

                .Parameters.AddWithValue("@TFDocumentID", clsFile.TFDocumentID)
                .Parameters.AddWithValue("@OnlyTFItem", bOnlyTFItem)
            End With

            Try
                ' The database row is removed before the media file. If the file delete fails, the
                ' row is already gone.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sCmd)

            Catch exAdd As System.Exception
                Throw New Exception("Unable to remove T-File record from database: Delete Failed - DB OPeration unsuccessfull", exAdd)
            End Try

            clsServerFile = New CServerFile(mclsAgency)

            sSQL = FolderPath & CStr(clsFile.TFItemID)
            If clsServerFile.DeleteFile(sSQL, True) = False Then Throw New Exception("CTFFolder.Delete: Unable to delete file from BRADATEC Folder path:" & vbCrLf & "Path: " & Me.FolderPath & vbCrLf & "File: " & sSQL)

        Catch exAdd As System.Exception
            Throw New Exception("CTFFolder.Delete: Unable to delete the document from the T-Filing system:", exAdd)
        End Try

        Return True
    End Function

    ''' <summary>
    '''  Moves a document from its current location into the specified Archive (BRADATEC)
    ''' </summary>
    ''' <param name="clsDocument">Document to be moved into the Archive</param>
    ''' <returns>Document reference number representing the physical database Index of the file.</returns>
    Public Function MoveToArchive(clsDocument As CTFDocument) As Long
        ' The copy is taken before Update because Update overwrites TFItemID with the new
        ' version's item. The copy keeps the old TFItemID, so Delete removes the old item record
        ' and its media file. The value returned is the TFItemID from Update.
        Dim clsServerFile As New CServerFile
        Dim lIndex As Integer = clsDocument.TFItemID  'The current item ID - need to remove this T-File record
        Dim clsToRemove As New CTFDocument(clsDocument)

        MoveToArchive = Update(clsDocument) 'This updates itself to the archive

        Call Delete(clsToRemove, bOnlyTFItem:=True)


    End Function
End Class
