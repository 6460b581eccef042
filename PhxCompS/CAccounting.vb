' Declares part of a partial handler class that keeps the agency, entity ID and employee ID passed
' to its constructor, and a state string that only this class can read or set.
Imports PhxLibS
Imports System.Data.SqlClient

Partial Public Class CAccounting
    Implements PhxLibS.IPhxHandler


    ' Constants


    Private Const OBJTYPE As Integer = 11000
    Private Const CLASS_NAME As String = "CAccounting"


    ' Attributes


    Private mclsLog As New MelviVan.CLog(Me.GetType)
    Private mclsAgency As PhxLibS.CAgency
    Private msState As String
    Private miEntityID As Integer
    Private miEmployeeID As Integer


    ' Public Subroutines


    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Calls the parameterless constructor first, then stores the three arguments; if that
    ''' constructor is used alone, the agency stays Nothing and both IDs stay zero.
    ''' </summary>
    Public Sub New(ByVal clsAgency As PhxLibS.CAgency, _
                ByVal iEntityID As Integer, ByVal iEmployeeID As Integer)
        Me.New()
        mclsAgency = clsAgency
        miEntityID = iEntityID
        miEmployeeID = iEmployeeID
    End Sub


    ' Private Properties


    Private Property State() As String
        Get
            Return msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property


End Class
