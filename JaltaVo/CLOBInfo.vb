' Loads one line-of-business record through the sPOL_GetLOBInfo procedure and holds it as
' read-only properties. Three GetLOBInfo overloads funnel into one that turns a non-positive id or
' an empty code into a DBNull parameter, so callers can look up by id, by code or by both.
' Serialize and Deserialize move the same nine values through a CRPCBag in a fixed order, and that
' order must match on both sides.
Imports System.Data.SqlClient
Imports MelviVan

Public Class CLOBInfo

    Private Const CLASS_NAME As String = "CLOBInfo"

    Private miLOBId As Integer
    Private msLOBCd As String
    ''' <summary>
    ''' Upper-cased when loaded, and empty when the database has no base LOB; CBuildXSETStream
    ''' treats empty as "use the LOB's own code".
    ''' </summary>
    Private msBaseLOBCd As String
    Private msDescription As String
    Private msLOBTypeCd As String
    Private miLOBTypeCdId As Integer
    Private mbHasXForm As Boolean
    Private mbIsActive As Boolean
    Private mbIsSystemLOB As Boolean

    Public ReadOnly Property LOBId() As Integer
        Get
            Return miLOBId
        End Get
    End Property

    Public ReadOnly Property LOBCd() As String
        Get
            Return msLOBCd
        End Get
    End Property

    Public ReadOnly Property BaseLOBCd() As String
        Get
            Return msBaseLOBCd
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return msDescription
        End Get
    End Property

    Public ReadOnly Property LOBTypeCd() As String
        Get
            Return msLOBTypeCd
        End Get
    End Property

    Public ReadOnly Property LOBTypeCdId() As Integer
        Get
            Return miLOBTypeCdId
        End Get
    End Property

    Public ReadOnly Property HasXForm() As Boolean
        Get
            Return mbHasXForm
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return mbIsActive
        End Get
    End Property

    Public ReadOnly Property IsSystemLOB() As Boolean
        Get
            Return mbIsSystemLOB
        End Get
    End Property
    Public Shared Function GetLOBInfo(ByVal clsDatabase As MelviVan.CDatabase, _
        ByVal iLOBId As Integer) As CLOBInfo

        Return GetLOBInfo(clsDatabase, iLOBId, "")

    End Function

    Public Shared Function GetLOBInfo(ByVal clsDatabase As MelviVan.CDatabase, _
        ByVal sLOBCd As String) As CLOBInfo

        Return GetLOBInfo(clsDatabase, 0, sLOBCd)

    End Function

    Public Shared Function GetLOBInfo(ByVal clsDatabase As MelviVan.CDatabase, _
        ByVal iLOBId As Integer, _
        ByVal sLOBCd As String) As CLOBInfo

        Dim clsInfo As CLOBInfo

        Dim vParam(1) As Object
        Dim sParam(1) As String

        sParam(0) = "@LOBId"
        ' Only a positive id is sent; for example, id 0 with code "ABC" sends @LOBId as null and
        ' @LOBCd as "ABC".
        If iLOBId > 0 Then
            vParam(0) = iLOBId
        Else
            vParam(0) = System.DBNull.Value
        End If

        sParam(1) = "@LOBCd"
        ' sLOBCd must not be Nothing, because its Length is read.
        If sLOBCd.Length > 0 Then
            vParam(1) = sLOBCd
        Else
            vParam(1) = System.DBNull.Value
        End If

        Try
            Using clsReader As SqlDataReader = clsDatabase.ExecuteReader("EXEC sPOL_GetLOBInfo @LOBId, @LOBCd", _
                sParam, vParam)

                ' Only the first row is used; when no row comes back, the function returns Nothing
                ' rather than throwing.
                If (clsReader.Read) Then

                    clsInfo = New CLOBInfo
                    With clsInfo
                        .miLOBId = CInt(clsReader("PolLOBId"))
                        .msLOBCd = CStr(clsReader("LOBCode"))
                        .msLOBTypeCd = CStr(clsReader("LOBTypeCode"))
                        .miLOBTypeCdId = CInt(clsReader("LOBTypeCodeId"))
                        .msDescription = CStr(clsReader("Description"))
                        ' Appending "" turns a DBNull BaseLOB into an empty string before CStr.
                        .msBaseLOBCd = CStr(clsReader("BaseLOB") & "")
                        .msBaseLOBCd = .msBaseLOBCd.ToUpper() ' Basic validation.
                        .mbHasXForm = CBool(clsReader("XFormInd"))
                        .mbIsActive = CBool(clsReader("Active"))
                        .mbIsSystemLOB = CBool(clsReader("SystemCode"))
                    End With 'clsInfo

                    ' The Using block disposes the reader on both return paths.
                    Return clsInfo

                Else

                    Return Nothing

                End If

            End Using

        Catch ex As Exception
            ' Any failure, including a failed read or conversion, is wrapped with the code and id
            ' joined together in the message.
            Throw New Exception("CLOBInfo.GetProfileName: Unable to find LOB information for LOB '" + _
               sLOBCd + iLOBId.ToString() + "'" + vbCrLf + ex.ToString(), ex)

        End Try

    End Function
    Public Function Serialize() As CRPCBag

        Dim clsRPCBag As CRPCBag

        clsRPCBag = New CRPCBag

        ' Ids are written with AddLong and read back with GetLong; the nine values go in a fixed
        ' order that Deserialize depends on.
        clsRPCBag.AddLong(miLOBId)
        clsRPCBag.AddString(msLOBCd)
        clsRPCBag.AddString(msBaseLOBCd)
        clsRPCBag.AddString(msDescription)
        clsRPCBag.AddString(msLOBTypeCd)
        clsRPCBag.AddLong(miLOBTypeCdId)
        clsRPCBag.AddBoolean(mbHasXForm)
        clsRPCBag.AddBoolean(mbIsActive)
        clsRPCBag.AddBoolean(mbIsSystemLOB)

        Return clsRPCBag

    End Function

    ''' <summary>
    ''' Reads the values in exactly the order Serialize wrote them, so adding or reordering a field
    ''' needs the same change in both methods.
    ''' </summary>
    Public Sub Deserialize(ByVal clsRPCBag As CRPCBag)

        miLOBId = clsRPCBag.GetLong
        msLOBCd = clsRPCBag.GetString
        msBaseLOBCd = clsRPCBag.GetString
        msDescription = clsRPCBag.GetString
        msLOBTypeCd = clsRPCBag.GetString
        miLOBTypeCdId = clsRPCBag.GetLong
        mbHasXForm = clsRPCBag.GetBoolean
        mbIsActive = clsRPCBag.GetBoolean
        mbIsSystemLOB = clsRPCBag.GetBoolean

    End Sub

End Class 'CLOBInfo
