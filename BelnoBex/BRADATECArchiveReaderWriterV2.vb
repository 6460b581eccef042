' Adapts the legacy CSISDB archive component from the imported BRADATEC namespace to the
' CArchiveReaderWriter contract, and adds two plain holders for v2 index entries and document
' headers. Each override makes one call on a single CSISDB instance built in the constructor. Any
' exception from that call is rethrown as InvalidOperationException, with the message built from
' the component's LastError, LastErrorDesc and LastErrorState. Reads copy legacy document fields
' into the project's CSISDBDocument or CSISDBDocumentInfo, and PutDocument copies them the other
' way before writing the stored ID, size and created time back into the caller's object. The
' holder classes' string setters reject values longer than the width constants declared on
' CV2ArchiveReaderWriter.
Option Strict On
Option Explicit On
Option Infer On

Imports BRADATEC
Imports MelviVan

''' <summary>
''' Implements archive functionality for v2.0 BRADATEC archives using the classic BRADATEC class.
''' </summary>
Friend Class CV2CompatibilityReaderWriter
    Inherits CArchiveReaderWriter


#Region "Private declarations"

    ''' <summary>
    ''' The one legacy component instance that every override calls. After a failed call, its error
    ''' properties are read to build the rethrown message.
    ''' </summary>
    Private mclsBRADATEC As CSISDB

#End Region

#Region "Construction and destruction"

    ''' <summary>
    ''' Initialises a new instance of the <see cref="CV2CompatibilityReaderWriter" /> class.
    ''' </summary>
    ''' <param name="sArchivePath">The path of the archive to do IO on.</param>
    Friend Sub New(ByVal sArchivePath As String)

        ' The base class keeps the path as ArchivePath, which OpenArchive and CreateArchive later
        ' pass to the component. The constructor itself never calls OpenFile or CreateFile.
        MyBase.New(sArchivePath)
        mclsBRADATEC = New CSISDB
    End Sub

#End Region

#Region "Overridden methods - Streams, Data and Information"

    ''' <summary>
    ''' Closes in use io stream to archive.
    ''' </summary>
    Protected Friend Overrides Sub CloseArchive()

        Try

            mclsBRADATEC.CloseFile()
        Catch exCurrent As Exception

            ' The message puts the component's error code, description and state on separate lines
            ' after a fixed heading. Every override below repeats this same catch body.
            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new BRADATEC_Archive.
    ''' </summary>
    Friend Overrides Sub CreateArchive()

        Try

            ' Hands the base ArchivePath to the component to create the file, the counterpart of
            ' OpenFile in OpenArchive.
            mclsBRADATEC.CreateFile(ArchivePath)
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try
    End Sub

    ''' <summary>
    ''' Retrieves a list of all documents in the archive as <see cref="CSISDBDocumentInfo"></see> objects
    ''' </summary>
    ''' <returns>
    ''' A list of document info objects for every document in the archive.
    ''' </returns>
    Friend Overrides Function GetAllDocumentInfo() As IList(Of CSISDBDocumentInfo)

        Dim iDocumentCount As Integer = GetDocumentCount()
        Dim clsDocumentInfo As CSISDBDocumentInfo
        Dim clsDocumentInfoList As New List(Of CSISDBDocumentInfo)

        ' Asks for IDs 1 to the document count, so a count of 3 requests documents 1, 2 and 3. A
        ' count of 0 skips the loop and returns an empty list. Each iteration goes through
        ' GetDocumentInfo, so one failed ID aborts the whole list with InvalidOperationException.
        For i As Integer = 0 To iDocumentCount - 1

            clsDocumentInfo = GetDocumentInfo(i + 1)
            clsDocumentInfoList.Add(clsDocumentInfo)
        Next

        Return clsDocumentInfoList
    End Function

    ''' <summary>
    ''' Helper method that retrieves the <see cref="CSISDBDocument"></see> with a given
    ''' DocumentID from the archive.
    ''' </summary>
    ''' <param name="iDocumentID">The DocumentID of the content to retrieve.</param>
    ''' <returns>A <see cref="CSISDBDocument" /> object.</returns>
    Friend Overrides Function GetDocument(iDocumentID As Integer) As CSISDBDocument

        Dim clsV2Document As BRADATEC.CSISDBDocument
        Dim clsDocument As CSISDBDocument

        Try

            ' Only the legacy lookup is inside the Try. A failure in the field copying below is
            ' not wrapped in the component's error message.
            clsV2Document = mclsBRADATEC.Document(iDocumentID)
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try

        clsDocument = New CSISDBDocument
        clsDocument.AddedBy = clsV2Document.AddedBy
        ' TrimEnd removes trailing white space, so a stored "AB12   " is returned as "AB12".
        ' PutDocument writes BusinessID without padding or trimming.
        clsDocument.BusinessID = clsV2Document.BusinessID.TrimEnd
        ' Unlike GetDocumentInfo, this copies the legacy Document payload into Contents.
        clsDocument.Contents = clsV2Document.Document
        clsDocument.CreateTime = clsV2Document.Created
        clsDocument.Description = clsV2Document.Description
        ' Explicit CInt conversion of the legacy ID, as Option Strict requires wherever the source
        ' type is wider than Integer.
        clsDocument.DocumentID = CInt(clsV2Document.DocumentID)
        clsDocument.DocumentType = clsV2Document.DocumentType
        clsDocument.FileName = clsV2Document.DocumentName
        clsDocument.Size = clsV2Document.Size

        Return clsDocument
    End Function

    ''' <summary>
    ''' Helper method that retrieves just the contents stream of the specified document
    ''' </summary>
    ''' <param name="iDocumentID">The document whose document contents are being requested.</param>
    ''' <returns>The document contents.</returns>
    Friend Overrides Function GetDocumentContents(iDocumentID As Integer) As Byte()

        Dim abytContents As Byte() = Nothing

        Try

            ' The empty array is passed to DocumentContents and then returned as is. The result is
            ' whatever that call leaves in the variable, and Nothing if it assigns nothing.
            mclsBRADATEC.DocumentContents(iDocumentID, abytContents)
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try

        Return abytContents
    End Function

    ''' <summary>
    ''' Retrieves a count of the documents in the archive.
    ''' </summary>
    ''' <returns>The document count.</returns>
    Friend Overrides Function GetDocumentCount() As Integer

        Try

            ' Converted with CInt. GetAllDocumentInfo uses this value as the highest document ID
            ' it requests.
            Return CInt(mclsBRADATEC.ItemCount())
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try
    End Function

    ''' <summary>
    ''' Gets a document from the archive without the contents.
    ''' </summary>
    ''' <param name="iDocumentID">The document whose info is being requested.</param>
    ''' <returns>A CSISDBDocumentInfo that represents document info without the contents.</returns>
    Friend Overrides Function GetDocumentInfo(iDocumentID As Integer) As CSISDBDocumentInfo

        Dim clsV2Document As BRADATEC.CSISDBDocument
        Dim clsDocumentInfo As CSISDBDocumentInfo

        Try

            ' Uses the same legacy lookup as GetDocument. The copy below leaves out Contents, so
            ' the result carries metadata only.
            clsV2Document = mclsBRADATEC.Document(iDocumentID)
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try

        clsDocumentInfo = New CSISDBDocumentInfo
        clsDocumentInfo.AddedBy = clsV2Document.AddedBy
        ' Trimmed the same way as in GetDocument, so both read paths return the same BusinessID.
        clsDocumentInfo.BusinessID = clsV2Document.BusinessID.TrimEnd
        clsDocumentInfo.CreateTime = clsV2Document.Created
        clsDocumentInfo.Description = clsV2Document.Description
        clsDocumentInfo.DocumentID = CInt(clsV2Document.DocumentID)
        clsDocumentInfo.DocumentType = clsV2Document.DocumentType
        clsDocumentInfo.FileName = clsV2Document.DocumentName
        clsDocumentInfo.Size = clsV2Document.Size

        Return clsDocumentInfo
    End Function

    ''' <summary>
    ''' Opens the archive for use.
    ''' </summary>
    Friend Overrides Sub OpenArchive()

        Try

            ' Opens the existing file at the base ArchivePath, where CreateArchive would create a
            ' new one.
            mclsBRADATEC.OpenFile(ArchivePath)
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try
    End Sub

    ''' <summary>
    ''' Adds or replaces CSISDBDocument content in the archive.
    ''' </summary>
    ''' <param name="clsDocument">The document to put in the archive.</param>
    ''' <returns>The DocumentID of the added document.</returns>
    Friend Overrides Function PutDocument(clsDocument As CSISDBDocument) As Integer

        ' NewDocument is called outside the Try, so a failure here propagates without the legacy
        ' error message.
        Dim clsDocumentV2 As BRADATEC.CSISDBDocument = mclsBRADATEC.NewDocument()
        Dim iDocumentID As Integer

        clsDocumentV2.AddedBy = clsDocument.AddedBy
        ' BusinessID is written as given. Any trailing spaces the component adds are removed again
        ' on read.
        clsDocumentV2.BusinessID = clsDocument.BusinessID
        clsDocumentV2.Created = clsDocument.CreateTime
        clsDocumentV2.Description = clsDocument.Description
        ' Size is not set here. It is read back from the legacy object after AddDocument.
        clsDocumentV2.Document = clsDocument.Contents
        clsDocumentV2.DocumentName = clsDocument.FileName
        clsDocumentV2.DocumentType = clsDocument.DocumentType

        Try

            ' The ID returned by AddDocument becomes both the function result and the caller's
            ' DocumentID.
            iDocumentID = CInt(mclsBRADATEC.AddDocument(clsDocumentV2))
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try

        ' Updates the caller's document in place, replacing DocumentID, Size and CreateTime with
        ' the values the component holds after the add.
        clsDocument.DocumentID = iDocumentID
        clsDocument.Size = clsDocumentV2.Size
        clsDocument.CreateTime = clsDocumentV2.Created

        Return iDocumentID
    End Function

#End Region

#Region "Overridden methods - Maintenance"

    ''' <summary>
    ''' Returns the archive's creation date from the component's DateCreated, not any single
    ''' document's time.
    ''' </summary>
    Friend Overrides Function GetCreateTime() As Date

        Try

            Return mclsBRADATEC.DateCreated
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try
    End Function

    ''' <summary>
    ''' Returns the size of the BRADATEC archive.
    ''' </summary>
    Friend Overrides Function GetArchiveSize() As Long

        Try

            ' Returns the component's Size as a Long, with failures wrapped as in the other
            ' overrides.
            Return mclsBRADATEC.Size
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try
    End Function

    ''' <summary>
    ''' Compacts the archive.
    ''' </summary>
    Friend Overrides Sub CompactArchive()

        Try

            ' Compaction is done by the component's CompressTFile call, with failures wrapped as
            ' in the other overrides.
            mclsBRADATEC.CompressTFile()
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try
    End Sub

    ''' <summary>
    ''' Finds the DocumentID of the current document with the given file name.
    ''' </summary>
    Friend Overrides Function GetCurrentDocumentID(ByVal sFileName As String) As Integer

        Try

            ' The file-name lookup is done by FindCurrentDocument, and its result is converted
            ' with CInt.
            Return CInt(mclsBRADATEC.FindCurrentDocument(sFileName))
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try
    End Function

    ''' <summary>
    ''' Deletes a document from the archive.
    ''' </summary>
    ''' <param name="iDocumentID">The DocumentID of the document to remove from the archive.</param>
    Friend Overrides Sub DeleteDocument(iDocumentID As Integer)

        Try

            ' Deletion by ID is passed straight to the component. No local list or count is kept
            ' that would need updating.
            mclsBRADATEC.DeleteDocument(iDocumentID)
        Catch exCurrent As Exception

            Throw New InvalidOperationException(String.Format("Legacy BRADATEC Operation Failed:" & vbCrLf & "{0}" & vbCrLf & "{1}" & vbCrLf & "{2}", mclsBRADATEC.LastError, mclsBRADATEC.LastErrorDesc, mclsBRADATEC.LastErrorState))
        End Try
    End Sub

#End Region

End Class

''' <summary>
''' Class that holds a v2.0 index entry.
''' </summary>
Friend Class CV2IndexEntry

#Region "Private declarations"

    ''' <summary>
    ''' Fields start at fixed defaults, so a new entry already has values for every slot: empty
    ''' strings, position -1, a 1900 create time, and hyphen-filled FileName and BusinessID.
    ''' </summary>
    Private msAddedBy As String = ""
    Private msCheckOutID As String = ""
    ''' <summary>
    ''' Defaults to -1 rather than 0. The setter accepts any Integer with no range check.
    ''' </summary>
    Private miDocumentPosition As Integer = -1
    ''' <summary>
    ''' Held as Short, so the largest description size it can record is 32767.
    ''' </summary>
    Private mshtDescriptionSize As Short
    Private miDocumentSize As Integer
    ''' <summary>
    ''' Defaults to midnight on 1 January 1900, unlike CV2DocumentHeader, whose CreateTime starts at
    ''' the Date default.
    ''' </summary>
    Private mdtCreateTime As Date = New Date(1900, 1, 1, 0, 0, 0)
    Private mbytDocumentType As Byte
    ''' <summary>
    ''' Filled with hyphens to exactly FILENAME_LENGTH characters. The default is therefore at the
    ''' maximum width the FileName setter allows.
    ''' </summary>
    Private msFileName As String = New String("-"c, CV2ArchiveReaderWriter.FILENAME_LENGTH)
    ''' <summary>
    ''' Filled with hyphens to exactly BUSINESS_ID_LENGTH characters, matching the limit enforced by
    ''' the BusinessID setter.
    ''' </summary>
    Private msBusinessID As String = New String("-"c, CV2ArchiveReaderWriter.BUSINESS_ID_LENGTH)
    Private miDocumentFlags As Integer
    Private msReserved As String = ""

#End Region

#Region "Accessors"

    Public Property AddedBy() As String
        Get
            Return msAddedBy
        End Get
        Set(value As String)
            ' The check is strictly greater-than, so a value of exactly ADDED_BY_LENGTH characters
            ' is accepted. Shorter values are stored without padding. A Nothing value fails at
            ' value.Length with NullReferenceException rather than ArgumentException.
            If value.Length > CV2ArchiveReaderWriter.ADDED_BY_LENGTH Then Throw New ArgumentException(String.Format("AddedBy '{0}' is longer than the allowed length of {1} characters.", value, CV2ArchiveReaderWriter.ADDED_BY_LENGTH))
            msAddedBy = value
        End Set
    End Property

    Public Property CheckOutID() As String
        Get
            Return msCheckOutID
        End Get
        Set(value As String)
            ' Uses the same pattern against CHECKOUT_ID_LENGTH: longer values throw
            ' ArgumentException with the value and limit in the message, and shorter values are
            ' stored as given.
            If value.Length > CV2ArchiveReaderWriter.CHECKOUT_ID_LENGTH Then Throw New ArgumentException(String.Format("CheckOutID '{0}' is longer than the allowed length of {1} characters.", value, CV2ArchiveReaderWriter.CHECKOUT_ID_LENGTH))
            msCheckOutID = value
        End Set
    End Property

    Public Property DocumentPosition() As Integer
        Get
            Return miDocumentPosition
        End Get
        Set(value As Integer)
            ' Stored without validation, so a negative position other than the -1 default is also
            ' accepted.
            miDocumentPosition = value
        End Set
    End Property

    Public Property DescriptionSize() As Short
        Get
            Return mshtDescriptionSize
        End Get
        Set(value As Short)
            mshtDescriptionSize = value
        End Set
    End Property

    Public Property DocumentSize() As Integer
        Get
            Return miDocumentSize
        End Get
        Set(value As Integer)
            ' DocumentSize is stored without checks and is independent of DescriptionSize. Nothing
            ' here keeps the two consistent with each other.
            miDocumentSize = value
        End Set
    End Property

    Public Property CreateTime() As Date
        Get
            Return mdtCreateTime
        End Get
        Set(value As Date)
            mdtCreateTime = value
        End Set
    End Property

    Public Property DocumentType() As Byte
        Get
            Return mbytDocumentType
        End Get
        Set(value As Byte)
            ' A single Byte, so the document type code is limited to 0 through 255.
            mbytDocumentType = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return msFileName
        End Get
        Set(value As String)
            ' The limit is the same FILENAME_LENGTH used to build the hyphen default, so the
            ' default always passes this check.
            If value.Length > CV2ArchiveReaderWriter.FILENAME_LENGTH Then Throw New ArgumentException(String.Format("Filename '{0}' is longer than the allowed length of {1} characters.", value, CV2ArchiveReaderWriter.FILENAME_LENGTH))
            msFileName = value
        End Set
    End Property

    Public Property BusinessID() As String
        Get
            Return msBusinessID
        End Get
        Set(value As String)
            ' Checked against BUSINESS_ID_LENGTH, the same width used to build the default above.
            If value.Length > CV2ArchiveReaderWriter.BUSINESS_ID_LENGTH Then Throw New ArgumentException(String.Format("BusinessID '{0}' is longer than the allowed length of {1} characters.", value, CV2ArchiveReaderWriter.BUSINESS_ID_LENGTH))
            msBusinessID = value
        End Set
    End Property

    Public Property DocumentFlags() As Integer
        Get
            Return miDocumentFlags
        End Get
        Set(value As Integer)
            ' Flags are kept as a raw Integer. No bit is read or checked anywhere in this class.
            miDocumentFlags = value
        End Set
    End Property

    Public Property Reserved() As String
        Get
            Return msReserved
        End Get
        Set(value As String)
            ' Checked against INDEX_ENTRY_RESERVED_LENGTH. The default empty string passes because
            ' its length is 0.
            If value.Length > CV2ArchiveReaderWriter.INDEX_ENTRY_RESERVED_LENGTH Then Throw New ArgumentException(String.Format("Reserved '{0}' is longer than the allowed length of {1} characters.", value, CV2ArchiveReaderWriter.INDEX_ENTRY_RESERVED_LENGTH))
            msReserved = value
        End Set
    End Property

#End Region

End Class

''' <summary>
''' Class that holds a v2.0 document header.
''' </summary>
Friend Class CV2DocumentHeader

    ''' <summary>
    ''' Holds a subset of the index entry's fields, without position, flags, AddedBy, CheckOutID or
    ''' Reserved.
    ''' </summary>
    Private miDocumentSize As Integer
    Private mshtDescriptionSize As Short
    ''' <summary>
    ''' Not initialised, so it starts at the Date default of midnight on 1 January 0001, unlike the
    ''' index entry's 1900 default.
    ''' </summary>
    Private mdtCreateTime As Date
    Private mbytDocumentType As Byte
    ''' <summary>
    ''' FileName and BusinessID default to empty strings here, not the hyphen-filled values used by
    ''' CV2IndexEntry.
    ''' </summary>
    Private msFileName As String = ""
    Private msBusinessID As String = ""

    Public Property DocumentSize() As Integer
        Get
            Return miDocumentSize
        End Get
        Set(value As Integer)
            miDocumentSize = value
        End Set
    End Property

    Public Property DescriptionSize() As Short
        Get
            Return mshtDescriptionSize
        End Get
        Set(value As Short)
            mshtDescriptionSize = value
        End Set
    End Property

    Public Property CreateTime() As Date
        Get
            Return mdtCreateTime
        End Get
        Set(value As Date)
            mdtCreateTime = value
        End Set
    End Property

    Public Property DocumentType() As Byte
        Get
            Return mbytDocumentType
        End Get
        Set(value As Byte)
            mbytDocumentType = value
        End Set
    End Property


    Public Property FileName() As String
        Get
            Return msFileName
        End Get
        Set(value As String)
            ' Shares FILENAME_LENGTH with CV2IndexEntry, so changing that constant changes the
            ' limit in both classes. A value of exactly that length is accepted.
            If value.Length > CV2ArchiveReaderWriter.FILENAME_LENGTH Then Throw New ArgumentException(String.Format("Filename '{0}' is longer than the allowed length of {1} characters.", value, CV2ArchiveReaderWriter.FILENAME_LENGTH))
            msFileName = value
        End Set
    End Property

    Public Property BusinessID() As String
        Get
            Return msBusinessID
        End Get
        Set(value As String)
            ' Shares BUSINESS_ID_LENGTH with CV2IndexEntry. As with the other setters, a Nothing
            ' value fails at value.Length before the length check can throw ArgumentException.
            If value.Length > CV2ArchiveReaderWriter.BUSINESS_ID_LENGTH Then Throw New ArgumentException(String.Format("BusinessID '{0}' is longer than the allowed length of {1} characters.", value, CV2ArchiveReaderWriter.BUSINESS_ID_LENGTH))
            msBusinessID = value
        End Set
    End Property
End Class
