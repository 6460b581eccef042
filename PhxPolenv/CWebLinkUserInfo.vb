' Loads, carries and saves one employee's web-link logon for a policy: a username, a password, a
' separate progressive password and a group profile ID, stored under a user-info ID. The
' constructor takes the first row of sPOL_WebLink_GetUserInfo, RPCData moves all six fields
' through a bag, and Save passes them to sPOL_WebLink_SaveUserInfo. Apart from RPCData, only
' Username and the two passwords can be set after construction.
Imports MelviVan
Imports PhxLibS
Imports System.Data.SqlClient
Public Class CWebLinkUserInfo
  Private mshtEmployeeID As Short = 0
  Private miGroupProfileID As Integer = 0
  Private msPassword As String = ""
  Private msProgressivePassword As String = ""
  Private miUserInfoID As Integer = 0
  Private msUsername As String = ""

#Region "Initialization and Destruction"
  Public Sub New(ByVal clsAgency As CAgency, ByVal shtEmployeeID As Short, ByVal iPolicyID As Integer)
    Dim cmdUserInfo As New SqlCommand("sPOL_WebLink_GetUserInfo")
    Dim drUserInfo As SqlDataReader

    With cmdUserInfo
      .CommandType = CommandType.StoredProcedure
      .Parameters.Add(New SqlParameter("@EmployeeID", shtEmployeeID))
      .Parameters.Add(New SqlParameter("@PolicyID", iPolicyID))
    End With
    drUserInfo = clsAgency.DatabaseProxy.ExecuteReader(cmdUserInfo)

    Try
      With drUserInfo
        ' Only the first row is used. When no row comes back, every field keeps its default of 0
        ' or an empty string, EmployeeID included, so Save would then send user-info ID 0.
        If .Read() Then
          miUserInfoID = CData.GetInteger(drUserInfo, "WebLinkUserInfoID")
          miGroupProfileID = CData.GetInteger(drUserInfo, "Group_ProfileID")
          mshtEmployeeID = shtEmployeeID
          msUsername = CData.GetString(drUserInfo, "LogonID")
          msPassword = CData.GetString(drUserInfo, "LogonPwd")
          msProgressivePassword = CData.GetString(drUserInfo, "ProgressivePwd")
        End If
      End With
    Finally
      ' The reader is disposed even if reading a column throws.
      If drUserInfo IsNot Nothing Then DirectCast(drUserInfo, IDisposable).Dispose()
    End Try
  End Sub

  Public Sub New(ByVal clsBag As CRPCBag)
    Me.RPCData = clsBag
  End Sub
#End Region

  Public ReadOnly Property EmployeeID() As Short
    Get
      Return mshtEmployeeID
    End Get
  End Property

  Public ReadOnly Property GroupProfileID() As Integer
    Get
      Return miGroupProfileID
    End Get
  End Property

  Public Property Password() As String
    Get
      Return msPassword
    End Get
    Set(ByVal value As String)
      msPassword = value
    End Set
  End Property

  Public Property ProgressivePassword() As String
    Get
      Return msProgressivePassword
    End Get
    Set(ByVal value As String)
      msProgressivePassword = value
    End Set
  End Property

  Public Property RPCData() As CRPCBag
    Get
      Dim clsBag As New CRPCBag

      ' The write order must match the setter's read order exactly; moving one field shifts every
      ' field after it.
      clsBag.AddLong(miUserInfoID)
      clsBag.AddLong(miGroupProfileID)
      ' The Short employee ID travels as an integer and is read back with GetInteger.
      clsBag.AddInteger(mshtEmployeeID)
      clsBag.AddString(msUsername)
      clsBag.AddString(msPassword)
      clsBag.AddString(msProgressivePassword)
      Return clsBag
    End Get
    Set(ByVal clsBag As CRPCBag)
      miUserInfoID = clsBag.GetLong
      miGroupProfileID = clsBag.GetLong
      mshtEmployeeID = clsBag.GetInteger
      msUsername = clsBag.GetString
      msPassword = clsBag.GetString
      msProgressivePassword = clsBag.GetString
    End Set
  End Property

  Public Property Username() As String
    Get
      Return msUsername
    End Get
    Set(ByVal value As String)
      msUsername = value
    End Set
  End Property

  ''' <summary>
  ''' Any failure, from building the command to executing it, returns False and discards the
  ''' exception, so callers get no error detail.
  ''' </summary>
  Public Function Save(ByVal clsAgency As CAgency) As Boolean
    Dim cmdSave As SqlCommand

    Try
      cmdSave = New SqlCommand("sPOL_WebLink_SaveUserInfo")
      With cmdSave
        .CommandType = CommandType.StoredProcedure
        .Parameters.Add(New SqlParameter("@WebLinkUserInfoID", miUserInfoID))
        .Parameters.Add(New SqlParameter("@Group_ProfileID", miGroupProfileID))
        .Parameters.Add(New SqlParameter("@EmployeeID", mshtEmployeeID))
        .Parameters.Add(New SqlParameter("@LogonID", msUsername))
        .Parameters.Add(New SqlParameter("@LogonPwd", msPassword))
        .Parameters.Add(New SqlParameter("@ProgressivePwd", msProgressivePassword))
      End With
      clsAgency.DatabaseProxy.ExecuteNonQuery(cmdSave)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function
End Class
