''' <summary>
''' Wraps a Collection of CNameValuePair objects keyed by name. Add builds a pair and stores it
''' under Name, so a repeated name raises, and Item and Remove accept either that name or a 1-based
''' position.
''' </summary>
Public Class CNameValuePairCollection
    Private mintCollection As Collection

    Public Sub New()
        mintCollection = New Collection

    End Sub

    Public Function Count() As Long
        Return mintCollection.Count
    End Function

    Public Sub Add(ByVal Name As String, ByVal Value As Object)
        Dim nvp As New CNameValuePair
        With nvp
            .Name = Name
            .Value = Value
        End With
        mintCollection.Add(nvp, Name)
    End Sub

    Public Sub Remove(ByVal Index As Object)
        mintCollection.Remove(Index)
    End Sub

    Public Function Item(ByVal Index As Object) As CNameValuePair
        Return mintCollection.Item(Index)
    End Function

End Class
