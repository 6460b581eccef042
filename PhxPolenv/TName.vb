' Keeps the raw parts of a name together with its type. Each getter trims its part to a maximum
' length that depends on that type. NameType and the one-letter NameTCd code both read and write
' the same type field. A type that a part's getter does not handle returns Nothing for that part,
' while Unknown returns the stored text untrimmed. Setters always store the full value, so the
' trimming happens only when a part is read.
Option Strict On
Option Explicit On
Public Structure TName
    Private meNameType As enumNameTCd
    Private msPrefix As String
    Private msFName As String
    Private msMName As String
    Private msLName As String
    Private msSortName As String

    Public Property NameType() As enumNameTCd
        Get
            Return meNameType
        End Get
        Set(ByVal Value As enumNameTCd)
            meNameType = Value
        End Set
    End Property

    Public Property NameTCd() As String
        Get
            Select Case meNameType
                Case enumNameTCd.Personal
                    Return "P"
                Case enumNameTCd.Commercial
                    Return "C"
                Case enumNameTCd.Family
                    Return "F"
                Case enumNameTCd.Generic
                    Return "G"
                Case Else
                    Return ""
            End Select
        End Get
        Set(ByVal Value As String)
            ' Only "P", "C", "G" and "F" are recognized, and the match is case-sensitive. Any
            ' other code, including "p", sets Unknown, which the getter above turns into "".
            Select Case Value
                Case "P"
                    meNameType = enumNameTCd.Personal
                Case "C"
                    meNameType = enumNameTCd.Commercial
                Case "G"
                    meNameType = enumNameTCd.Generic
                Case "F"
                    meNameType = enumNameTCd.Family
                Case Else
                    meNameType = enumNameTCd.Unknown
            End Select
        End Set
    End Property

    Public Property FName() As String
        Get
            ' Each type has its own limit; Personal keeps 16 characters, so a 20-character first
            ' name is read back as its first 16.
            Select Case meNameType
                Case enumNameTCd.Personal
                    Return StringPart(msFName, 16)
                Case enumNameTCd.Commercial
                    Return StringPart(msFName, 51)
                Case enumNameTCd.Family
                    Return StringPart(msFName, 27)
                Case enumNameTCd.Generic
                    Return StringPart(msFName, 30)
                Case enumNameTCd.Unknown
                    Return msFName
            End Select
        End Get
        Set(ByVal Value As String)
            msFName = Value
        End Set
    End Property

    Public Property MName() As String
        Get
            ' Only the Personal and Unknown types expose a middle name; Commercial, Family and
            ' Generic read it as Nothing.
            Select Case meNameType
                Case enumNameTCd.Personal
                    Return StringPart(msMName, 11)
                Case enumNameTCd.Unknown
                    Return msMName
            End Select
        End Get
        Set(ByVal Value As String)
            msMName = Value
        End Set
    End Property

    Public Property LName() As String
        Get
            Select Case meNameType
                Case enumNameTCd.Personal
                    Return StringPart(msLName, 20)
                Case enumNameTCd.Family
                    Return StringPart(msLName, 20)
                Case enumNameTCd.Unknown
                    Return msLName
            End Select
        End Get
        Set(ByVal Value As String)
            msLName = Value
        End Set
    End Property

    Public Property Prefix() As String
        Get
            Select Case meNameType
                Case enumNameTCd.Personal
                    Return StringPart(msPrefix, 8)
                Case enumNameTCd.Family
                    Return StringPart(msPrefix, 8)
                Case enumNameTCd.Unknown
                    Return msPrefix
            End Select
        End Get
        Set(ByVal Value As String)
            msPrefix = Value
        End Set
    End Property

    Public Property SortName() As String
        Get
            ' Only the Commercial and Unknown types return a sort name; every other type reads it
            ' as Nothing.
            Select Case meNameType
                Case enumNameTCd.Commercial
                    Return StringPart(msSortName, 8)
                Case enumNameTCd.Unknown
                    Return msSortName
            End Select
        End Get
        Set(ByVal Value As String)
            msSortName = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first iLength characters. A shorter string comes back whole, and Nothing stays
    ''' Nothing instead of throwing.
    ''' </summary>
    Private Function StringPart(ByVal sString As String, ByVal iLength As Integer) As String
        If sString Is Nothing Then Return Nothing
        If iLength > sString.Length Then iLength = sString.Length
        Return sString.Substring(0, iLength)
    End Function

End Structure
