Imports MelviVan
Imports PhxLibS
Imports TalleVo
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Holds one company folder's download details. The file list is fixed when the object is built, so
''' files that arrive later are not seen until a new instance is created.
''' </summary>
Public Class CCompanyGroupFileInfo
    Public ReadOnly Property DownloadEnabled() As Boolean
        Get
            Return mbDownloadEnabled
        End Get
    End Property

    Public ReadOnly Property CompanyCode() As String
        Get
            Return Me.msCompanyCode
        End Get
    End Property
    Public ReadOnly Property CompanyGroupName() As String
        Get
            Return Me.msCompanyGroupName
        End Get
    End Property
    Public ReadOnly Property CompanyGroupId() As Integer
        Get
            Return Me.mnCompanyGroupId
        End Get
    End Property

    Public ReadOnly Property Files() As String()
        Get
            Return Me.msarrFiles
        End Get
    End Property
    Public ReadOnly Property WorkingFolder() As String
        Get
            Return Me.msDirectoryName
        End Get
    End Property
    Public ReadOnly Property ErrorFolder() As String
        Get
            Return Me.msErrorFolder
        End Get
    End Property
    Public ReadOnly Property ArchiveFolder() As String
        Get
            Return Me.msArchiveFolder
        End Get
    End Property
    Public Sub New(ByVal bDownloadEnabled As Boolean, ByVal sCompanyCode As String, ByVal sCompanyGroupName As String, ByVal nCompanyGroupId As Integer, ByVal sDirectoryName As String, ByVal sArchiveFolder As String, ByVal sErrorFolder As String)
        mbDownloadEnabled = bDownloadEnabled
        Me.msCompanyCode = sCompanyCode
        Me.msCompanyGroupName = sCompanyGroupName
        Me.mnCompanyGroupId = nCompanyGroupId
        Me.msDirectoryName = sDirectoryName
        Me.msErrorFolder = sErrorFolder
        Me.msArchiveFolder = sArchiveFolder
        ' The working folder is created when it is missing, so GetFiles below does not fail on a
        ' company folder that has no Working subfolder yet.
        If Not System.IO.Directory.Exists(msDirectoryName) Then
            System.IO.Directory.CreateDirectory(msDirectoryName)
        End If
        ' GetFiles takes a snapshot of the files present at this moment; subfolders are not
        ' included.
        msarrFiles = System.IO.Directory.GetFiles(msDirectoryName)
    End Sub
    Private msCompanyCode As String
    Private msCompanyGroupName As String
    Private mnCompanyGroupId As Integer
    Private msDirectoryName As String
    Private msarrFiles() As String
    Private msErrorFolder As String
    Private msArchiveFolder As String
    Private mnEmployeeId As Integer
    Private mbDownloadEnabled As Boolean
End Class

Public Class CCompanyGroupFileInfoCollection
    Inherits Generic.List(Of CCompanyGroupFileInfo)
    ''' <summary>
    ''' The caller passes the error folder before the archive folder, and this method swaps them
    ''' into the order the constructor expects.
    ''' </summary>
    Friend Overloads Sub Add(ByVal bDownloadEnabled As Boolean, ByVal sCompanyCode As String, ByVal sCompanyGroupName As String, ByVal nCompanyGroupId As Integer, ByVal sDirectoryName As String, ByVal sErrorFolder As String, ByVal sArchiveFolder As String)
        Add(New CCompanyGroupFileInfo(bDownloadEnabled, sCompanyCode, sCompanyGroupName, nCompanyGroupId, sDirectoryName, sArchiveFolder, sErrorFolder))
    End Sub
   
    ''' <summary>
    ''' Builds one entry for every subfolder of the agency's Download folder, whether or not the
    ''' database knows that company.
    ''' </summary>
    Public Sub Initialize(ByVal clsAgency As CAgency)
        Dim iIndex As Integer
        Dim sCompanyCode As String
        Dim sCompanyGroupName As String
        Dim nCompanyGroupId As Integer
        Dim bDownloadEnabled As Boolean
        Dim sArchiveFolder As String
        Dim sWorkingFolder As String
        Dim sErrorFolder As String
        Dim clsSQLCommand As SqlCommand
        Dim clsReader As SqlDataReader
        Dim arrsDirectories() As String
        Dim sDownloadFolder As String
        sDownloadFolder = clsAgency.ResolvePath("Download")
        arrsDirectories = System.IO.Directory.GetDirectories(sDownloadFolder)
        For iIndex = 0 To arrsDirectories.Length - 1
            ' The subfolder's own name serves as the company code, which is also the key passed to
            ' the stored procedure.
            sCompanyCode = System.IO.Path.GetFileName(arrsDirectories(iIndex))
            sWorkingFolder = System.IO.Path.Combine(arrsDirectories(iIndex), "Working")
            sErrorFolder = System.IO.Path.Combine(arrsDirectories(iIndex), "Error")
            ' Error and archive paths get a subfolder named after today's date in yyyyMMdd form.
            ' For a company folder ABC, that gives ABC\Error\<yyyyMMdd> and
            ' ABC\Archive\<yyyyMMdd>. These two folders are not created here.
            sErrorFolder = System.IO.Path.Combine(sErrorFolder, Date.Today.ToString("yyyyMMdd"))
            sArchiveFolder = System.IO.Path.Combine(arrsDirectories(iIndex), "Archive")
            sArchiveFolder = System.IO.Path.Combine(sArchiveFolder, Date.Today.ToString("yyyyMMdd"))
            clsSQLCommand = New SqlClient.SqlCommand("exec dbo.sPOL_GetCompanyGroupDetails @CSetID")
            clsSQLCommand.Parameters.AddWithValue("@CSetID", CType(sCompanyCode, Object))
            'query database for company group info
            clsReader = clsAgency.DatabaseProxy.ExecuteReader(clsSQLCommand)

            Using clsReader
                ' Only the first returned row is used. A NULL in any of the three columns makes
                ' the typed Get call throw.
                If clsReader.Read Then
                    sCompanyGroupName = clsReader.GetString(clsReader.GetOrdinal("GroupCompanyName"))
                    nCompanyGroupId = clsReader.GetInt32(clsReader.GetOrdinal("Group_ProfileID"))
                    bDownloadEnabled = clsReader.GetBoolean(clsReader.GetOrdinal("DownloadActiveInd"))
                    Add(bDownloadEnabled, sCompanyCode, sCompanyGroupName, nCompanyGroupId, sWorkingFolder, sErrorFolder, sArchiveFolder)
                Else
                    ' A company unknown to the database is still listed, but with download
                    ' disabled, an empty group name and group id 0.
                    Add(False, sCompanyCode, "", 0, sWorkingFolder, sErrorFolder, sArchiveFolder)
                End If
            End Using
        Next
    End Sub
End Class
    ''' <summary>
    ''' Dictionary of table updates keyed by each update's Name, so two updates with the same name
    ''' cannot both be held.
    ''' </summary>
    Public Class CDBTableUpdates
    Inherits Dictionary(Of String, CDBTableUpdate)
    Implements IPhxHandler

    Private Const OBJTYPE As Long = 25000

    Private Const CLASS_NAME As String = "CDBTableUpdates"
    Private mclsLog As CLog = New CLog(Me.GetType())
    ''' <summary>
    ''' These two fields are set only in HandleCall. Update and the RPCData setter read them, so
    ''' those members depend on HandleCall having run first.
    ''' </summary>
    Private mclsAgency As CAgency
    Private miEmployeeId As Integer
    Private msState As String
    Private Property State() As String
        Get
            Return msState
        End Get
        Set(ByVal value As String)
            msState = value
        End Set
    End Property

    Private Enum enumMethodType As Integer
        efuncUpdate = 1
    End Enum

    ''' <summary>
    ''' Params(1) carries the state string in and back out, and Params(2) carries the serialized
    ''' table updates. The reply bag holds every table's data as it stands after the update.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, _
                    ByVal clsMethod As CPhxMethod, _
                    ByVal clsAgency As CAgency, _
                    ByVal iEmployeeId As Integer _
                    ) As CPhxParam Implements IPhxHandler.HandleCall

        Dim clsPhxParam As New CPhxParam
        Dim RPCBagRequest As CRPCBag
        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId
        Try
            With clsMethod
                State = .Params(1).DeSerializeParamData(False)
                RPCBagRequest = New CRPCBag(DirectCast(.Params(2).DeSerializeParamData(True), Byte()))

                Select Case .MethodType
                    Case enumMethodType.efuncUpdate
                        ' Assigning the request bag loads the table updates into this dictionary.
                        ' The boolean read afterwards from the same bag chooses whether Update
                        ' runs in a single transaction.
                        RPCData = RPCBagRequest
                        If Update(RPCBagRequest.GetBoolean()) Then
                            ' The reply is rebuilt from the getter, so each table's data after
                            ' UpdateTable goes back to the caller.
                            RPCBagRequest = RPCData
                        Else
                            Throw New Exception("Failed to update database tables.")
                        End If
                    Case Else
                        ' The reported reference is ObjType*1000+MethodType, so ObjType 25 with
                        ' MethodType 2 reports 25002.
                        Throw (New Exception("Not implemented MethodRef: " & CStr(.ObjType * 1000 + .MethodType)))
                End Select
            End With
            clsPhxParam.SerializeRPCBag(RPCBagRequest)
            clsMethod.Params(1).SerializeStringParam(State)
            Return clsPhxParam

        Catch exCall As Exception
            mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "State: '{2}'" & vbCrLf & "{3}", _
                           CLASS_NAME, "HandleCall", _
                           GetSafeString(State), exCall.Message), _
                           exCall)
            ' The original exception is kept as the inner exception after it has been logged
            ' together with the state.
            Throw New Exception(CLASS_NAME & exCall.Message, exCall)
        End Try
    End Function

    ''' <summary>
    ''' Every table is attempted even after one reports failure, and a false result is returned
    ''' rather than thrown. With IsTransaction False, each table writes on its own with no
    ''' transaction, so earlier writes stay in place.
    ''' </summary>
    Public Function Update(ByVal IsTransaction As Boolean) As Boolean
        Dim clsConnection As SqlConnection
        Dim clsTransaction As SqlTransaction = Nothing

        Dim bResult As Boolean = True

        clsConnection = mclsAgency.DatabaseProxy.ArchitectureReview()
        Try
            If IsTransaction = True Then
                clsTransaction = clsConnection.BeginTransaction()
            End If

            For Each tableUpdate As CDBTableUpdate In Me.Values
                ' All tables share the one connection, which is needed so they can join the same
                ' transaction.
                tableUpdate.MyConnection = clsConnection
                If Not tableUpdate.UpdateTable(Nothing, Nothing, clsTransaction) Then
                    bResult = False
                End If
            Next

            If IsTransaction = True Then
                If Not IsNothing(clsTransaction) Then
                    ' The commit happens only when every UpdateTable returned True; a single
                    ' failure rolls back all tables.
                    If bResult Then
                        clsTransaction.Commit()
                    Else
                        clsTransaction.Rollback()
                    End If
                End If
            End If
        Catch exCall As Exception
            mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "State: '{2}'" & vbCrLf & "{3}", _
                  "CDBTableUpdate", "Update", _
                  GetSafeString(State), exCall.Message), _
                  exCall)
            ' A failed rollback is logged but not thrown, so the original exception is the one
            ' rethrown below.
            Try
                If IsTransaction = True Then
                    If Not IsNothing(clsTransaction) Then clsTransaction.Rollback()
                End If
            Catch ex As Exception
                mclsLog.LogError(String.Format("{0}.{1}:" & vbCrLf & "State: '{2}'" & vbCrLf & "{3}", _
                    "CDBTableUpdate", "Update", _
                    GetSafeString(State), ex.Message), _
                    ex)
            End Try

            ' The bare Throw keeps the original exception and its stack trace.
            Throw
        Finally
            ' The shared connection is closed on success, on failure and on exception alike.
            If Not IsNothing(clsConnection) Then
                If clsConnection.State <> ConnectionState.Closed Then clsConnection.Close()
            End If
        End Try
        Return bResult
    End Function


    Public Overloads Sub Add(ByVal clsTableUpdate As CDBTableUpdate)
        ' Dictionary.Add throws ArgumentException when a table with the same Name has already been
        ' added.
        Me.Add(clsTableUpdate.Name, clsTableUpdate)
    End Sub

    ''' <summary>
    ''' The wire layout is a Long count followed by one property bag per table, in dictionary
    ''' enumeration order.
    ''' </summary>
    Public Property RPCData() As CRPCBag
        Get
            Dim rpcBag As New CRPCBag()
            rpcBag.AddLong(Me.Count)
            For Each tableUpdate As CDBTableUpdate In Me.Values
                rpcBag.AddPropertyBag(tableUpdate.RPCData)
            Next
            Return rpcBag
        End Get
        Set(ByVal rpcBag As CRPCBag)
            Dim count As Long
            Dim i As Long
            Dim tableUpdate As CDBTableUpdate

            count = rpcBag.GetLong()

            ' The setter appends to any entries already present rather than replacing them, so
            ' loading twice can hit duplicate names.
            For i = 1 To count
                ' Each new update gets the agency and employee id captured by HandleCall.
                tableUpdate = New CDBTableUpdate(Me.mclsAgency, Me.miEmployeeId)
                tableUpdate.RPCData = rpcBag.GetPropertyBag()
                Me.Add(tableUpdate)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Turns a Nothing state into an empty string so the log message can still be formatted.
    ''' </summary>
    Private Function GetSafeString(ByVal strTemp As String) As String
        If IsNothing(strTemp) Then
            Return String.Empty
        Else
            Return strTemp
        End If
    End Function
End Class
