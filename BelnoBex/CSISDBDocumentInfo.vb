''' <summary>
''' Metadata for one archived document without its contents; CSISDBDocument adds the bytes. Every
''' property reads and writes a field with no validation, so values such as DocumentID, Size and
''' Deleted are whatever was last set. A new instance has Nothing strings, zero numbers and Deleted
''' False. Its DocumentID of 0 is one that CSISDBArchive rejects for lookups. AddDocument overwrites
''' CreateTime with the local time before storing.
''' </summary>
Public Class CSISDBDocumentInfo
  Private msAddedBy As String
  Private msDescription As String
  Private miDocumentID As Integer
  Private mbytDocumentType As Byte
  Private msBusinessID As String
  Private mdtCreateTime As DateTime
  Private mlSize As Long
  Private msFileName As String
  Private miVersion As Integer
  Private mbDeleted As Boolean

  Public Sub New()
  End Sub

  Public Property AddedBy() As String
    Get
      Return msAddedBy
    End Get
    Set(ByVal s As String)
      msAddedBy = s
    End Set
  End Property

  Public Property Description() As String
    Get
      Return msDescription
    End Get
    Set(ByVal s As String)
      msDescription = s
    End Set
  End Property

  Public Property DocumentID() As Integer
    Get
      Return miDocumentID
    End Get
    Set(ByVal s As Integer)
      miDocumentID = s
    End Set
  End Property

  Public Property DocumentType() As Byte
    Get
      Return mbytDocumentType
    End Get
    Set(ByVal s As Byte)
      mbytDocumentType = s
    End Set
  End Property

  Public Property BusinessID() As String
    Get
      Return msBusinessID
    End Get
    Set(ByVal s As String)
      msBusinessID = s
    End Set
  End Property

  Public Property CreateTime() As DateTime
    Get
      Return mdtCreateTime
    End Get
    Set(ByVal dt As DateTime)
      mdtCreateTime = dt
    End Set
  End Property

  Public Property Size() As Long
    Get
      Return mlSize
    End Get
    Set(ByVal l As Long)
      mlSize = l
    End Set
  End Property

  Public Property FileName() As String
    Get
      Return msFileName
    End Get
    Set(ByVal s As String)
      msFileName = s
    End Set
  End Property

  Public Property Version() As Integer
    Get
      Return miVersion
    End Get
    Set(ByVal i As Integer)
      miVersion = i
    End Set
  End Property

  Public Property Deleted() As Boolean
    Get
      Return mbDeleted
    End Get
    Set(ByVal b As Boolean)
      mbDeleted = b
    End Set
  End Property

End Class
