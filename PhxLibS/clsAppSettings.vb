' Serves reads, writes, deletions and bulk listings of application settings for an agency, through
' stored procedures run against the agency's DatabaseProxy. HandleCall is the remote entry point:
' it decodes the path, context level and context key from the request parameters, calls one
' private helper and encodes the outcome into a CPhxParam. CAppSetting is a plain record filled
' from a data reader and used only by the bulk listing. Server code reads settings through the
' default Value property, which tries the Enterprise level first and then the default level. The
' agency must be set, by HandleCall or the Agency property, before any lookup.
Imports MelviVan
Imports System.Data
Imports System.Data.SqlClient

<CLSCompliant(False)> _
Public Class CAppSetting

  Private meContextLevel As CAppSettings.enumAppSettingContextLevel
  Private miContextKey As Integer
  Private msPath As String
  Private msValue As String

  Public Sub New()
  End Sub

  Public Property ContextLevel() As CAppSettings.enumAppSettingContextLevel
    Get
      Return meContextLevel
    End Get
    Set(ByVal value As CAppSettings.enumAppSettingContextLevel)
      meContextLevel = value
    End Set
  End Property

  Public Property ContextKey() As Integer
    Get
      Return miContextKey
    End Get
    Set(ByVal value As Integer)
      miContextKey = value
    End Set
  End Property

  Public Property Path() As String
    Get
      Return msPath
    End Get
    Set(ByVal value As String)
      msPath = value
    End Set
  End Property

  Public Property Value() As String
    Get
      Return msValue
    End Get
    Set(ByVal value As String)
      msValue = value
    End Set
  End Property

  ''' <summary>
  ''' Columns are found by name, so their order in the result set does not matter. The integer level
  ''' is cast to the enum without a check, so an undefined value such as 3 is kept as is.
  ''' </summary>
  Public Shared Function LoadFromDataReader(ByVal clsReader As IDataReader) As CAppSetting
    Dim clsSetting As New CAppSetting()

    Dim i As Integer

    i = clsReader.GetOrdinal("ContextLevel")
    clsSetting.ContextLevel = CType(clsReader.GetInt32(i), CAppSettings.enumAppSettingContextLevel)
    i = clsReader.GetOrdinal("ContextKey")
    clsSetting.ContextKey = clsReader.GetInt32(i)
    i = clsReader.GetOrdinal("Path")
    clsSetting.Path = clsReader.GetString(i)
    i = clsReader.GetOrdinal("Value")
    clsSetting.Value = clsReader.GetString(i)

    Return clsSetting
  End Function


  ''' <summary>
  ''' All three ids are sent as Int parameters. One CAppSetting is built per result row, in the
  ''' order the procedure returns them.
  ''' </summary>
  Public Shared Function RetrieveAllSettings(ByVal clsDatabase As CDatabase, _
                                             ByVal iEnterpriseId As Integer, _
                                             ByVal iBranchId As Integer, _
                                             ByVal iEmployeeId As Integer) _
                                             As IList(Of CAppSetting)
    Dim cmd As New SqlCommand("EXEC sXE_GetAllSettings @EnterpriseId, " & _
                                                       "@BranchId, @EmployeeId")
    Dim prm As SqlParameter
    prm = cmd.Parameters.Add("@EnterpriseId", SqlDbType.Int)
    prm.Value = iEnterpriseId
    prm = cmd.Parameters.Add("@BranchId", SqlDbType.Int)
    prm.Value = iBranchId
    prm = cmd.Parameters.Add("@EmployeeId", SqlDbType.Int)
    prm.Value = iEmployeeId
    Dim lstSettings As New List(Of CAppSetting)
    Using reader As IDataReader = clsDatabase.ExecuteReader(cmd)
      While reader.Read()
        Dim setting As CAppSetting = LoadFromDataReader(reader)
        lstSettings.Add(setting)
      End While
    End Using
    Return lstSettings
  End Function
End Class

Public Class CAppSettings
    Implements IPhxHandler

  ''' <summary>
  ''' Each level is a distinct power of two, so levels combine as bit flags. clAll is 2^15 - 1 =
  ''' 32767, which sets the low 15 bits and so covers every level listed here.
  ''' </summary>
  Public Enum enumAppSettingContextLevel
    clDefault = 1
    clApplication = 2
    clEnterprise = 4
    clBranch = 8
    clMachine = 16
    clUser = 32
    clAll = CInt(2 ^ 15 - 1)
  End Enum

  Public Enum enumAppSettingSearchMethod
    smLowToHigh
    smHighToLow
  End Enum

  ''' <summary>
  ''' Values compared against CPhxMethod.MethodType in HandleCall.
  ''' </summary>
  Private Enum enumMethodType
    efunc_GetSetting = 1
    efunc_SetSetting = 2
    efunc_DeleteSetting = 3
    efunc_GetAllSettings = 4
  End Enum

  Private Const OBJTYPE As Integer = 17000
  Private Const CLASS_NAME As String = "CAppSettings"

  ''' <summary>
  ''' Prefixes on the reply to a single read. A found empty value is sent as "+" and a miss as "-",
  ''' so the caller can tell the two apart.
  ''' </summary>
  Private Const DATA_FOUND_KEY As String = "+"
  Private Const DATA_NOTFOUND_KEY As String = "-"

  Private Const PROC_GET As String = "sXE_GetSetting"
  Private Const PROC_SET As String = "sXE_SetSetting"

  ' This is simply a place holder right now.  It can be expanded?
  Private Const DEFAULT_CONTEXT As Integer = -1

  Private mclsAgency As CAgency
  Private mclsLog As CLog

  Public Property Agency() As CAgency
    Get
      Return mclsAgency
    End Get
    Set(ByVal Value As CAgency)
      mclsAgency = Value
    End Set
  End Property

  ''' <summary>
  ''' Arguments are read from parameter slot 2 onward, and slot 1 is reset to an empty string once a
  ''' case finishes. The agency passed in replaces the stored one, so later Value reads use it too.
  ''' Any failure, an unknown method included, is rethrown as a new Exception whose message carries
  ''' the class name and the original message, with no inner exception attached.
  ''' </summary>
  Public Function HandleCall(bytPhxReq() As Byte, _
                             clsCommandInfo As CPhxMethod, _
                             clsAgency As CAgency, _
                             iEmployeeId As Integer) As CPhxParam Implements IPhxHandler.HandleCall

    Dim clsPhxParam As New CPhxParam
    Dim sPath As String
    Dim iContextLevel As Integer
    Dim iContextKey As Integer

    mclsAgency = clsAgency

    Try
      With clsCommandInfo
        Select Case .MethodType
          Case CAppSettings.enumMethodType.efunc_GetSetting
            sPath = CType(.Params(2).DeSerializeParamData(False), String)
            iContextLevel = CType(.Params(3).DeSerializeParamData(False), Integer)
            iContextKey = CType(.Params(4).DeSerializeParamData(False), Integer)
            Dim sOutputValue As String = ""
            ' A found value is sent with the "+" prefix, so a stored "abc" goes out as "+abc".
            If GetSettingInternal(sPath, iContextLevel, iContextKey, sOutputValue) Then
              clsPhxParam.SerializeStringParam(DATA_FOUND_KEY & sOutputValue)
            Else
              clsPhxParam.SerializeStringParam(DATA_NOTFOUND_KEY)
            End If

          Case CAppSettings.enumMethodType.efunc_SetSetting
            sPath = CType(.Params(2).DeSerializeParamData(False), String)
            iContextLevel = CType(.Params(3).DeSerializeParamData(False), Integer)
            iContextKey = CType(.Params(4).DeSerializeParamData(False), Integer)
            Dim sValue As String = CType(.Params(5).DeSerializeParamData(False), String)
            SetSettingInternal(sPath, iContextLevel, iContextKey, sValue)
            ' Set and delete reply with the integer 1 whenever the procedure call returns without
            ' error.
            clsPhxParam.SerializeIntegerParam(1)

          Case CAppSettings.enumMethodType.efunc_DeleteSetting
            sPath = CType(.Params(2).DeSerializeParamData(False), String)
            iContextLevel = CType(.Params(3).DeSerializeParamData(False), Integer)
            iContextKey = CType(.Params(4).DeSerializeParamData(False), Integer)
            DeleteSettingInternal(sPath, iContextLevel, iContextKey)
            clsPhxParam.SerializeIntegerParam(1)

          Case CAppSettings.enumMethodType.efunc_GetAllSettings
            Dim iEnterpriseId, iBranchId, iSettingEmployeeId As Integer
            iEnterpriseId = CType(.Params(2).DeSerializeParamData(False), Integer)
            iBranchId = CType(.Params(3).DeSerializeParamData(False), Integer)
            iSettingEmployeeId = CType(.Params(4).DeSerializeParamData(False), Integer)
            Dim resultBag As CRPCBag = GetAllSettings(iEnterpriseId, iBranchId, iSettingEmployeeId)
            clsPhxParam.SerializeRPCBag(resultBag)

          Case Else
            ' The number is computed before concatenation, so ObjType 17 with MethodType 9 reports
            ' 17009.
            Throw New Exception("Not implemented MethodRef: " & .ObjType * 1000 + .MethodType)
        End Select

        .Params(1).SerializeStringParam("")
        Return clsPhxParam
      End With

    Catch ex As Exception
      Throw New Exception("CAppSettings: " & ex.Message)
    End Try

  End Function


  ''' <summary>
  ''' Reads only the first column of the first row. On a miss, sOutputValue is reset to an empty
  ''' string, so the caller's starting value never leaks through. Database errors are rethrown as
  ''' one Exception whose message includes the full original text.
  ''' </summary>
  Private Function GetSettingInternal(ByVal sPath As String, _
                                      ByVal eLevel As Integer, _
                                      ByVal iContextKey As Integer, _
                                      ByRef sOutputValue As String) As Boolean

    Try
      Dim cmd As New SqlCommand(PROC_GET)
      cmd.CommandType = CommandType.StoredProcedure
      With cmd
        .Parameters.AddWithValue("@ContextLevel", eLevel)
        .Parameters.AddWithValue("@ContextKey", iContextKey)
        .Parameters.AddWithValue("@Path", sPath)
      End With

      Using oReader As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
        If oReader.Read Then
          sOutputValue = oReader.GetString(0)
          Return True
        Else
          sOutputValue = ""
          Return False
        End If
      End Using

    Catch ex As Exception
      Throw New Exception("CAppSettings.GetSettingInternal: Unable to get setting value:" & vbNewLine & ex.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Writes through the set procedure. AddWithValue infers each parameter type from the value
  ''' passed.
  ''' </summary>
  Private Sub SetSettingInternal(ByVal sPath As String, _
                                 ByVal eLevel As Integer, _
                                 ByVal iContextKey As Integer, _
                                 ByVal sValue As String)
    Try
      Dim cmd As New SqlCommand(PROC_SET)
      cmd.CommandType = CommandType.StoredProcedure
      With cmd
        .Parameters.AddWithValue("@ContextLevel", eLevel)
        .Parameters.AddWithValue("@ContextKey", iContextKey)
        .Parameters.AddWithValue("@Path", sPath)
        .Parameters.AddWithValue("@Value", sValue)
      End With
      mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

    Catch ex As Exception
      Throw New Exception("CAppSettings.SetSettingInternal: Error setting application value:" & vbNewLine & ex.ToString)
    End Try

  End Sub

  ''' <summary>
  ''' Deletion reuses the set procedure and passes a database null as the value.
  ''' </summary>
  Private Sub DeleteSettingInternal(ByVal sPath As String, _
                                    ByVal eLevel As Integer, _
                                    ByVal iContextKey As Integer)
    Try
      Dim cmd As New SqlCommand(PROC_SET)
      cmd.CommandType = CommandType.StoredProcedure
      With cmd
        .Parameters.AddWithValue("@ContextLevel", eLevel)
        .Parameters.AddWithValue("@ContextKey", iContextKey)
        .Parameters.AddWithValue("@Path", sPath)
        .Parameters.AddWithValue("@Value", DBNull.Value)
      End With
      mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

    Catch ex As Exception
      Throw New Exception("CAppSettings.SetSettingInternal: Error setting application value:" & vbNewLine & ex.ToString)
    End Try

  End Sub

  ''' <summary>
  ''' Bag layout is the setting count first, then four entries per setting: level, key, path, value.
  ''' Two settings give 1 + 2 × 4 = 9 entries.
  ''' </summary>
  Private Function GetAllSettings(ByVal iEnterpriseId As Integer, _
                                  ByVal iBranchId As Integer, _
                                  ByVal iEmployeeId As Integer) As CRPCBag

    Dim resultBag As New CRPCBag

    Dim lstSettings As IList(Of CAppSetting) = _
      CAppSetting.RetrieveAllSettings(mclsAgency.DatabaseProxy, _
                                            iEnterpriseId, _
                                            iBranchId, _
                                            iEmployeeId)
    resultBag.AddLong(lstSettings.Count)
    For Each setting As CAppSetting In lstSettings
      resultBag.AddLong(CInt(setting.ContextLevel))
      resultBag.AddLong(setting.ContextKey)
      resultBag.AddString(setting.Path)
      resultBag.AddString(setting.Value)
    Next

    Return resultBag

  End Function

  Public Sub New()
    mclsLog = New CLog(Me.GetType(), "ENTERPRISE")
  End Sub

  ''' <summary>
  ''' Only Enterprise is supported and maps to key 1; every other level throws.
  ''' </summary>
  Private Function GetContextKeyForLevel(ByVal eLevel As enumAppSettingContextLevel) As Integer

    Select Case eLevel
      Case CAppSettings.enumAppSettingContextLevel.clEnterprise
        Return 1
      Case Else
        Throw New Exception("This context level is currently not supported. The only currently supported context level is Enterprise.")

    End Select

  End Function

  ''' <summary>
  ''' Looks the path up at Enterprise level with key 1. If that misses, it retries at clDefault with
  ''' DEFAULT_CONTEXT; if both miss, it logs a warning and returns an empty string. Needs the agency
  ''' set first, since the lookups run on its DatabaseProxy.
  ''' </summary>
  Default Public ReadOnly Property Value(ByVal sPath As String) As String
    Get
      Dim bResult As Boolean
      Dim sOutputValue As String = ""

      Dim eLevel As enumAppSettingContextLevel = CAppSettings.enumAppSettingContextLevel.clEnterprise
      Dim iContextKey As Integer = GetContextKeyForLevel(eLevel)
      bResult = GetSettingInternal(sPath, eLevel, iContextKey, sOutputValue)

      If Not bResult Then
        ' Try to get the default value for this setting path.
        bResult = GetSettingInternal(sPath, enumAppSettingContextLevel.clDefault, _
                                     DEFAULT_CONTEXT, sOutputValue)
        If Not bResult Then
          mclsLog.LogWarn("Warning: server app settings asked for path {" & sPath & _
                          "} which has no default value in PHXSYS.")
        End If
      End If
      Return sOutputValue
    End Get
  End Property

  Public ReadOnly Property IntValue(ByVal sPath As String) As Integer
    Get
      Dim iValue As Integer
      ' A missing or non-numeric setting yields 0, because TryParse leaves its output at zero on
      ' failure.
      Integer.TryParse(Me(sPath), iValue)
      Return iValue
    End Get
  End Property

  Public ReadOnly Property FlagValue(ByVal sPath As String) As Boolean
    Get
      ' Only the exact text "1" is true; "true", " 1" and an empty string all give False.
      Dim sValue As String = Me(sPath)
      If sValue = "1" Then
        Return True
      Else
        Return False
      End If

    End Get
  End Property

End Class
