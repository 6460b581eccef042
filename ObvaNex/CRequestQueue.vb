' Pairs a database with a file store and passes both to the shared CRequest methods for each queue
' operation. The file store is either built from a data path as a CLocalFileStore or passed in
' directly.
Imports System.Data.SqlClient
Imports MelviVan

Public Class CRequestQueue

    Private mclsDatabase As CDatabase
    Private mclsFileStore As IFileStore

    Public Sub New(ByVal clsDatabase As CDatabase, ByVal sDataPath As String)
        mclsDatabase = clsDatabase
        mclsFileStore = New CLocalFileStore(sDataPath)
    End Sub

    Public Sub New(ByVal clsDatabase As CDatabase, ByVal clsFileStore As IFileStore)
        mclsDatabase = clsDatabase
        mclsFileStore = clsFileStore
    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns whatever CRequest.Save returns, typed as
    ''' Object.
    ''' </summary>
    Public Function AddRequest(ByVal clsRequest As CRequest)
        Return CRequest.Save(clsRequest, mclsDatabase, mclsFileStore)
    End Function

    Public Sub UpdateRequest(ByVal clsRequest As CRequest)
        CRequest.Save(clsRequest, mclsDatabase, mclsFileStore)
    End Sub

    Public Function GetRequest(ByVal iRequestID As Int32) As CRequest
        Dim lst As IList(Of CRequest)

        ' Looks up one id across all agencies and every status in MaskAll, and returns the first
        ' match or Nothing.
        lst = CRequest.Retrieve(mclsDatabase, mclsFileStore, iRequestID, 0, enumRequestStatus.MaskAll, CRequest.enumRequestSortOrder.Prioritized, 0)
        If lst.Count > 0 Then
            Return lst(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function ReserveNextRequest(ByVal sAssignedServer As String) As CRequest
        Dim clsRequest As CRequest = Nothing

        clsRequest = CType(CRequest.ReserveNextRequest(mclsDatabase, mclsFileStore, sAssignedServer), CRequest)
        Return (clsRequest)
    End Function

    ''' <summary>
    ''' Only Waiting requests qualify, and the request is marked Aborted and saved only when
    ''' CRequest.Reserve returns True. Every other path falls through and returns False, the Boolean
    ''' default.
    ''' </summary>
    Public Function AbortRequest(ByVal iRequestID As Int32) As Boolean
        Dim lst As IList(Of CRequest)
        Dim clsRequest As CRequest

        lst = CRequest.Retrieve(mclsDatabase, mclsFileStore, iRequestID, 0, enumRequestStatus.Waiting, CRequest.enumRequestSortOrder.Prioritized, 0)
        If lst.Count > 0 Then
            clsRequest = lst(0)
            If CRequest.Reserve(clsRequest, mclsDatabase) Then
                clsRequest.Status = enumRequestStatus.Aborted
                clsRequest.StatusText = "Request was aborted before it was started"
                CRequest.Save(clsRequest, mclsDatabase, mclsFileStore)
                Return True
            End If
        End If
    End Function

End Class
