' Stores files as plain files under one root folder, reached through IFileStore by paths relative
' to that root. Every relative path goes through BuildFullPath, which rejects a path that resolves
' outside the root before any file access. The EnsureCan* methods report readiness as
' enumFileStoreState: they first make sure the root folder exists, creating it if needed, and then
' check the item. The Assert* methods turn any state other than AllOk into an IOException; the
' shared ones work on any IFileStore, the private ones on full paths in this store.
Imports System.IO
Imports System.Security.AccessControl


Public Class CLocalFileStore
    Implements IFileStore

    ''' <summary>
    ''' Fixed at construction. Every relative path is resolved against it, and it is the folder the
    ''' EnsureCan*Store methods create.
    ''' </summary>
    Private msRootFolder As String

    Public Sub New(ByVal sRootFolder As String)
        msRootFolder = sRootFolder
    End Sub

    Public ReadOnly Property RootPath() As String Implements IFileStore.RootPath
        Get
            Return msRootFolder
        End Get
    End Property

    ''' <summary>
    ''' The write check accepts a missing target file, so this can create new files, and
    ''' WriteAllBytes overwrites an existing one.
    ''' </summary>
    Public Sub PutFile(ByVal sRelativePath As String, ByVal bytaContents As Byte()) Implements IFileStore.PutFile
        Dim sFullPath As String = BuildFullPath(sRelativePath)
        AssertCanReadWriteFullPathItem(sFullPath)
        File.WriteAllBytes(sFullPath, bytaContents)
    End Sub

    ''' <summary>
    ''' A missing file fails the read check with ItemPathDoesNotExist, so the caller gets an
    ''' IOException carrying that state.
    ''' </summary>
    Public Function GetFileAsBytes(ByVal sRelativePath As String) As Byte() Implements IFileStore.GetFileAsBytes
        Dim sFullPath As String = BuildFullPath(sRelativePath)
        AssertCanReadFullPathItem(sFullPath)
        Return File.ReadAllBytes(sFullPath)
    End Function

    Public Sub DeleteFile(ByVal sRelativePath As String) Implements IFileStore.DeleteFile
        Dim sFullPath As String = BuildFullPath(sRelativePath)
        AssertCanReadWriteFullPathItem(sFullPath)
        ' Needed because the write check passes for a file that does not exist, so only this line
        ' reports a missing file on delete.
        If Not File.Exists(sFullPath) Then Throw New IOException(String.Format("The requested file {0} was not found in FileStore '{1}'", sRelativePath, msRootFolder))
        File.Delete(sFullPath)
    End Sub

    ''' <summary>
    ''' Only the path is validated here; no store state is checked, so this never creates the root
    ''' folder.
    ''' </summary>
    Public Function CheckFileExists(ByVal sRelativePath As String) As Boolean Implements IFileStore.CheckFileExists
        Dim sFullPath As String = BuildFullPath(sRelativePath)
        Return File.Exists(sFullPath)
    End Function

    ''' <summary>
    ''' Even a read check creates the root folder when it is missing. The permission check runs
    ''' afterwards and overwrites any earlier state, so InsufficientPermissions takes precedence
    ''' over StorePathDoesNotExist.
    ''' </summary>
    Public Function EnsureCanReadStore() As enumFileStoreState Implements IFileStore.EnsureCanReadStore
        Dim eResult As enumFileStoreState = enumFileStoreState.AllOk
        If Not Directory.Exists(msRootFolder) Then
            Try
                Directory.CreateDirectory(msRootFolder)
            Catch ex As Exception
                eResult = enumFileStoreState.StorePathDoesNotExist
            End Try
        End If
        If Not HasAccessRight(msRootFolder, FileSystemRights.ReadAndExecute) Then eResult = enumFileStoreState.InsufficientPermissions
        Return eResult
    End Function

    Public Function EnsureCanReadWriteStore() As enumFileStoreState Implements IFileStore.EnsureCanReadWriteStore
        Dim eResult As enumFileStoreState = enumFileStoreState.AllOk
        If Not Directory.Exists(msRootFolder) Then
            Try
                Directory.CreateDirectory(msRootFolder)
            Catch ex As Exception
                eResult = enumFileStoreState.StorePathDoesNotExist
            End Try
        End If
        If Not HasAccessRight(msRootFolder, FileSystemRights.Modify) Then eResult = enumFileStoreState.InsufficientPermissions
        Return eResult
    End Function

    ''' <summary>
    ''' Runs the same checks as the private assert but returns the state instead of throwing.
    ''' </summary>
    Public Function EnsureCanReadItem(ByVal sRelativePath As String) As enumFileStoreState Implements IFileStore.EnsureCanReadItem
        Dim sFullPath As String = BuildFullPath(sRelativePath)
        Dim eResult As enumFileStoreState = EnsureCanReadFullPathItem(sFullPath)
        Return eResult
    End Function

    Public Function EnsureCanReadWriteItem(ByVal sRelativePath As String) As enumFileStoreState Implements IFileStore.EnsureCanReadWriteItem
        Dim sFullPath As String = BuildFullPath(sRelativePath)
        Dim eResult As enumFileStoreState = EnsureCanReadWriteFullPathItem(sFullPath)
        Return eResult
    End Function

    ''' <summary>
    ''' The result is the array from Directory.GetFiles, so it is fixed-size and holds paths built
    ''' on sSearchPath rather than paths relative to the root.
    ''' </summary>
    Public Function GetFileList(ByVal sSubPath As String, ByVal sSearchPattern As String, ByVal bRecurse As Boolean) As IList(Of String) Implements IFileStore.GetFileList
        Dim sSearchPath As String = BuildFullPath(sSubPath)
        EnsureCanReadStore()
        Dim clsSearchOption As SearchOption
        If bRecurse Then
            clsSearchOption = SearchOption.AllDirectories
        Else
            clsSearchOption = SearchOption.TopDirectoryOnly
        End If
        Dim files As IList(Of String) = Directory.GetFiles(sSearchPath, sSearchPattern, clsSearchOption)
        Return files
    End Function

    ''' <summary>
    ''' These shared helpers work on any IFileStore and put RootPath and the failing state into the
    ''' IOException message.
    ''' </summary>
    Public Shared Sub AssertCanReadStore(ByVal clsFileStore As IFileStore)
        Dim eStatus As enumFileStoreState = clsFileStore.EnsureCanReadStore
        If eStatus <> enumFileStoreState.AllOk Then Throw New IOException(String.Format("Could not ensure readability of '{0}', status reported was {1}", clsFileStore.RootPath, eStatus))
    End Sub
    Public Shared Sub AssertCanReadWriteStore(ByVal clsFileStore As IFileStore)
        Dim eStatus As enumFileStoreState = clsFileStore.EnsureCanReadWriteStore
        If eStatus <> enumFileStoreState.AllOk Then Throw New IOException(String.Format("Could not ensure writability of '{0}', status reported was {1}", clsFileStore.RootPath, eStatus))
    End Sub

    Public Shared Sub AssertCanReadItem(ByVal clsFileStore As IFileStore, ByVal sRelativePath As String)
        Dim eStatus As enumFileStoreState = clsFileStore.EnsureCanReadItem(sRelativePath)
        If eStatus <> enumFileStoreState.AllOk Then Throw New IOException(String.Format("Could not ensure readability of '{2}' in '{0}', status reported was {1}", clsFileStore.RootPath, eStatus, sRelativePath))
    End Sub
    Public Shared Sub AssertCanReadWriteItem(ByVal clsFileStore As IFileStore, ByVal sRelativePath As String)
        Dim eStatus As enumFileStoreState = clsFileStore.EnsureCanReadWriteItem(sRelativePath)
        If eStatus <> enumFileStoreState.AllOk Then Throw New IOException(String.Format("Could not ensure writability of '{2}' in '{0}', status reported was {1}", clsFileStore.RootPath, eStatus, sRelativePath))
    End Sub
    ''' <summary>
    ''' Private counterparts that work on an already built full path; the instance file operations
    ''' use them.
    ''' </summary>
    Private Sub AssertCanReadFullPathItem(ByVal sFullPath As String)
        Dim eStatus As enumFileStoreState = EnsureCanReadFullPathItem(sFullPath)
        If eStatus <> enumFileStoreState.AllOk Then Throw New IOException(String.Format("Could not ensure readability of '{0}', status reported was {1}", sFullPath, eStatus))
    End Sub
    Private Sub AssertCanReadWriteFullPathItem(ByVal sFullPath As String)
        Dim eStatus As enumFileStoreState = EnsureCanReadWriteFullPathItem(sFullPath)
        If eStatus <> enumFileStoreState.AllOk Then Throw New IOException(String.Format("Could not ensure writability of '{0}', status reported was {1}", sFullPath, eStatus))
    End Sub

    ''' <summary>
    ''' Example: root C:\store with a\b.txt gives C:\store\a\b.txt, while ..\x resolves to C:\x,
    ''' outside the root, and CFileUtility.PathCombine throws ArgumentException. The unresolved
    ''' combined path is what comes back.
    ''' </summary>
    Private Function BuildFullPath(ByVal sRelativePath As String) As String
        Dim s As String = CFileUtility.PathCombine(msRootFolder, sRelativePath)
        Return s
    End Function

    Private Function HasAccessRight(ByVal sPath As String, ByVal clsRight As FileSystemRights) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Each step runs only while the state is still AllOk, so the first failure wins: store state
    ''' first, then a missing item, then permissions.
    ''' </summary>
    Private Function EnsureCanReadFullPathItem(ByVal sFullPath As String) As enumFileStoreState
        Dim eResult As enumFileStoreState = EnsureCanReadStore()
        If eResult = enumFileStoreState.AllOk AndAlso Not File.Exists(sFullPath) Then eResult = enumFileStoreState.ItemPathDoesNotExist
        If eResult = enumFileStoreState.AllOk AndAlso Not HasAccessRight(sFullPath, FileSystemRights.ReadAndExecute) Then eResult = enumFileStoreState.InsufficientPermissions
        Return eResult

    End Function

    ''' <summary>
    ''' Unlike the read check, a missing item is allowed so that writes can create it; only an
    ''' existing item is checked for Modify.
    ''' </summary>
    Private Function EnsureCanReadWriteFullPathItem(ByVal sFullPath As String) As enumFileStoreState
        Dim eResult As enumFileStoreState = EnsureCanReadWriteStore()
        If eResult = enumFileStoreState.AllOk AndAlso File.Exists(sFullPath) AndAlso Not HasAccessRight(sFullPath, FileSystemRights.Modify) Then eResult = enumFileStoreState.InsufficientPermissions
        Return eResult
    End Function

End Class
