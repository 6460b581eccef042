' Flag values for version 3 index entries and document headers.
Option Explicit On
Option Strict On

Public Enum enumV3EntryFlags
    Deleted = 4
End Enum


'Document flags
Public Enum enumV3DocumentFlags
    None = 0
    Compressed = 1
    Encrypted = 2
End Enum
