''' <summary>
''' Declares the outcome codes of file-store access checks and a store contract addressed by paths
''' relative to RootPath. Each Ensure function returns an enumFileStoreState, where AllOk (0) means
''' the check passed and other values name the reason.
''' </summary>
Public Enum enumFileStoreState
	[AllOk] = 0
	[StorePathDoesNotExist] = 1
	[ItemPathDoesNotExist] = 2
	[InsufficientPermissions] = 3
End Enum

Public Interface IFileStore

	ReadOnly Property RootPath() As String

	Sub PutFile(ByVal sRelativePath As String, ByVal bytaContents() As Byte)
	Function GetFileAsBytes(ByVal sRelativePath As String) As Byte()
	Sub DeleteFile(ByVal sRelativePath As String)

	Function CheckFileExists(ByVal sRelativePath As String) As Boolean

	''' <summary>
	''' Store checks cover the store as a whole, while item checks cover one relative path.
	''' </summary>
	Function EnsureCanReadStore() As enumFileStoreState
	Function EnsureCanReadWriteStore() As enumFileStoreState

	Function EnsureCanReadItem(ByVal sRelativePath As String) As enumFileStoreState
	Function EnsureCanReadWriteItem(ByVal sRelativePath As String) As enumFileStoreState

	Function GetFileList(ByVal sSubPath As String, _
						 ByVal sSpec As String, _
						 ByVal bRecurse As Boolean) As IList(Of String)

End Interface
