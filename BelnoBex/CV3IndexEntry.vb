''' <summary>
''' Represents one 96-byte slot of an index page: the document record's file position, entry flags,
''' version and name. A new instance, with position 0 and a name of 80 dashes, is what
''' CreateIndexPage writes into every blank slot, and readers treat position 0 as blank.
''' </summary>
Public Class CV3IndexEntry
  Private mlDocumentPosition As Long
  Private meEntryFlags As enumV3EntryFlags
  Private miVersion As Integer
  ''' <summary>
  ''' Eighty dashes fill the field exactly, so blank slots need no padding and are not trimmed away
  ''' on reading.
  ''' </summary>
  Private msFileName As String = New String("-"c, CV3ArchiveReaderWriter.FILENAME_LENGTH)

  Public Property DocumentPosition As Long
    Get
      Return mlDocumentPosition
    End Get
    Set(value As Long)
      mlDocumentPosition = value
    End Set
  End Property

  Public Property EntryFlags As enumV3EntryFlags
    Get
      Return meEntryFlags
    End Get
    Set(value As enumV3EntryFlags)
      meEntryFlags = value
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
      If value.Length() > CV3ArchiveReaderWriter.FILENAME_LENGTH Then
        Throw New ArgumentException(String.Format("Filename '{0}' is longer than the allowed length of {1} characters.", _
                                          value, _
                                          CV3ArchiveReaderWriter.FILENAME_LENGTH))
      End If
      msFileName = value
    End Set
  End Property

End Class
