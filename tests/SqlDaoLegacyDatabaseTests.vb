Imports System.Data.SqlClient
Imports BELNOVIK.DataAccess
Imports BELNOVIK.DataAccess.Mappers
Imports Xunit

''' <summary>
''' Runs against the SQL Server stand-in (stubs/), which hands the SQL to PostgreSQL. The setting
''' BELNOVIK_SQLSERVER gives the connection string.
''' </summary>
Public Class SqlDaoLegacyDatabaseTests
    ''' <summary>
    ''' Hands every requested type to GenericMapper, so GetList and GetSingle map rows without a
    ''' mapper written for that type.
    ''' </summary>
    Private Class MapperFactory
        Implements IDataMapperFactory
        Public Function GetMapper(objectType As Type) As IDataMapper Implements IDataMapperFactory.GetMapper
            Return New GenericMapper(objectType)
        End Function
    End Class

    ''' <summary>
    ''' The environment variable wins when it is set; otherwise a local server on port 14330 is
    ''' used.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("BELNOVIK_SQLSERVER"), "Data Source=localhost,14330;User ID=sa;Password=stand-in;Encrypt=False")
    Private Shared ReadOnly Joined As New DateTime(2024, 2, 29, 13, 45, 10)
    Private ReadOnly dao As New SqlDaoLegacy(New SqlConnection(ConnectionString))
    ''' <summary>
    ''' Holds the rows affected by the constructor's insert, which the first test checks.
    ''' </summary>
    Private ReadOnly inserted As Integer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the table is dropped and refilled before every
    ''' test and no test sees another's changes.
    ''' </summary>
    Public Sub New()
        dao.ExecuteNonQuery(dao.GetSqlCommand("DROP TABLE IF EXISTS people; CREATE TABLE people (id int, name varchar(50), amount numeric(10, 2), active boolean, joined timestamp)"))
        ' @active and @joined appear in both row tuples, so both rows get the same flag and
        ' timestamp.
        Dim insert As SqlCommand = dao.GetSqlCommand("INSERT INTO people VALUES (@id1, @name1, @amount1, @active, @joined), (@id2, @name2, @amount2, @active, @joined)")
        insert.Parameters.Add(dao.CreateParameter("@id1", 1))
        insert.Parameters.Add(dao.CreateParameter("@name1", "Ann", 50))
        insert.Parameters.Add(dao.CreateParameter("@amount1", 12.5D))
        insert.Parameters.Add(dao.CreateParameter("@id2", 2))
        ' An empty string becomes a NULL parameter, so row 2 stores NULL as its name.
        insert.Parameters.Add(dao.CreateParameter("@name2", "", 50))
        ' A Decimal? with no value also becomes NULL, leaving row 2 with no amount.
        insert.Parameters.Add(dao.CreateParameter("@amount2", CType(Nothing, Decimal?)))
        insert.Parameters.Add(dao.CreateParameter("@active", True))
        ' DateTime2 keeps the full date and seconds, so the value read back in later tests
        ' compares equal to Joined.
        insert.Parameters.Add(dao.CreateParameter("@joined", Joined, SqlDbType.DateTime2))
        inserted = dao.ExecuteNonQuery(insert)
    End Sub

    Private Function Query(sql As String) As SqlCommand
        Return dao.GetSqlCommand(sql)
    End Function

    <Fact>
    Public Sub ExecuteNonQueryCountsRowsAndExecuteScalarReadsTheFirstValue()
        Assert.Equal(2, inserted)
        Assert.Equal("Ann", dao.ExecuteScalar(Query("SELECT name FROM people ORDER BY id")))
    End Sub

    <Fact>
    Public Sub SingleValuesAndStringListsComeBackTyped()
        Assert.Equal(12.5D, dao.GetSingleValue(Of Decimal)(Query("SELECT amount FROM people WHERE id = 1")))
        Assert.Equal(Joined, dao.GetSingleValue(Of DateTime)(Query("SELECT joined FROM people WHERE id = 2")))
        Assert.True(dao.GetSingleValue(Of Boolean)(Query("SELECT active FROM people WHERE id = 2")))
        Assert.Equal(1, dao.GetSingleInt32(Query("SELECT id FROM people WHERE name = 'Ann'")))
        Assert.Equal("Ann", dao.GetSingleString(Query("SELECT name FROM people WHERE id = 1")))
        ' The NULL name of row 2 is skipped.
        Assert.Equal({"Ann"}, dao.GetStringList(Query("SELECT name FROM people ORDER BY id")))
        Using reader As SqlDataReader = dao.GetReader(Query("SELECT name FROM people WHERE id = 1"))
            Assert.True(reader.Read())
            Assert.Equal("Ann", reader.GetString(0))
        End Using
    End Sub

    <Fact>
    Public Sub NoRowsAndNullGiveTheCommentedDefaults()
        Const NoRows As String = " FROM people WHERE id = 9"
        Assert.Null(dao.GetSingleValue(Of String)(Query("SELECT name" & NoRows)))
        Assert.Equal(0, dao.GetSingleInt32(Query("SELECT id" & NoRows)))
        Assert.Null(dao.GetSingleString(Query("SELECT name" & NoRows)))
        Assert.Null(dao.GetStringList(Query("SELECT name" & NoRows)))
        Assert.Null(dao.GetSingle(Of Person)(Query("SELECT id" & NoRows), New MapperFactory()))
        ' GetList gives an empty list where GetStringList and GetSingle give Nothing, so each
        ' needs its own no-rows check.
        Assert.Empty(dao.GetList(Of Person)(Query("SELECT id" & NoRows), New MapperFactory()))
        ' Here the row exists but its amount is NULL, which comes back as the type's default 0
        ' rather than as an error.
        Assert.Equal(0D, dao.GetSingleValue(Of Decimal)(Query("SELECT amount FROM people WHERE id = 2")))
        ' amount::int uses PostgreSQL cast syntax; casting NULL keeps it NULL, so GetSingleInt32
        ' again yields 0.
        Assert.Equal(0, dao.GetSingleInt32(Query("SELECT amount::int FROM people WHERE id = 2")))
        Assert.Null(dao.GetSingleString(Query("SELECT name FROM people WHERE id = 2")))
    End Sub

    <Fact>
    Public Sub GetListAndGetSingleMapRowsThroughTheCallersFactory()
        Dim people As List(Of Person) = dao.GetList(Of Person)(Query("SELECT id, name FROM people ORDER BY id"), New MapperFactory())
        Assert.Equal({1, 2}, people.Select(Function(p) p.Id))
        ' Row 2's NULL name is expected to reach Person as "unknown", so that default is applied
        ' during mapping rather than in the query.
        Assert.Equal({"Ann", "unknown"}, people.Select(Function(p) p.Name))
        Dim command As SqlCommand = Query("SELECT id, name FROM people WHERE id = @id")
        command.Parameters.Add(dao.CreateParameter("@id", 1))
        Assert.Equal("Ann", dao.GetSingle(Of Person)(command, New MapperFactory()).Name)
    End Sub

    <Fact>
    Public Sub StoredProcedureReturnsItsOutputParameter()
        ' CREATE OR REPLACE lets every test instance run this again without failing; the INOUT
        ' argument is what the output parameter binds to.
        dao.ExecuteNonQuery(Query("CREATE OR REPLACE PROCEDURE add_numbers(a int, b int, INOUT total int) LANGUAGE plpgsql AS $$ BEGIN total := a + b; END $$"))
        Dim command As SqlCommand = dao.GetSprocCommand("add_numbers")
        command.Parameters.Add(dao.CreateParameter("@a", 2))
        command.Parameters.Add(dao.CreateParameter("@b", 40))
        Dim total As SqlParameter = dao.CreateOutputParameter("@total", SqlDbType.Int)
        command.Parameters.Add(total)
        dao.ExecuteNonQuery(command)
        Assert.Equal(42, total.Value)
    End Sub

    <Fact>
    Public Sub FailuresComeBackWrappedWithTheCauseInside()
        ' Assert.Throws wants the exact type, so the DAO wraps the SqlException in a plain
        ' Exception instead of letting it pass through.
        Dim failed As Exception = Assert.Throws(Of Exception)(Function() dao.ExecuteNonQuery(Query("SELECT * FROM no_such_table")))
        Assert.Equal("Error executing query", failed.Message)
        Assert.IsType(Of SqlException)(failed.InnerException)
        ' An int column read as Long does not cast.
        failed = Assert.Throws(Of Exception)(Function() dao.GetSingleValue(Of Long)(Query("SELECT id FROM people WHERE id = 1")))
        ' Unlike the message above, this one marks a failure while converting a value the query
        ' did return.
        Assert.Equal("Error populating data", failed.Message)
        Assert.IsType(Of InvalidCastException)(failed.InnerException)
    End Sub
End Class
