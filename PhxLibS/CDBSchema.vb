' Reads the table and column layout of a database into an in-memory tree: a keyed collection of
' tables, each holding a keyed collection of columns that carry a name and a type text. LoadSchema
' builds the tree once through the database's GetSchema calls and stores it in the shared
' CAgencies.DBTables. On every later call it returns that stored tree, whichever database is
' passed. Both collections key their entries by the uppercased name.
Imports System.Collections
Imports MelviVan

Public Class CDBSchema

  Public Class CDBSchemaTables
    Implements IEnumerable

    ''' <summary>
    ''' Visual Basic Collection keyed by the uppercased table name; adding a second table with the
    ''' same key throws.
    ''' </summary>
    Private mclsData As New Collection

    ' Implement IEnumerable to iterate the collections
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return mclsData.GetEnumerator
    End Function

    Public Sub Add(ByVal clsTable As CDBSchemaTable)
      mclsData.Add(clsTable, UCase(clsTable.Name))
    End Sub

    ''' <summary>
    ''' Uppercases the name before the check, so any casing finds the table. An unknown name returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Public Function Item(ByVal sTableName As String) As CDBSchemaTable
      Dim vResult As CDBSchemaTable

      If mclsData.Contains(UCase(sTableName)) = True Then
        vResult = CType(mclsData.Item(UCase(sTableName)), CDBSchemaTable)
      Else
        vResult = Nothing
      End If

      Return vResult
    End Function

    ''' <summary>
    ''' Overload resolution picks this for non-string arguments. An integer is a 1-based position,
    ''' so Item(1) is the first table added.
    ''' </summary>
    Public Function Item(ByVal vIndex As Object) As CDBSchemaTable
      Return CType(mclsData.Item(vIndex), CDBSchemaTable)
    End Function

    Public ReadOnly Property Count() As Integer
      Get
        Return mclsData.Count
      End Get
    End Property

    Public Sub Remove(ByVal sTableName As String)
      mclsData.Remove(sTableName)
    End Sub

    ''' <summary>
    ''' Removes by 1-based position in the Collection.
    ''' </summary>
    Public Sub Remove(ByVal iIndex As Integer)
      mclsData.Remove(iIndex)
    End Sub


  End Class

  Public Class CDBSchemaTable

    Private msName As String
    Private mcolColumns As New CDBSchemaColumns

    Public Property Name() As String
      Get
        Return msName
      End Get
      Set(ByVal Value As String)
        msName = Value
      End Set
    End Property

    Public ReadOnly Property Columns() As CDBSchemaColumns
      Get
        Return mcolColumns
      End Get
    End Property

  End Class

  Public Class CDBSchemaColumns
    Implements IEnumerable

    Private mclsData As New Collection

    ' Implement IEnumerable to iterate the collections
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return mclsData.GetEnumerator
    End Function

    Public Sub Add(ByVal clsColumn As CDBSchemaColumn)
      ' Columns are keyed by uppercased name, the same way tables are.
      mclsData.Add(clsColumn, UCase(clsColumn.Name))
    End Sub

    Public Function Item(ByVal sColumnName As String) As CDBSchemaColumn
      Dim vResult As CDBSchemaColumn

      If mclsData.Contains(sColumnName) = True Then
        vResult = CType(mclsData.Item(UCase(sColumnName)), CDBSchemaColumn)
      Else
        vResult = Nothing
      End If

      Return vResult
    End Function

    ''' <summary>
    ''' An integer argument is a 1-based position in the order the columns were added.
    ''' </summary>
    Public Function Item(ByVal vIndex As Object) As CDBSchemaColumn
      Return CType(mclsData.Item(vIndex), CDBSchemaColumn)
    End Function

    Public ReadOnly Property Count() As Integer
      Get
        Return mclsData.Count
      End Get
    End Property

    Public Sub Remove(ByVal sColumnName As String)
      mclsData.Remove(UCase(sColumnName))
    End Sub

    Public Sub Remove(ByVal iIndex As Integer)
      mclsData.Remove(iIndex)
    End Sub

  End Class

  Public Class CDBSchemaColumn

    Private msName As String
    Private msType As String

    Public Property Name() As String
      Get
        Return msName
      End Get
      Set(ByVal Value As String)
        msName = Value
      End Set
    End Property

    Public Property Type() As String
      Get
        Return msType
      End Get
      Set(ByVal Value As String)
        msType = Value
      End Set
    End Property

  End Class

  <CLSCompliant(False)> _
  Public Shared Function LoadSchema(ByVal clsDatabase As CDatabase) As CDBSchemaTables

    Dim qryTables As DataTable
    Dim rowCurrent As DataRow
    Dim clsTables As CDBSchemaTables
    Dim clsTable As CDBSchemaTable
    Dim clsColumn As CDBSchemaColumn

    ' Once CAgencies.DBTables is set, the block is skipped and the database argument goes unused.
    If CAgencies.DBTables Is Nothing Then
      clsTables = New CDBSchemaTables

      Try
        ' The fourth slot of the restriction array is set to "BASE TABLE". The third column of
        ' each returned row supplies the table name.
        qryTables = clsDatabase.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "BASE TABLE"})

        For Each rowCurrent In qryTables.Rows
          clsTable = New CDBSchemaTable
          clsTable.Name = CType(rowCurrent.Item(2), String)
          clsTables.Add(clsTable)
        Next rowCurrent
      Catch ex As Exception
        Throw
      End Try

      Try
        For Each clsTable In clsTables
          ' One schema query per table, filtered by table name in the third slot. In each returned
          ' row, the fourth and eighth columns give the column name and type text.
          qryTables = clsDatabase.GetSchema("Columns", New String() {Nothing, Nothing, clsTable.Name})
          For Each rowCurrent In qryTables.Rows
            clsColumn = New CDBSchemaColumn
            clsColumn.Name = CType(rowCurrent.Item(3), String)
            clsColumn.Type = CType(rowCurrent.Item(7), String)
            clsTable.Columns.Add(clsColumn)
          Next
        Next clsTable
      Catch ex As Exception
        ' Any failure propagates before DBTables is assigned, so the next call rebuilds the whole
        ' tree from scratch.
        Throw
      End Try

      ' The table list is stored only once all columns have been read.
      CAgencies.DBTables = clsTables

    End If

    Return CAgencies.DBTables

  End Function

End Class
