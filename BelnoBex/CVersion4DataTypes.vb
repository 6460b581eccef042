' Holds the in-memory form of a version 4 document header and index entry, which
' CV4ArchiveReaderWriter fills when reading the archive and uses when writing it. The three string
' setters reject text longer than the fixed on-disk widths of 256, 40 and 24 characters, so an
' oversized value fails with ArgumentException before any padding or writing happens. The string
' fields start as empty strings, so the writer's PadRight calls still work when the source
' document leaves a field unset. The two flag enums are stored as Int32 values in those records.
Option Explicit On
Option Strict On
Public Class CV4DocumentHeader
    Private mlDocumentSize As Long
    ''' <summary>
    ''' Count of description characters; GetDocumentContents adds it to the 356-byte header length
    ''' as a byte offset, so it assumes each description character takes one byte in the archive
    ''' encoding.
    ''' </summary>
    Private miDescriptionSize As Int32
    ''' <summary>
    ''' Written to the file as Ticks and rebuilt with New Date(ticks), so the Date's Kind is not
    ''' kept.
    ''' </summary>
    Private mdtCreateTime As Date
    Private miDocumentType As Int32
    ''' <summary>
    ''' WriteDocument always stores 0, which has no named member here; GetDocumentHeader casts
    ''' whatever Int32 it reads.
    ''' </summary>
    Private meDocumentFlags As enumV4DocumentFlags
    Private miVersion As Int32
    Private msFileName As String = ""
    Private msBusinessID As String = ""
    Private msAddedBy As String = ""

    Public Property DocumentSize() As Long
        Get
            Return mlDocumentSize
        End Get
        Set(ByVal Value As Long)
            mlDocumentSize = Value
        End Set
    End Property

    Public Property DescriptionSize() As Int32
        Get
            Return miDescriptionSize
        End Get
        Set(ByVal Value As Int32)
            miDescriptionSize = Value
        End Set
    End Property

    Public Property CreateTime() As Date
        Get
            Return mdtCreateTime
        End Get
        Set(ByVal Value As Date)
            mdtCreateTime = Value
        End Set
    End Property

    Public Property DocumentType() As Int32
        Get
            Return miDocumentType
        End Get
        Set(ByVal Value As Int32)
            miDocumentType = Value
        End Set
    End Property

    Public Property DocumentFlags() As enumV4DocumentFlags
        Get
            Return meDocumentFlags
        End Get
        Set(ByVal Value As enumV4DocumentFlags)
            meDocumentFlags = Value
        End Set
    End Property

    Public Property Version() As Int32
        Get
            Return miVersion
        End Get
        Set(ByVal Value As Int32)
            miVersion = Value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return msFileName
        End Get
        Set(ByVal Value As String)
            ' Exactly 256 characters is accepted; PadRight then adds nothing and the whole field
            ' is written.
            If Value.Length > CV4ArchiveReaderWriter.FILENAME_LENGTH Then
                Throw New ArgumentException(String.Format("Filename '{0}' is longer than the allowed length of {1} characters.", Value, CV4ArchiveReaderWriter.FILENAME_LENGTH))
            End If
            msFileName = Value
        End Set
    End Property


    Public Property BusinessID() As String
        Get
            Return msBusinessID
        End Get
        Set(ByVal Value As String)
            If Value.Length > CV4ArchiveReaderWriter.BUSINESS_ID_LENGTH Then
                Throw New ArgumentException(String.Format("BusinessID '{0}' is longer than the allowed length of {1} characters.", Value, CV4ArchiveReaderWriter.BUSINESS_ID_LENGTH))
            End If
            msBusinessID = Value
        End Set
    End Property
    Public Property AddedBy() As String
        Get
            Return msAddedBy
        End Get
        Set(ByVal Value As String)
            If Value.Length > CV4ArchiveReaderWriter.ADDED_BY_LENGTH Then
                Throw New ArgumentException(String.Format("Added By '{0}' is longer than the allowed length of {1} characters.", Value, CV4ArchiveReaderWriter.ADDED_BY_LENGTH))
            End If
            msAddedBy = Value
        End Set
    End Property


End Class

Public Class CV4IndexEntry
    ''' <summary>
    ''' Byte offset of the document start indicator; 0 marks an unused slot.
    ''' </summary>
    Private mlDocumentPosition As Long
    Private meEntryFlags As enumV4EntryFlags
    Private miVersion As Int32
    ''' <summary>
    ''' A new entry carries 256 dashes and position 0; CreateIndexPage writes 100 of these, and
    ''' GetAllIndexPageEntries skips any slot whose position is still 0.
    ''' </summary>
    Private msFileName As String = New String("-"c, CV4ArchiveReaderWriter.FILENAME_LENGTH)

    Public Property DocumentPosition() As Long
        Get
            Return mlDocumentPosition
        End Get
        Set(ByVal Value As Long)
            mlDocumentPosition = Value
        End Set
    End Property

    Public Property EntryFlags() As enumV4EntryFlags
        Get
            Return meEntryFlags
        End Get
        Set(ByVal Value As enumV4EntryFlags)
            meEntryFlags = Value
        End Set
    End Property

    Public Property Version() As Int32
        Get
            Return miVersion
        End Get
        Set(ByVal Value As Int32)
            miVersion = Value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return msFileName
        End Get
        Set(ByVal Value As String)
            If Value.Length > CV4ArchiveReaderWriter.FILENAME_LENGTH Then
                Throw New ArgumentException(String.Format("Filename '{0}' is longer than the allowed length of {1} characters.", Value, CV4ArchiveReaderWriter.FILENAME_LENGTH))
            End If
            msFileName = Value
        End Set
    End Property

End Class


Public Enum enumV4DocumentFlags
    Compressed = 1
    Encrypted = 2
End Enum


Public Enum enumV4EntryFlags
    ''' <summary>
    ''' DeleteDocument ORs this bit into an entry and readers test it with And, leaving the document
    ''' bytes in place.
    ''' </summary>
    Deleted = 4
End Enum
