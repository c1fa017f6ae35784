Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

' The stand-in server in stubs/ answers for SQL Server; tests/run starts it on a fresh database.
Public Class SchemaFixture
    Public Sub New()
        Dim data As New ClsData(ConfigurationManager.ConnectionStrings("strcnn").ConnectionString)
        data.ExeNonQuerySQL(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        data.ExeNonQuerySQL("INSERT INTO Word (ID, WD, PH) VALUES (1, 'apple', 'a'); INSERT INTO Word (ID, WD, PH) VALUES (2, 'banana', 'b'); INSERT INTO Word (ID, WD, PH) VALUES (3, 'cherry', 'c')")
        data.Close()
    End Sub
End Class

Public Class ClsDataTests
    Implements IClassFixture(Of SchemaFixture), IDisposable

    Private ReadOnly strcnn As String = ConfigurationManager.ConnectionStrings("strcnn").ConnectionString
    Private ReadOnly data As New ClsData(strcnn)

    Public Sub Dispose() Implements IDisposable.Dispose
        data.Close()
    End Sub

    <Fact>
    Public Sub ConnectionStringComesFromConfigOrFromTheCaller()
        Dim other = strcnn & ";Application Name=other"
        Dim given As New ClsData(other)
        Assert.Equal(other, ClsData.GetCnnString())
        given.ClearCnnStr()
        Dim configured As New ClsData()
        Assert.Equal(strcnn, ClsData.GetCnnString())
        Dim cnn = configured.GetConn()
        Assert.Equal(ConnectionState.Open, cnn.State)
        Assert.Same(cnn, configured.GetConn())
        configured.Close()
        Assert.Equal(ConnectionState.Closed, cnn.State)
    End Sub

    <Fact>
    Public Sub ReaderTableAndDataSetHoldTheSelectedRows()
        Dim sql = "select WD, PH from Word where ID <= 3 order by ID"
        Using reader = data.GetReader(sql)
            Dim words As New List(Of String)
            While reader.Read()
                words.Add(reader.GetString(0))
            End While
            Assert.Equal({"apple", "banana", "cherry"}, words)
        End Using
        Dim tab = data.GetDataTable(sql)
        Assert.Equal(3, tab.Rows.Count)
        Assert.Equal("b", tab.Rows(1)("PH"))
        Dim ds = data.ExeQuerySQLDs(sql)
        Assert.Equal(3, ds.Tables(0).Rows.Count)
        Assert.Equal("cherry", ds.Tables(0).Rows(2)("WD"))
    End Sub

    <Fact>
    Public Sub QueryExistGivesTheFirstValueOrEmpty()
        Assert.Equal("banana", data.ExeQueryExist("select WD from Word where ID = 2"))
        Assert.Equal("", data.ExeQueryExist("select WD from Word where ID = -1"))
        Assert.Equal(3, data.ExeQueryExist_int32("select count(*) from Word where ID <= 3"))
    End Sub

    <Fact>
    Public Sub NonQueryReturnsRowsAffected()
        data.ExeNonQuerySQL("INSERT INTO Word (ID, WD) VALUES (40, 'nq1'); INSERT INTO Word (ID, WD) VALUES (41, 'nq2')")
        Assert.Equal(2L, data.ExeNonQuerySQL("update Word set ST = 'x' where ID in (40, 41)"))
        Assert.Equal(0L, data.ExeNonQuerySQL("update Word set ST = 'x' where ID = -1"))
    End Sub

    <Fact>
    Public Sub SelectWithParamsReadsMatchingRowsOrNothingOnFailure()
        Dim parms = {New ClsData.aFieldParm("ID", 2, SqlDbType.Int), New ClsData.aFieldParm("WD", "banana", SqlDbType.NVarChar)}
        Using reader = data.ExeSelectWithParams("select PH from Word", parms)
            Assert.True(reader.Read())
            Assert.Equal("b", reader.GetString(0))
            Assert.False(reader.Read())
        End Using
        Assert.Null(data.ExeSelectWithParams("select PH from NoSuchTable", parms))
    End Sub

    <Fact>
    Public Sub CmdWithParmsInsertsUpdatesAndSelects()
        Dim row = {New ClsData.aFieldParm("ID", 50, SqlDbType.Int), New ClsData.aFieldParm("WD", "kiwi", SqlDbType.NVarChar)}
        Assert.Equal(1S, data.ExeCmdWithParms(ClsData.ExecuteCmd.cmdInsert, "Word", row, ""))
        Dim ph = {New ClsData.aFieldParm("PH", "k", SqlDbType.VarChar)}
        Assert.Equal(1S, data.ExeCmdWithParms(ClsData.ExecuteCmd.cmdUpdate, "Word", ph, "where ID=50"))
        Dim match = {New ClsData.aFieldParm("WD", "kiwi", SqlDbType.NVarChar), New ClsData.aFieldParm("PH", "k", SqlDbType.VarChar)}
        Assert.Equal(1S, data.ExeCmdWithParms(ClsData.ExecuteCmd.cmdSelect, "Word", match, "ID"))
        Dim miss = {New ClsData.aFieldParm("WD", "kiwi", SqlDbType.NVarChar), New ClsData.aFieldParm("PH", "z", SqlDbType.VarChar)}
        Assert.Equal(0S, data.ExeCmdWithParms(ClsData.ExecuteCmd.cmdSelect, "Word", miss, "ID"))
        Assert.Equal(0S, data.ExeCmdWithParms(CType(9, ClsData.ExecuteCmd), "Word", row, ""))
    End Sub

    <Fact>
    Public Sub WordTableIsKeyedOnTheWord()
        Dim tab = data.GetWordTable()
        Assert.Equal("WD", tab.PrimaryKey.Single().ColumnName)
        Assert.Equal("c", tab.Rows.Find("cherry")("PH"))
    End Sub

    <Fact>
    Public Sub NewUserNoReturnsTheStoredNumberAndAddsOne()
        Dim first = data.getNewUserNo()
        Assert.Equal(first + 1, data.getNewUserNo())
        Assert.Equal(first + 2, data.ExeQueryExist_int32("select KeyVAL from config where KeyNm='cuUserNo'"))
        data.ExeNonQuerySQL("delete from config where KeyNm='cuUserNo'")
        Try
            Assert.Equal(0L, data.getNewUserNo())
        Finally
            data.ExeNonQuerySQL("INSERT INTO config (KeyNm, KeyVAL) VALUES ('cuUserNo', " & first + 2 & ")")
        End Try
        data.ExeNonQuerySQL("drop table config")
        Try
            Assert.Contains("config", Assert.Throws(Of SqlException)(Function() data.getNewUserNo()).Message)
        Finally
            data.ExeNonQuerySQL("CREATE TABLE config (KeyNm NVARCHAR(50) NOT NULL PRIMARY KEY, KeyVAL INT NOT NULL); INSERT INTO config (KeyNm, KeyVAL) VALUES ('cuUserNo', " & first + 2 & ")")
        End Try
    End Sub

    <Fact>
    Public Sub StoredProceduresReturnTheirValueAndRowsAffected()
        data.ExeNonQuerySQL("CREATE PROCEDURE CountWords AS select count(*) from Word where ID <= 3")
        Assert.Equal("3", data.ExeStoreProcedure("CountWords"))
        data.ExeNonQuerySQL("INSERT INTO Word (ID, WD) VALUES (60, 'plum')")
        data.ExeNonQuerySQL("CREATE PROCEDURE SetShape @WD nvarchar(50), @SH nvarchar(100) AS update Word set SH = @SH where WD = @WD")
        Dim parms = {New ClsData.aFieldParm("WD", "plum", SqlDbType.NVarChar), New ClsData.aFieldParm("SH", "round", SqlDbType.NVarChar)}
        Assert.Equal("1", data.ExeStoreProcedure("SetShape", parms))
        Assert.Equal("round", data.ExeQueryExist("select SH from Word where WD = 'plum'"))
    End Sub

    <Fact>
    Public Sub FailingStatementRaisesSqlException()
        Dim ex = Assert.Throws(Of SqlException)(Function() data.ExeNonQuerySQL("update NoSuchTable set a = 1"))
        Assert.Contains("NoSuchTable", ex.Message)
    End Sub
End Class
