' Holds a vehicle's XSETID together with a state code string as two plain read/write properties,
' with no checks or other behaviour.
Option Explicit On
Option Strict On
Public Class VehicleStateInfo

    Private iXSETID As Integer
    Private sStateCd As String

    Public Property XSETID() As Integer
        Get
            Return iXSETID
        End Get
        Set(ByVal value As Integer)
            iXSETID = value
        End Set
    End Property

    Public Property StateCd() As String
        Get
            Return sStateCd
        End Get
        Set(ByVal value As String)
            sStateCd = value
        End Set
    End Property

End Class
