Imports MelviVan

''' <summary>
''' Gives access to a database-indexed document store whose files live in dated folders, one set for
''' each purge cycle. Folder and document records come from stored procedures run through the
''' agency's DatabaseProxy. Folder caches open CTFFolder objects in a sorted list keyed by purge
''' cycle and date, and builds uncached ones with FetchFolder. GetContents links these steps: it
''' reads a document's folder date, item, index and purge cycle, gets that folder, and asks it for
''' the bytes. Initialize must run before OpenFolders, FolderIndex, Folder, CloseDay or GetContents,
''' because it creates the folder list; calling it again invalidates every cached folder.
''' </summary>
Public Class CTFileSystem
  Private Const CLASS_NAME As String = "CTFileSystem"
  ''' <summary>
  ''' Error log used by GetContents before it rethrows.
  ''' </summary>
  Private mclsLog As New CLog(Me.GetType, "ENTERPRISE")
  Private mclsAgency As CAgency
  ''' <summary>
  ''' Keys are "P", the numeric purge cycle, "K" and the folder date as MMddyyyy. The list sorts by
  ''' that string, so FolderIndex order groups by cycle (all P0 keys before P1), then by month, not
  ''' by year.
  ''' </summary>
  Private mclsOpenFolders As Collections.SortedList

  ''' <summary>
  ''' tfOCDoc shares value 3 with tfclassPolicy, so the two names compare equal.
  ''' </summary>
  Public Enum enumTFObjectClass
    tfclassVendor = 1
    tfclassClaim = 2
    tfclassPolicy = 3
    tfclassEmployee = 4
    tfclassClient = 5
    tfOCDoc = tfclassPolicy
  End Enum

  ''' <summary>
  ''' Numbers match the ObjectType byte read in GetTFDocument. The aliases below reuse them; for
  ''' example tfDiary and PolicyPartialAL3 are both 10, the same as tfrefPartialImageAL3.
  ''' </summary>
  Public Enum enumTFObjectTypes
    tfrefClient = 0
    tfrefVendor = 1
    tfrefClaim = 2
    tfrefPolicy = 3
    tfrefComparison = 4
    tfrefApplication = 5
    tfrefChangeRequest = 6
    tfrefAutoIDCard = 7
    tfrefEmployeeDocuments = 8
    tfrefFullImageAL3 = 9
    tfrefPartialImageAL3 = 10
    tfrefProfileDocument = 11
    tfrefPolicyDocument = 12
    tfrefClaimDocument = 13
    tfrefContact = 14
    tfrefIndividual = 15
    tfrefProspect = 16
    tfrefSubmission = 17
    tfrefMarketing = 18
    ' Names the policy engine and handlers use
    PolicyAl3 = tfrefFullImageAL3
    PolicyPartialAL3 = tfrefPartialImageAL3
    tfDiary = tfrefPartialImageAL3
    PolicyChangesText = tfrefComparison
    PolicyAppPDF = tfrefApplication
    ACORDappfrm = tfrefApplication
    IDCardsFileType = tfrefAutoIDCard
    tfPolicy = tfrefPolicy
    etfPolicy = tfrefPolicy
    etfClaim = tfrefClaim
    tfotClaimMng = tfrefClaim
    etfCertificate = tfrefClaim
    etfDocument = tfrefProfileDocument
  End Enum

  ''' <summary>
  ''' The numeric values (0 to 4) go into folder cache keys, into sTF_OpenFolder and are read back
  ''' from the PurgeCycle column, so inserting a member would renumber stored data. etfPCDefault is
  ''' 0 and tfpcNever is 2.
  ''' </summary>
  Public Enum enumTFPurgeCycles
    pcycleNormal
    pcyclePolicy
    pcyclePermanent
    pcycleLogs
    pcycleCache
    etfPCDefault = pcycleNormal
    tfpcNever = pcyclePermanent
  End Enum

  ''' <summary>
  ''' A missing agency is rejected at once; the folder list is not created here, only by Initialize.
  ''' </summary>
  Public Sub New(ByVal clsAgency As CAgency)
    If Not clsAgency Is Nothing Then
      mclsAgency = clsAgency
    Else
      Throw New Exception("CTFileSystem.New() - Agency reference not set!")
    End If

  End Sub

  ''' <summary>Returns the number of open folders in the workstation</summary>
  Public ReadOnly Property OpenFolders() As Long
    Get
      ' Needs Initialize to have run first.
      Return mclsOpenFolders.Count
    End Get
  End Property

  ''' <summary>Returns the media ID assigned to a folder location</summary>
  ''' <param name="sPath">Folder path to add to the database</param>
  ''' <remarks>If the folder does not exist, it is automatically added.</remarks>
  Public Function AddMedia(ByVal sPath As String, ByVal sName As String, Optional ByVal bDefault As Boolean = False) As Integer
    Dim iMediaID As Integer
    Dim sSQL As String
    Try
      sSQL = "exec sTF_AddMedia '" & Replace(sName, "'", "''") & "', " & _
             "'" & Replace(sPath, "'", "''") & "', " & IIf(bDefault, "1", "0")
      Using dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
        With dr
          If .Read Then
            If Not dr.IsDBNull(.GetOrdinal("TFMediaID")) Then
              iMediaID = dr.GetInt32(.GetOrdinal("TFMediaID"))
            End If
          End If
        End With
      End Using
    Catch x As Exception
      Throw New Exception("CTFileSystem.AddMedia: Unable to add media path to database:" & vbCrLf & _
                          "Media Name: " & sName & vbCrLf & _
                          "Path: " & sPath & vbCrLf & _
                          "Reason: " & x.Message)
    End Try
    Return iMediaID
  End Function

  ''' <summary>
  ''' Return an open folder based on the index order
  ''' </summary>
  Public Function FolderIndex(ByVal lIndex As Long) As CTFFolder
    ' lIndex is zero-based in key order; an index outside the list makes SortedList throw.
    FolderIndex = CType(mclsOpenFolders.GetByIndex(lIndex), CTFFolder)
  End Function


  Public Function Initialize() As Boolean
    ' ******************************************************************************
    ' Modification history:
    '
    '  Date      Reason
    '  08/28/01  Routine documented for first time
    ' ******************************************************************************

    Dim clsFolder As CTFFolder
    Dim dictEntry As DictionaryEntry
    Dim iterDictionary As IDictionaryEnumerator

    'If the lazy invalidation feature is to be used in the future
    'clear all workstation objects immediately and assign a new collection class to clear it
    If Not mclsOpenFolders Is Nothing Then
      iterDictionary = mclsOpenFolders.GetEnumerator
      While iterDictionary.MoveNext = True
        dictEntry = CType(iterDictionary.Current, DictionaryEntry)
        clsFolder = CType(dictEntry.Value, CTFFolder)
        clsFolder.Invalidate()
      End While
    End If
    mclsOpenFolders = New Collections.SortedList
    Return True

  End Function

  Public Function Folder(ByVal ePurgeCycle As enumTFPurgeCycles, ByVal dtFolder As Date) As CTFFolder
    ' ******************************************************************************
    '   Routine:   CFileSystem.Folder
    '
    'Returns:  One file
    '
    'Description:
    '   Find the specified day in the standard open folder collection mclsFolders.
    '   to open.  Fetch it from the server.
    '
    ' Modification history:
    '
    '  Date      Reason
    '  08/28/01  Buggy stuff with the contents routine - not event
    '            defined yet.
    ' ******************************************************************************

    Dim sFolderIndex As String

    ' For pcyclePolicy (value 1) the key starts "P1K", followed by the eight-digit date; the &
    ' operator uses the enum's numeric value.
    sFolderIndex = "P" & ePurgeCycle & "K" & dtFolder.ToString("MMddyyyy")

    If mclsOpenFolders.Contains(sFolderIndex) Then
      Return CType(mclsOpenFolders.Item(sFolderIndex), CTFFolder)
    Else
      Folder = FetchFolder(ePurgeCycle, dtFolder)
      ' Only open folders are cached; a closed folder is fetched from the database again on every
      ' request.
      If Folder.Opened Then
        mclsOpenFolders.Add(sFolderIndex, Folder)
      End If
    End If

  End Function

  Public Function CloseDay(ByVal ePurgeCycle As enumTFPurgeCycles, ByVal dtFolder As Date) As Boolean
    ' ******************************************************************************
    '   Routine:   CFileSystem.CloseDay
    '
    'Returns:   One file
    '
    'Description:
    '   Close requested day file
    '
    ' Modification history:
    '
    ' Date      Reason
    ' 07/17/01  Routine created
    ' ******************************************************************************
    Dim clsFolder As CTFFolder

    ' Goes through Folder, so a day not yet cached is fetched first. The key is rebuilt here in
    ' the same format and must stay in step with Folder.
    clsFolder = Folder(ePurgeCycle, dtFolder)
    If clsFolder.Opened Then
      CloseDay = clsFolder.CloseFolder
      If CloseDay Then
        mclsOpenFolders.Remove("P" & ePurgeCycle & "K" & dtFolder.ToString("MMddyyyy"))
      End If
    Else
      CloseDay = False
    End If

  End Function

  Private Function FetchFolder(ByVal ePurgeCycle As enumTFPurgeCycles, ByVal dtFolder As Date) As CTFFolder
    ' ******************************************************************************
    '   Routine:   CFileSystem.FetchFolder
    '
    'Returns:  Folder from the database
    '
    ' Modification history:
    '
    '  Date      Reason
    '  08/07/01  Routine created
    ' ******************************************************************************
    Dim sSQL As String
    Dim dr As SqlClient.SqlDataReader
    Dim sPath As String

    Try
      'Establish folder defaults
      FetchFolder = New CTFFolder(mclsAgency, ePurgeCycle, dtFolder)

      'Find the requested folder in the database
      sSQL = "exec sTF_OpenFolder " & Val(ePurgeCycle) & ",'" & dtFolder.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
      dr = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
      Using dr
        With dr
          ' When no row comes back, the defaults from the CTFFolder constructor are returned
          ' unchanged.
          If .Read Then
            If Not .IsDBNull(.GetOrdinal("MediaName")) Then
              FetchFolder.MediaName = .GetSqlString(.GetOrdinal("MediaName")).Value
            Else
              Throw New Exception("Unable to open folder - Media path not defined")
            End If

            If Not .IsDBNull(.GetOrdinal("Path")) Then
              sPath = .GetSqlString(.GetOrdinal("Path")).Value
            Else
              Throw New Exception("Archive path not defined for existing Folder!")
            End If

            ' Adds a trailing backslash so the subfolders below join cleanly.
            If Right(sPath, 1) <> "\" Then
              sPath = sPath & "\"
            End If

            ' For example, a Path of D:\Arch with pcycleNormal gives D:\Arch\DAILY\, then a
            ' four-digit year folder and a MMdd folder.
            Select Case ePurgeCycle
              Case enumTFPurgeCycles.pcycleCache : sPath = sPath & "CACHE\"
              Case enumTFPurgeCycles.pcycleLogs : sPath = sPath & "LOGS\"
              Case enumTFPurgeCycles.pcycleNormal : sPath = sPath & "DAILY\"
              Case enumTFPurgeCycles.pcyclePermanent : sPath = sPath & "PERM\"
              Case enumTFPurgeCycles.pcyclePolicy : sPath = sPath & "POL\"
            End Select

            FetchFolder.ArchivePath = sPath & _
                                      dtFolder.ToString("yyyy") & "\" & _
                                      dtFolder.ToString("MMdd") & "\"

            'Find out if the folder has been closed or not
            If .IsDBNull(.GetOrdinal("ClosedDt")) Then
              FetchFolder.Opened = True
              FetchFolder.FolderPath = "TFILE\" & dtFolder.ToString("yyyyMMdd") & "\"
            Else
              FetchFolder.Opened = False
              FetchFolder.FolderPath = ""
            End If
          End If
        End With
      End Using
    Catch x As Exception
      Throw New Exception("CTFileSystem.FetchFolder: Unable to assign open folder '" & dtFolder.ToString("MM/dd/yyyy") & "'" & vbCrLf & x.ToString)
    End Try
  End Function

  ''' <summary>
  ''' lItemID goes in the first procedure argument (a TFItemID) by default, or in the second (a
  ''' TFDocumentID) when bVersionID is True; the error message labels it the same way.
  ''' </summary>
  Public Function GetTFDocument(ByVal lItemID As Integer, Optional ByVal bVersionID As Boolean = False) As CTFDocument
    Dim sSQL As String

    'Get most current TFile ID
    Try
      If Not bVersionID Then
        sSQL = "exec sTF_FetchTFileFor " & lItemID & ",NULL," & _
                                           "NULL,NULL,NULL,NULL"

      Else
        sSQL = "exec sTF_FetchTFileFor NULL," & lItemID & ",NULL,NULL,NULL,NULL"
      End If
      GetTFDocument = New CTFDocument(Me)

      Using dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
        With dr
          If .Read Then
            GetTFDocument.TFDocumentID = .GetInt32(.GetOrdinal("TFDocumentID"))
            GetTFDocument.Filename = .GetString(.GetOrdinal("FileName"))
            GetTFDocument.Ext = .GetString(.GetOrdinal("Ext"))
            GetTFDocument.DocDesc = .GetString(.GetOrdinal("DocDesc"))

            GetTFDocument.TFGroupID = .GetInt32(.GetOrdinal("TFGroupID"))
            GetTFDocument.GroupName = .GetString(.GetOrdinal("GroupName"))
            GetTFDocument.OwnerID = .GetInt32(.GetOrdinal("OwnerID"))
            GetTFDocument.ObjectType = CType(.GetByte(.GetOrdinal("ObjectType")), CTFileSystem.enumTFObjectTypes)
            GetTFDocument.ObjectTypeID = .GetInt32(.GetOrdinal("ObjectTypeID"))

            ' Only LockedBy_EmployeeID, VersionRefID and LastPrintedDt are checked for null; a
            ' null in any other column throws and is reported through the wrapped message below.
            If Not .IsDBNull(.GetOrdinal("LockedBy_EmployeeID")) Then
              GetTFDocument.LockedBy = .GetInt16(.GetOrdinal("LockedBy_EmployeeID"))
            End If
            GetTFDocument.LastUpdated = .GetDateTime(.GetOrdinal("LastUpdatedDt"))
            GetTFDocument.VersionCount = .GetInt32(.GetOrdinal("VersionCount"))
            If Not .IsDBNull(.GetOrdinal("VersionRefID")) Then
              GetTFDocument.VersionRefID = .GetInt32(.GetOrdinal("VersionRefID"))
            End If
            GetTFDocument.TFItemID = .GetInt32(.GetOrdinal("TFItemID"))
            GetTFDocument.FolderDate = .GetDateTime(.GetOrdinal("FolderDt"))
            GetTFDocument.Filed = .GetDateTime(.GetOrdinal("FiledDt"))
            GetTFDocument.PurgeCycle = CType(.GetByte(.GetOrdinal("PurgeCycle")), CTFileSystem.enumTFPurgeCycles)
            GetTFDocument.EmployeeID = .GetInt16(.GetOrdinal("EmployeeID"))
            GetTFDocument.TFIndexID = .GetInt32(.GetOrdinal("TFileIndex"))
            If .IsDBNull(.GetOrdinal("LastPrintedDt")) Then
              ' MinValue stands for never printed.
              GetTFDocument.LastPrintedDate = System.DateTime.MinValue
            Else
              GetTFDocument.LastPrintedDate = .GetDateTime(.GetOrdinal("LastPrintedDt"))
            End If
          Else
            Throw New Exception("Unable to read the database for the TFile")
          End If
        End With
      End Using

    Catch x As Exception
      Throw New Exception("CTFileSystem.GetDocument: Unable to retrieve document [" & _
                          IIf(bVersionID, "TFDocumentID:", "TFItemID:") & _
                           lItemID & "] - " & x.Message)

    End Try
  End Function

  Public Function GetContents(ByVal lItemID As Integer, Optional ByVal bFetchCurrentVersion As Boolean = True) As Byte()
    ' ******************************************************************************
    '   Routine:   CFileSystem.GetContents
    '
    'Returns:   Byte array with contents of file
    '
    ' Modification history:
    '
    '  Date      Reason
    ' 07/17/01  Routine created
    ' ******************************************************************************
    Dim sSQL As String
    Dim clsFolder As CTFFolder
    Dim dtFolder As Date
    Dim iTFItemID As Integer
    Dim iTFIndexID As Integer
    Dim lPurgeCycle As Long
    Dim sLogMessage As String

    'Get most current TFile ID
    Try
      ' Argument positions are the reverse of GetTFDocument's flag: True puts lItemID in the
      ' second position (TFDocumentID), False in the first (TFItemID).
      If bFetchCurrentVersion Then
        sSQL = "exec sTF_FetchTFileFor NULL," & CStr(lItemID) & ",NULL,NULL,NULL,NULL"

      Else
        sSQL = "exec sTF_FetchTFileFor " & CStr(lItemID) & ",NULL,NULL,NULL,NULL,NULL"
      End If

      Using dr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sSQL)
        With dr
          If .Read Then
            dtFolder = dr.GetDateTime(.GetOrdinal("FolderDt"))
            iTFItemID = dr.GetSqlInt32(.GetOrdinal("TFItemID")).Value

            lPurgeCycle = dr.GetSqlByte(.GetOrdinal("PurgeCycle")).Value
            ' A null TFileIndex leaves the index at 0 before it is passed to the folder.
            If Not dr.IsDBNull(.GetOrdinal("TFileIndex")) Then
              iTFIndexID = .GetSqlInt32(.GetOrdinal("TFileIndex")).Value
            End If
          Else
            Throw New Exception("Unable to read the database for the BRADATEC Index")
          End If
        End With
      End Using

      ' The purge cycle byte read from the database is cast straight to the enum, so stored values
      ' must stay within 0 to 4 for the folder path to get a subfolder.
      clsFolder = Folder(CType(lPurgeCycle, enumTFPurgeCycles), dtFolder)

      GetContents = clsFolder.GetContents(iTFItemID, iTFIndexID)

      ' Closed folders are never cached by Folder, so this one is invalidated and dropped once its
      ' contents have been read.
      If Not clsFolder.Opened Then
        clsFolder.Invalidate()
        clsFolder = Nothing
      End If

    Catch ex As Exception
      ' The full exception goes to the log; the caller gets only the summary message, with no
      ' inner exception.
      sLogMessage = String.Format("{0}.GetContents: Unable to retrieve document [{1}:{2}]", _
                        CLASS_NAME, IIf(bFetchCurrentVersion, "TFDocumentID", "TFItemID"), _
                        CStr(lItemID))
      mclsLog.LogError(sLogMessage, ex)
      Throw New Exception(sLogMessage)

    End Try
  End Function

  ''' <summary>
  ''' True when exactly one row changed, False when none; any other row count falls through and
  ''' returns the default False.
  ''' </summary>
  Public Function UnlockFile(ByVal lTFDocumentID As Integer) As Boolean
    Dim sSQL As String
    Dim iRows As Integer

    Try
      sSQL = "exec sTF_UnlockDocument " & lTFDocumentID
      iRows = mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQL)
      Select Case iRows
        Case 1 : Return True
        Case 0 : Return False
      End Select
    Catch x As Exception
      Throw New Exception("CTFileSystem.UnlockFile: Unable to execute SQL Statement - " & _
                          "File still locked" & vbCrLf & x.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Same row-count rule as UnlockFile: only a single affected row counts as a lock.
  ''' </summary>
  Public Function LockFile(ByVal lTFDocumentID As Integer, ByVal lEmployeeID As Integer) As Boolean
    Dim sSQL As String
    Dim iRows As Integer

    Try
      sSQL = "exec sTF_LockDocument " & lTFDocumentID & "," & lEmployeeID
      iRows = mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQL)
      Select Case iRows
        Case 1 : Return True
        Case 0 : Return False
      End Select
    Catch x As Exception
      Throw New Exception("CTFileSystem.LockFile: Unable to execute SQL Statement - " & _
                          "File still un-locked" & vbCrLf & x.ToString)
    End Try
  End Function
End Class
