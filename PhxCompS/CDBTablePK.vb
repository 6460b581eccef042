Option Explicit On
Option Strict On

''' <summary>
''' One old-to-new key pair, packed into its own bag when sent between processes.
''' </summary>
Public Class CDBTablePK
    Private mlOriginalPK As Integer
    Private miNewPK As Integer

    'default initializer
    Public Sub New()
        'Make the call to the BASE class to get any BASE stuff initialized in order
        MyBase.New()
    End Sub

    'initialize value overload
    Public Sub New(ByVal lOriginalPK As Integer, ByVal iNewPK As Integer)
        'Make the call to the BASE class to get any BASE stuff initialized in order
        MyBase.New()

        mlOriginalPK = lOriginalPK
        miNewPK = iNewPK
    End Sub

    Public Property OriginalPK() As Integer
        Get
            OriginalPK = mlOriginalPK
        End Get
        Set(ByVal Value As Integer)
            mlOriginalPK = Value
        End Set
    End Property
    Public Property NewPK() As Integer
        Get
            NewPK = miNewPK
        End Get
        Set(ByVal Value As Integer)
            miNewPK = Value
        End Set
    End Property

    Public Property RPCData() As MelviVan.CRPCBag
        Get

            Dim oBag As New MelviVan.CRPCBag

            ' The old key goes first and the new key second. The setter reads them in the same
            ' order, so changing only one side swaps the two keys.
            oBag.AddLong(mlOriginalPK)
            oBag.AddLong(miNewPK)

            Return oBag

        End Get
        Set(ByVal Value As MelviVan.CRPCBag)

            mlOriginalPK = Value.GetLong
            miNewPK = Value.GetLong

        End Set
    End Property

End Class
