Option Explicit On
Option Strict On

''' <summary>
''' Keyed by the old key, so each old key maps to exactly one new key.
''' </summary>
Public Class CDBTablePKs
    Inherits System.Collections.Generic.Dictionary(Of Integer, CDBTablePK)
    ''' <summary>
    ''' A repeated iOldKey throws, as Dictionary.Add does.
    ''' </summary>
    Public Overloads Sub Add(ByVal iOldKey As Integer, ByVal iNewKey As Integer)
        Dim oPK As CDBTablePK
        oPK = New CDBTablePK(iOldKey, iNewKey)
        Me.Add(iOldKey, oPK)
    End Sub
    Public Property RPCData() As MelviVan.CRPCBag
        Get

            Dim oBag As New MelviVan.CRPCBag
            Dim oChild As CDBTablePK

            '---------------------------------------------------
            'add the children
            '---------------------------------------------------
            oBag.AddLong(Me.Count)

            ' The count goes in first and each pair's bag after it, and the setter reads them back
            ' in that order.
            For Each oChild In Me.Values
                oBag.AddPropertyBag(oChild.RPCData)
            Next oChild

            Return oBag

        End Get
        Set(ByVal Value As MelviVan.CRPCBag)

            Dim lIndex As Long
            Dim lRecCount As Long
            Dim oChild As CDBTablePK

            '-------------------------------------------------------
            'get the number of children in the bag and init
            '-------------------------------------------------------
            lRecCount = Value.GetLong

            '-----------------------------------------------------------------------------
            'loop thru all the child bags and read them into their objects
            '-----------------------------------------------------------------------------
            For lIndex = 1 To lRecCount
                'read the data
                oChild = New CDBTablePK
                ' Read entries join whatever is already held rather than replacing it, so an old
                ' key that is already present, or sent twice, throws. A count of zero adds
                ' nothing.
                oChild.RPCData = Value.GetPropertyBag
                'add it to the collection
                Me.Add(oChild.OriginalPK, oChild)
            Next lIndex

        End Set
    End Property

End Class
