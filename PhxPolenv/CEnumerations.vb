''' <summary>
''' Groups one enumeration of four levels, valued zero through three.
''' </summary>
Public Class CEnumerations
    Public Enum enumIndentionLevel
        Level0 = 0
        Level1 = 1
        Level2 = 2
        Level3 = 3
    End Enum
End Class
