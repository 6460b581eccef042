' Holds one filing-system document's metadata and its byte contents. An instance is built empty,
' bound to a CTFileSystem, read from a disk file, or copied from another instance. Contents load
' lazily: the Contents getter calls FetchContents, which asks the attached CTFileSystem for the
' bytes once, and only when an item ID is set. RPCData packs the fields into a CRPCBag and unpacks
' them in the same order. After unpacking, non-empty contents count as already fetched, so the
' getter does not go to the server again.
Option Strict Off
Option Explicit On


Imports MelviVan
Imports System.IO

Public Class CTFDocument

    Dim mlTFDocumentID As Integer
    Dim mlTFItemID As Integer
    Dim msFilename As String
    Dim msExt As String
    Dim msDocDesc As String
    Dim mlTFGroupID As Integer
    Dim msGroupName As String
    Dim mlOwnerID As Integer
    Dim meObjectType As CTFileSystem.enumTFObjectTypes
    Dim mlObjectTypeID As Integer
    Dim mlLockedBy As Integer
    Dim mdtLastUpdated As Date
    Dim mlVersionCount As Integer
    Dim mdtFiled As Date
    Dim mlVersionRefID As Integer
    Dim mlEmployeeID As Integer
    Dim mePurgeCycle As CTFileSystem.enumTFPurgeCycles
    Dim mdtFolderDate As Date
    Dim mlTFIndexID As Integer
    Dim mbaContents() As Byte

    ''' <summary>
    ''' Only the CTFileSystem constructor sets this. Without it FetchContents does nothing, so
    ''' instances from the other constructors keep whatever contents they were given.
    ''' </summary>
    Dim mclsTFSystem As CTFileSystem

    ''' <summary>
    ''' Set once contents come from the server or arrive non-empty through RPCData. While it is
    ''' false, each Contents read retries the load.
    ''' </summary>
    Dim mbFetchedContents As Boolean
    Dim mdtLastPrintedDate As Date
    Dim mlTFCategoryID As Integer


    Dim mlLastUpdatedBy As Integer

    Sub New()
    End Sub

    Sub New(ByVal clsTFSystem As CTFileSystem)
        mclsTFSystem = clsTFSystem
    End Sub

    Sub New(ByVal iOwnerID As Integer, ByVal eObjectType As CTFileSystem.enumTFObjectTypes, _
            ByVal iObjectTypeID As Integer, ByVal sFileName As String, ByVal clsAgency As CAgency, _
            Optional ByVal ePurgeCycle As CTFileSystem.enumTFPurgeCycles = CTFileSystem.enumTFPurgeCycles.pcycleNormal, _
            Optional ByVal iEmployeeID As Integer = 0, Optional ByVal dtCreateDate As Date = #12:00:00 AM#, _
            Optional ByVal sExt As String = Nothing)


        Dim sFilePath As String
        Dim clsServerFile As CServerFile



        ' An agency is required because both path resolution and the default employee depend on
        ' it.
        If clsAgency Is Nothing Then
            Throw New System.MissingFieldException("No Agency Passed In!")
        End If

        ' The midnight default of the optional date is the zero Date, so omitting it files the
        ' document under today's date.
        If dtCreateDate = #12:00:00 AM# Then
            dtCreateDate = Today
        End If


        clsServerFile = New CServerFile(clsAgency)

        ' A name with no colon and no double backslash is treated as relative and resolved through
        ' CServerFile. Anything else is taken as a full path, and the stored name is cut to the
        ' part after its last backslash: "C:\scan\a.pdf" keeps that path and stores "a.pdf". A
        ' relative "sub\a.pdf" keeps its backslash in the stored name.
        If sFileName.IndexOf(":") = -1 AndAlso sFileName.IndexOf("\\") = -1 Then
            sFilePath = clsServerFile.CompleteFileSpec(sFileName)
        Else
            sFilePath = sFileName
            sFileName = sFileName.Substring(sFileName.LastIndexOf("\") + 1)
        End If
        ' The whole file is read into memory now, so the document carries its bytes without a file
        ' system. A missing file throws instead of leaving contents empty.
        If File.Exists(sFilePath) Then
            mbaContents = File.ReadAllBytes(sFilePath)
        Else
            Throw New ArgumentException(String.Format("File '{0}' doesn't exist!", sFilePath))
        End If
        mlOwnerID = iOwnerID
        ' Zero means no employee was given, so the agency's house account employee is recorded.
        If iEmployeeID = 0 Then
            mlEmployeeID = clsAgency.HouseAccountEmployeeId
        Else
            mlEmployeeID = iEmployeeID
        End If

        meObjectType = eObjectType
        mlObjectTypeID = iObjectTypeID
        msFilename = sFileName

        ' A supplied extension is used only for profile documents. Every other case takes the text
        ' after the last dot: "report.v2.pdf" gives "pdf". A name with no dot gives the whole
        ' name, since LastIndexOf returns -1 and the substring starts at 0.
        If Len(sExt) > 0 AndAlso eObjectType = CTFileSystem.enumTFObjectTypes.tfrefProfileDocument Then
            msExt = sExt
        Else
            msExt = sFileName.Substring(sFileName.LastIndexOf(".") + 1)
        End If

        mePurgeCycle = ePurgeCycle
        ' Folder and filed dates both start as the creation date.
        mdtFolderDate = dtCreateDate
        mdtFiled = dtCreateDate

    End Sub

    ''' <summary>
    ''' Copies property by property through the public accessors. Reading .Contents runs the
    ''' source's lazy load, so copying a server-bound document can fetch its bytes. The copy itself
    ''' gets no CTFileSystem, so its own Contents getter never loads anything.
    ''' </summary>
    Sub New(ByVal clsTFDocument As CTFDocument)

        With clsTFDocument
            Me.TFDocumentID = .TFDocumentID
            Me.TFItemID = .TFItemID
            Me.Filename = .Filename
            Me.Ext = .Ext
            Me.DocDesc = .DocDesc
            Me.TFGroupID = .TFGroupID
            Me.GroupName = .GroupName
            Me.OwnerID = .OwnerID
            Me.ObjectType = .ObjectType
            Me.ObjectTypeID = .ObjectTypeID
            Me.LockedBy = .LockedBy
            Me.LastUpdated = .LastUpdated
            Me.VersionCount = .VersionCount
            Me.Filed = .Filed
            Me.VersionRefID = .VersionRefID
            Me.EmployeeID = .EmployeeID
            Me.PurgeCycle = .PurgeCycle
            Me.FolderDate = .FolderDate
            Me.TFIndexID = .TFIndexID
            Me.Contents = .Contents
            Me.LastPrintedDate = .LastPrintedDate
        End With

    End Sub
    Public Property TFDocumentID() As Integer
        Get
            TFDocumentID = mlTFDocumentID

        End Get

        Set(ByVal Value As Integer)
            mlTFDocumentID = Value

        End Set
    End Property
    Public Property TFItemID() As Integer
        Get
            TFItemID = mlTFItemID

        End Get

        Set(ByVal Value As Integer)
            mlTFItemID = Value

        End Set
    End Property
    Public Property Filename() As String
        Get
            Filename = msFilename

        End Get

        Set(ByVal Value As String)
            msFilename = Value

        End Set
    End Property
    Public Property Ext() As String
        Get
            Ext = msExt

        End Get

        Set(ByVal Value As String)
            msExt = Value

        End Set
    End Property
    Public Property DocDesc() As String
        Get
            DocDesc = msDocDesc

        End Get

        Set(ByVal Value As String)
            msDocDesc = Value

        End Set
    End Property
    Public Property TFGroupID() As Integer
        Get
            TFGroupID = mlTFGroupID

        End Get

        Set(ByVal Value As Integer)
            mlTFGroupID = Value

        End Set
    End Property
    Public Property GroupName() As String
        Get
            GroupName = msGroupName

        End Get

        Set(ByVal Value As String)
            msGroupName = Value

        End Set
    End Property
    Public Property OwnerID() As Integer
        Get
            OwnerID = mlOwnerID

        End Get

        Set(ByVal Value As Integer)
            mlOwnerID = Value

        End Set
    End Property
    Public Property ObjectType() As CTFileSystem.enumTFObjectTypes
        Get
            ObjectType = meObjectType

        End Get

        Set(ByVal Value As CTFileSystem.enumTFObjectTypes)
            meObjectType = Value

        End Set
    End Property
    Public Property ObjectTypeID() As Integer
        Get
            ObjectTypeID = mlObjectTypeID

        End Get

        Set(ByVal Value As Integer)
            mlObjectTypeID = Value

        End Set
    End Property
    Public Property LockedBy() As Integer
        Get
            LockedBy = mlLockedBy

        End Get

        Set(ByVal Value As Integer)
            mlLockedBy = Value

        End Set
    End Property
    Public Property LastUpdated() As Date
        Get
            LastUpdated = mdtLastUpdated

        End Get

        Set(ByVal Value As Date)
            mdtLastUpdated = Value

        End Set
    End Property
    Public Property VersionCount() As Integer
        Get
            VersionCount = mlVersionCount

        End Get

        Set(ByVal Value As Integer)
            mlVersionCount = Value

        End Set
    End Property
    Public Property Filed() As Date
        Get
            Filed = mdtFiled

        End Get

        Set(ByVal Value As Date)
            mdtFiled = Value

        End Set
    End Property
    Public Property VersionRefID() As Integer
        Get
            VersionRefID = mlVersionRefID

        End Get

        Set(ByVal Value As Integer)
            mlVersionRefID = Value

        End Set
    End Property
    Public Property EmployeeID() As Integer
        Get
            EmployeeID = mlEmployeeID

        End Get

        Set(ByVal Value As Integer)
            mlEmployeeID = Value

        End Set
    End Property
    Public Property PurgeCycle() As CTFileSystem.enumTFPurgeCycles
        Get
            PurgeCycle = mePurgeCycle

        End Get

        Set(ByVal Value As CTFileSystem.enumTFPurgeCycles)
            mePurgeCycle = Value

        End Set
    End Property
    Public Property FolderDate() As Date
        Get
            FolderDate = mdtFolderDate

        End Get

        Set(ByVal Value As Date)
            mdtFolderDate = Value

        End Set
    End Property
    Public Property TFIndexID() As Integer
        Get
            TFIndexID = mlTFIndexID

        End Get

        Set(ByVal Value As Integer)
            mlTFIndexID = Value

        End Set
    End Property
    Public Property Contents() As Byte()
        Get
            ' The getter may call the server on first read. The setter does not mark contents as
            ' fetched, so on a server-bound document with an item ID, the first later read
            ' replaces assigned bytes with the server's.
            FetchContents()
            Contents = mbaContents

        End Get

        Set(ByVal Value As Byte())
            mbaContents = Value

        End Set
    End Property


    Private Sub FetchContents()
        If Not mbFetchedContents Then
            ' Both a file system and a positive item ID are needed. Otherwise the flag stays false
            ' and contents stay as they were, possibly Nothing.
            If Not (mclsTFSystem Is Nothing) And (Me.TFItemID > 0) Then
                ' The server is asked by item ID, not by document ID.
                mbaContents = mclsTFSystem.GetContents(Me.TFItemID, True)
                mbFetchedContents = True
            End If
        End If
    End Sub
''' <summary>
''' The field order here is the wire format, and the setter must read exactly the same sequence and
''' types. Contents are packed from the field, so contents not yet loaded go out as held (none as an
''' empty array), without a load. TFCategoryID, LastPrintedDate and LastUpdatedBy are not packed.
''' </summary>
Public Property RPCData() As CRPCBag
        Get
            Dim oData As New CRPCBag
            oData.AddLong(mlTFDocumentID)
            oData.AddLong(mlTFItemID)
            oData.AddString(msFilename)
            oData.AddString(msExt)
            oData.AddString(msDocDesc)
            oData.AddLong(mlTFGroupID)
            oData.AddString(msGroupName)
            oData.AddLong(mlOwnerID)
            ' Enums travel as longs and are turned back into enum values by implicit conversion in
            ' the setter, which Option Strict Off allows.
            oData.AddLong(meObjectType)
            oData.AddLong(mlObjectTypeID)
            oData.AddLong(mlLockedBy)
            oData.AddDate(mdtLastUpdated)
            oData.AddLong(mlVersionCount)
            oData.AddDate(mdtFiled)
            oData.AddLong(mlVersionRefID)
            oData.AddLong(mlEmployeeID)
            oData.AddLong(mePurgeCycle)
            oData.AddDate(mdtFolderDate)
            oData.AddLong(mlTFIndexID)
            oData.AddByteArray(If(mbaContents, New Byte() {}))

            RPCData = oData

        End Get

        Set(ByVal Value As CRPCBag)
            ' Reads must follow the getter's order exactly, since each Get call takes the next
            ' value in the bag.
            mlTFDocumentID = Value.GetLong
            mlTFItemID = Value.GetLong
            msFilename = Value.GetString
            msExt = Value.GetString
            msDocDesc = Value.GetString
            mlTFGroupID = Value.GetLong
            msGroupName = Value.GetString
            mlOwnerID = Value.GetLong
            meObjectType = Value.GetLong
            mlObjectTypeID = Value.GetLong
            mlLockedBy = Value.GetLong
            mdtLastUpdated = Value.GetDate
            mlVersionCount = Value.GetLong
            mdtFiled = Value.GetDate
            mlVersionRefID = Value.GetLong
            mlEmployeeID = Value.GetLong
            mePurgeCycle = Value.GetLong
            mdtFolderDate = Value.GetDate
            mlTFIndexID = Value.GetLong
            mbaContents = Value.GetByteArray
            ' An empty array, which is what the getter sends for no contents, leaves the flag
            ' false. A server-bound document with an item ID will then still load its bytes on
            ' first read.
            mbFetchedContents = mbaContents.Length > 0


        End Set
    End Property

    Public Property LastPrintedDate() As Date
        Get

            LastPrintedDate = mdtLastPrintedDate

        End Get

        Set(ByVal Value As Date)

            mdtLastPrintedDate = Value

        End Set
    End Property


    Public Property TFCategoryID() As Integer
        Get

            TFCategoryID = mlTFCategoryID

        End Get

        Set(ByVal Value As Integer)

            mlTFCategoryID = Value

        End Set
    End Property


    Public Property LastUpdatedBy() As Integer
        Get

            LastUpdatedBy = mlLastUpdatedBy

        End Get

        Set(ByVal Value As Integer)

            mlLastUpdatedBy = Value

        End Set
    End Property

End Class
