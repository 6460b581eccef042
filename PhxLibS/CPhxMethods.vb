''' <summary>
''' Holds CPhxMethod objects with 1-based positions: Remove and Item subtract one before reaching
''' the underlying 0-based list, so index 1 is the first method, and Remove rejects any index
''' outside 1 to Count.
''' </summary>
Public Class CPhxMethods
    Inherits CollectionBase

    Public Sub Add(ByVal clsMethod As CPhxMethod)
        List.Add(clsMethod)
    End Sub

    Public Sub Remove(ByVal index As Integer)
        If index > Count Or index < 1 Then
            Throw New Exception("Index not valid!")
        End If
        List.RemoveAt(index - 1)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As CPhxMethod
        Get
            Return CType(List.Item(index - 1), CPhxMethod)
        End Get
    End Property
End Class
