''' <summary>
''' Holds an archive's header fields. The constructor stamps the create and modified times with the
''' same local DateTime.Now, so a new header reads as unmodified. It also starts the document count
''' and instance ID at zero. Version is 16-bit, the same width GetVersion reads, and every setter
''' stores its value without validation.
''' </summary>
Friend Class CSISDBArchiveHeader

  Private mshtVersion As Short
  Private mdtCreateTime As DateTime
  Private mdtModifiedTime As DateTime
  Private miDocumentCount As Integer
  Private miInstanceID As Integer

  Public Sub New(ByVal shtVersion As Short)
    mshtVersion = shtVersion
    mdtCreateTime = DateTime.Now()
    mdtModifiedTime = mdtCreateTime
    miDocumentCount = 0
    miInstanceID = 0
  End Sub

  Public Property Version() As Short
    Get
      Return mshtVersion
    End Get
    Set(ByVal shtVersion As Short)
      mshtVersion = shtVersion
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

  Public Property ModifiedTime() As DateTime
    Get
      Return mdtModifiedTime
    End Get
    Set(ByVal dt As DateTime)
      mdtModifiedTime = dt
    End Set
  End Property

  Public Property DocumentCount() As Integer
    Get
      Return miDocumentCount
    End Get
    Set(ByVal i As Integer)
      miDocumentCount = i
    End Set
  End Property

  Public Property InstanceID() As Integer
    Get
      Return miInstanceID
    End Get
    Set(ByVal i As Integer)
      miInstanceID = i
    End Set
  End Property

End Class
