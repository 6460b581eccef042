' Holds the web-link functions, each an ID and a description, available for one policy. The list
' is loaded either from sPOL_WebLink_GetFunctionList through the agency's database proxy or from
' an RPC bag. RPCData writes a count followed by each item's own bag, and reads them back in that
' same order. Add, Item and Remove wrap a VB Collection and report failures as False or Nothing
' rather than throwing.
Imports MelviVan
Imports PhxLibS
Imports System.Data.SqlClient
Public Class CWebLinkFunctions
  ''' <summary>
  ''' One-based VB Collection; the only items with a key are those loaded from a bag with a positive
  ''' FunctionID, keyed by that ID as a string.
  ''' </summary>
  Private mcolData As New Collection

#Region "Initialization and Destruction"
  Friend Sub New()
  End Sub

  Public Sub New(ByVal clsAgency As CAgency, ByVal iPolicyID As Integer)
#Region "Local Constants"
    Const LOAD_SPROC As String = "sPOL_WebLink_GetFunctionList"
#End Region
    Dim cmdFunctions As SqlClient.SqlCommand
    Dim drFunctions As SqlDataReader
    Dim iFunctionID As Integer
    Dim sFunctionDesc As String

    cmdFunctions = New SqlCommand(LOAD_SPROC)
    With cmdFunctions
      .CommandType = CommandType.StoredProcedure
      .Parameters.Add(New SqlParameter("@PolicyID", iPolicyID))
    End With
    drFunctions = clsAgency.DatabaseProxy.ExecuteReader(cmdFunctions)

    Try
      Do While drFunctions.Read = True
        iFunctionID = CData.GetInteger(drFunctions, "CompanyWebLinkFnID")
        sFunctionDesc = CData.GetString(drFunctions, "FunctionDesc")
        ' Added with no key, so items from the database are reached by position or enumeration;
        ' looking one up by its ID string returns Nothing.
        mcolData.Add(New CWebLinkFunction(iFunctionID, sFunctionDesc))
      Loop
    Finally
      If drFunctions IsNot Nothing Then DirectCast(drFunctions, IDisposable).Dispose()
    End Try
  End Sub

  Public Sub New(ByVal clsBag As CRPCBag)
    Me.RPCData = clsBag
  End Sub
#End Region

  Public ReadOnly Property Count() As Long
    Get
      Return mcolData.Count()
    End Get
  End Property

  Public Property RPCData() As CRPCBag
    Get
      Dim clsBag As New CRPCBag
      Dim clsPropertyBag As CWebLinkFunction

      clsBag.AddLong(mcolData.Count())
      For Each clsPropertyBag In mcolData
        clsBag.AddPropertyBag(clsPropertyBag.RPCData)
      Next
      Return clsBag
    End Get
    Set(ByVal clsBag As CRPCBag)
      Dim clsData As CWebLinkFunction
      Dim i As Long
      Dim lCount As Long

      mcolData.Clear()
      lCount = clsBag.GetLong
      For i = 0 To lCount - 1
        clsData = New CWebLinkFunction(clsBag.GetPropertyBag)
        ' A repeated positive ID throws on the duplicate key and leaves the list partly filled.
        If clsData.FunctionID > 0 Then
          mcolData.Add(clsData, CStr(clsData.FunctionID))
        Else
          mcolData.Add(clsData)
        End If
      Next
    End Set
  End Property

  Public Function Add(ByVal objData As CWebLinkFunction, Optional ByVal sKey As String = "", Optional ByVal objBefore As Object = Nothing, Optional ByVal objAfter As Object = Nothing) As Boolean
    Try
      If sKey.Length = 0 Then
        mcolData.Add(objData, , objBefore, objAfter)
      Else
        mcolData.Add(objData, sKey, objBefore, objAfter)
      End If
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Sub Clear()
    ' Replaces the collection instead of clearing it, so an enumerator taken earlier still walks
    ' the old items.
    mcolData = New Collection()
  End Sub

  ''' <summary>
  ''' Accepts a one-based position or a string key; an index that is not found yields Nothing.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal objIndex As Object) As CWebLinkFunction
    Get
      Try
        Return CType(mcolData.Item(objIndex), CWebLinkFunction)
      Catch ex As Exception
        Return Nothing
      End Try
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator
    Return mcolData.GetEnumerator()
  End Function

  Public Function Remove(ByVal objIndex As Object) As Boolean
    Try
      mcolData.Remove(objIndex)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function
End Class
