Imports System.Data.SqlClient

''' <summary>
''' CDatabase against the SQL Server stand-in, in a catalog of its own.
''' </summary>
Public Class CDatabaseTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own CDatabase.
    ''' </summary>
    Private mclsDatabase As CDatabase

    Public Sub New()
        ' Every test class here calls Init before doing anything else.
        CTestEnvironment.Init()
        ' Each test creates objects under its own names (TestTran, TestAdoTran, TestAdo), so they
        ' never collide in the one MVTEST catalog.
        mclsDatabase = New CDatabase("sa", "test", CTestEnvironment.SqlServerAddress(), "MVTEST")
    End Sub

    <Fact>
    Public Sub ProcedureGivesOutputParameterAndSeveralResultSets()
        ' The procedure sets the output parameter and returns two result sets.
        mclsDatabase.ExecuteNonQuery("CREATE PROCEDURE sTest_Sum @A int, @B int, @Total int OUTPUT AS " &
                                     "BEGIN SET @Total = @A + @B SELECT @A AS A SELECT @B AS B, 'x' AS C END")
        Dim cmd As New SqlCommand("sTest_Sum") With {.CommandType = CommandType.StoredProcedure}
        cmd.Parameters.AddWithValue("@A", 2)
        cmd.Parameters.AddWithValue("@B", 3)
        cmd.Parameters.Add("@Total", SqlDbType.Int).Direction = ParameterDirection.Output

        ' ExecuteDataset fills one table per result set and writes the output value back into
        ' cmd's parameter.
        Dim ds As DataSet = mclsDatabase.ExecuteDataset(cmd)

        Assert.Equal(5, cmd.Parameters("@Total").Value)
        Assert.Equal(2, ds.Tables.Count)
        Assert.Equal(3, ds.Tables(1).Rows(0)("B"))
    End Sub

    <Fact>
    Public Sub TransactionsCommitAndRollBack()
        mclsDatabase.ExecuteNonQuery("CREATE TABLE TestTran (ID int NOT NULL, Name varchar(20) NULL)")
        Dim saNames() As String = {"@ID", "@Name"}

        ' BeginTransaction returns a separate CDatabase bound to the transaction, and mclsDatabase
        ' stays usable outside it.
        Dim clsTransaction As CDatabase = mclsDatabase.BeginTransaction()
        clsTransaction.ExecuteNonQuery("INSERT INTO TestTran (ID, Name) VALUES (@ID, @Name)", saNames, {1, "one"})
        clsTransaction.RollbackTransaction()
        clsTransaction = mclsDatabase.BeginTransaction()
        clsTransaction.ExecuteNonQuery("INSERT INTO TestTran (ID, Name) VALUES (@ID, @Name)", saNames, {2, "two"})
        ' Row 1 was rolled back, so inside the second transaction the count is 1.
        Assert.Equal(1, clsTransaction.ExecuteScalar("SELECT COUNT(*) FROM TestTran"))
        clsTransaction.CommitTransaction()

        ' Parameter names and values are passed as parallel arrays.
        Assert.Equal("two", mclsDatabase.ExecuteScalar("SELECT Name FROM TestTran WHERE ID > @ID", {"@ID"}, {0}))
        Assert.Equal(1, mclsDatabase.ExecuteScalar("SELECT COUNT(*) FROM TestTran"))
        ' Committing a transaction that has already been committed throws
        ' InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() clsTransaction.CommitTransaction())
    End Sub

    <Fact>
    Public Sub AdoProcedureIsRefusedInATransaction()
        mclsDatabase.ExecuteNonQuery("CREATE TABLE TestAdoTran (ID int NOT NULL)")
        mclsDatabase.ExecuteNonQuery("CREATE PROCEDURE sTest_AddAdoTran AS INSERT INTO TestAdoTran (ID) VALUES (1)")

        Dim clsTransaction As CDatabase = mclsDatabase.BeginTransaction()
        ' Inside a transaction, an ADO procedure call is refused with NotSupportedException, and
        ' after the rollback no row exists.
        Assert.Throws(Of NotSupportedException)(Function() clsTransaction.ExecADOCommand("sTest_AddAdoTran", New ADODB.Parameter() {}))
        clsTransaction.RollbackTransaction()

        Assert.Equal(0, mclsDatabase.ExecuteScalar("SELECT COUNT(*) FROM TestAdoTran"))
    End Sub

    <Fact>
    Public Sub AdoRecordsetsComeBackDisconnected()
        mclsDatabase.ExecuteNonQuery("CREATE TABLE TestAdo (ID int NOT NULL, Name varchar(20) NULL, Amount money NULL)")
        mclsDatabase.ExecuteNonQuery("INSERT INTO TestAdo (ID, Name, Amount) VALUES (1, 'one', 1.5)")
        mclsDatabase.ExecuteNonQuery("INSERT INTO TestAdo (ID, Name, Amount) VALUES (2, 'two', NULL)")
        mclsDatabase.ExecuteNonQuery("CREATE PROCEDURE sTest_GetAdo @ID int AS SELECT Name FROM TestAdo WHERE ID = @ID")

        ' The rows can be edited and updated on the returned recordset.
        Dim rs As ADODB.Recordset = mclsDatabase.OpenADORecordset("SELECT ID, Name FROM TestAdo ORDER BY ID", True)
        Assert.Equal(2, rs.RecordCount)
        rs.Fields("Name").Value = "uno"
        rs.Update()

        Dim aParams() As ADODB.Parameter = {New ADODB.Parameter With {.Name = "ID", .Type = ADODB.DataTypeEnum.adInteger, .Size = 4, .Value = 2}}
        ' The ADO parameter is named without "@".
        Assert.Equal("two", mclsDatabase.OpenADOSproc("sTest_GetAdo", aParams, False).Fields("Name").Value)

        ' Two SELECTs in one batch give two recordsets, indexed from 1, so item 2 is the name
        ' query.
        Dim colResults As Collection = mclsDatabase.OpenMultipleADORecordset("SELECT ID FROM TestAdo SELECT Name FROM TestAdo WHERE ID = 1", False)
        Assert.Equal(2, colResults.Count)
        Assert.Equal("one", colResults(2).Fields("Name").Value)

        Using clsReader As IDataReader = mclsDatabase.ExecuteReader("SELECT ID, Name, Amount FROM TestAdo ORDER BY ID")
            ' The conversion reads the rows while the reader is open, and Using closes the reader
            ' afterwards.
            rs = CADOConverter.DataReaderToRecordset(clsReader)
        End Using
        Assert.Equal(2, rs.RecordCount)
        ' A money column comes back as decimal 1.5, and its NULL comes back as DBNull.Value.
        Assert.Equal(1.5D, CDec(rs.Fields("Amount").Value))
        rs.MoveLast()
        Assert.Equal(DBNull.Value, rs.Fields("Amount").Value)
    End Sub
End Class
