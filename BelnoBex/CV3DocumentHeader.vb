''' <summary>
''' Holds the fixed-width header of one archived document as CV3ArchiveReaderWriter writes and reads
''' it: sizes, creation time, type, flags, version and three padded strings. The string setters
''' throw ArgumentException for values longer than the archive's field widths, so WriteDocument
''' fails before writing any bytes. The strings start empty so the writer's padding never meets
''' Nothing.
''' </summary>
Public Class CV3DocumentHeader
  ''' <summary>
  ''' Holds the byte count of the contents, stored as an Int64 in the record.
  ''' </summary>
  Private mlDocumentSize As Long
  ''' <summary>
  ''' Holds the description's char count, which under the single-byte encoding equals its stored
  ''' bytes and is used to find where the contents begin.
  ''' </summary>
  Private miDescriptionSize As Integer
  Private mdtCreateTime As DateTime
  Private miDocumentType As Integer
  Private meDocumentFlags As enumV3DocumentFlags
  Private miVersion As Integer
  ''' <summary>
  ''' These start empty so the writer can pad them even when the document supplied Nothing.
  ''' </summary>
  Private msFileName As String = ""
  Private msBusinessID As String = ""
  Private msAddedBy As String = ""

  Public Property DocumentSize As Long
    Get
      Return mlDocumentSize
    End Get
    Set(value As Long)
      mlDocumentSize = value
    End Set
  End Property

  Public Property DescriptionSize As Integer
    Get
      Return miDescriptionSize
    End Get
    Set(value As Integer)
      miDescriptionSize = value
    End Set
  End Property

  Public Property CreateTime As DateTime
    Get
      Return mdtCreateTime
    End Get
    Set(value As DateTime)
      mdtCreateTime = value
    End Set
  End Property

  Public Property DocumentType As Integer
    Get
      Return miDocumentType
    End Get
    Set(value As Integer)
      miDocumentType = value
    End Set
  End Property

  Public Property DocumentFlags As enumV3DocumentFlags
    Get
      Return meDocumentFlags
    End Get
    Set(value As enumV3DocumentFlags)
      meDocumentFlags = value
    End Set
  End Property

  Public Property Version As Integer
    Get
      Return miVersion
    End Get
    Set(value As Integer)
      miVersion = value
    End Set
  End Property

  Public Property FileName As String
    Get
      Return msFileName
    End Get
    Set(value As String)
      ' Assigning Nothing throws from Length, so WriteDocument only assigns non-Nothing names. An
      ' 80-char name is allowed and fills the field exactly.
      If value.Length() > CV3ArchiveReaderWriter.FILENAME_LENGTH Then
        Throw New ArgumentException(String.Format("Filename '{0}' is longer than the allowed length of {1} characters.", _
                                          value, _
                                          CV3ArchiveReaderWriter.FILENAME_LENGTH))
      End If
      msFileName = value
    End Set
  End Property

  Public Property BusinessID As String
    Get
      Return msBusinessID
    End Get
    Set(value As String)
      If value.Length > CV3ArchiveReaderWriter.BUSINESS_ID_LENGTH Then
        Throw New ArgumentException(String.Format("BusinessID '{0}' is longer than the allowed length of {1} characters.", _
                                          value, _
                                          CV3ArchiveReaderWriter.BUSINESS_ID_LENGTH))
      End If
      msBusinessID = value
    End Set
  End Property

  Public Property AddedBy As String
    Get
      Return msAddedBy
    End Get
    Set(value As String)
      If value.Length > CV3ArchiveReaderWriter.ADDED_BY_LENGTH Then
        Throw New ArgumentException(String.Format("Added By '{0}' is longer than the allowed length of {1} characters.", _
                                          value, _
                                          CV3ArchiveReaderWriter.ADDED_BY_LENGTH))
      End If
      msAddedBy = value
    End Set
  End Property
End Class
