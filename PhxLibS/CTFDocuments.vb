' Keeps CTFDocument objects in a SortedList keyed by string, by default the item ID. The whole set
' moves through a CRPCBag as a count followed by one nested bag per document. Lookups and removals
' swallow errors instead of throwing.
Option Strict Off
Option Explicit On


Imports MelviVan

Public Class CTFDocuments
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Keys sort as strings, so an item ID of "10" comes before "9", and index access and
    ''' enumeration follow that order. Enumeration yields DictionaryEntry pairs, not documents.
    ''' </summary>
    Private mcolData As New SortedList
    Private mclsTFileSystem As CTFileSystem

    Sub New(ByVal clsTFileSystem As CTFileSystem)
        mclsTFileSystem = clsTFileSystem
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mcolData.GetEnumerator

    End Function
    ''' <summary>
    ''' Without a key the item ID is used, so two documents with the same ID, such as two with ID 0,
    ''' collide. A duplicate key makes SortedList throw, and that is turned into False.
    ''' </summary>
    Public Function Add(ByVal clsDoc As CTFDocument, Optional ByVal sKey As String = "") As Boolean

        Try
            If Len(sKey) > 0 Then
                mcolData.Add(sKey, clsDoc)
            Else
                mcolData.Add(clsDoc.TFItemID.ToString, clsDoc)
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function


    Public ReadOnly Property Count() As Long
        Get
            Count = mcolData.Count

        End Get
    End Property

    Public Default ReadOnly Property Item(ByVal sKey As String) As CTFDocument
        Get

            Try
                Item = mcolData(sKey)

            Catch ex As Exception
                Item = Nothing

            End Try
        End Get
    End Property
    ''' <summary>
    ''' An integer argument picks this position overload, so docs(5) is the sixth entry in key order
    ''' while docs("5") looks up the key. Out-of-range positions return Nothing.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal iIndex As Integer) As CTFDocument
        Get

            Try

                Item = mcolData.GetByIndex(iIndex)

            Catch ex As Exception
                Item = Nothing

            End Try
        End Get
    End Property
    Public Sub Remove(ByVal sKey As String)

        Try
            mcolData.Remove(sKey)

        Catch ex As Exception

        End Try
    End Sub
    Public Sub RemoveAt(ByVal lIndex As Long)

        Try
            mcolData.RemoveAt(lIndex)

        Catch ex As Exception

        End Try

    End Sub
    Public Sub Clear()
        mcolData.Clear()

    End Sub
    Public Function Contains(ByVal sKey As String) As Boolean

        Contains = mcolData.Contains(sKey)
    End Function
    Public Property RPCData() As CRPCBag
        Get
            Dim oData As New CRPCBag
            oData.AddLong(Count)
            For Each oDoc As CTFDocument In mcolData.Values
                oData.AddPropertyBag(oDoc.RPCData)
            Next
            RPCData = oData

        End Get

        Set(ByVal Value As CRPCBag)
            Dim lCount As Long
            Dim i As Long
            Dim oDoc As CTFDocument

            lCount = Value.GetLong

            ' Each unpacked document is bound to this collection's file system so its contents can
            ' load lazily, and is re-keyed by item ID. Existing entries are kept, and a duplicate
            ' ID is dropped through Add returning False.
            For i = 1 To lCount
                oDoc = New CTFDocument(mclsTFileSystem)
                oDoc.RPCData = Value.GetPropertyBag
                Add(oDoc)
            Next


        End Set
    End Property
End Class
