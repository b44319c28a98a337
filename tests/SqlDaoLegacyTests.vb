Imports System.Data.SqlClient
Imports BELNOVIK.DataAccess
Imports Xunit

Public Class SqlDaoLegacyTests
    ''' <summary>
    ''' No test in this class executes a command, so the connection is never opened and no server is
    ''' needed.
    ''' </summary>
    Private ReadOnly dao As New SqlDaoLegacy(New SqlConnection("Data Source=localhost"))

    <Fact>
    Public Sub CommandsCarryTheTextTypeAndSharedConnection()
        Dim query As SqlCommand = dao.GetSqlCommand("SELECT 1")
        Dim sproc As SqlCommand = dao.GetSprocCommand("add_numbers")
        Assert.Equal(CommandType.Text, query.CommandType)
        Assert.Equal("SELECT 1", query.CommandText)
        Assert.Equal(CommandType.StoredProcedure, sproc.CommandType)
        Assert.Equal("add_numbers", sproc.CommandText)
        ' Assert.Same checks identity: the command reuses the DAO's own connection object.
        Assert.Same(dao.SharedConnection, sproc.Connection)
    End Sub

    <Fact>
    Public Sub CommandsNeedAConnection()
        ' The parameterless constructor leaves no connection, and building a command then throws a
        ' plain Exception with this message.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New SqlDaoLegacy().GetSqlCommand("SELECT 1"))
        Assert.Equal("No connection defined for SqlDao.", ex.Message)
    End Sub

    <Fact>
    Public Sub ParametersCarryTheirTypeValueAndDirection()
        Dim flag As SqlParameter = dao.CreateParameter("@flag", True)
        Assert.Equal(SqlDbType.Bit, flag.SqlDbType)
        ' A Boolean is stored as the Short 1 with type Bit, not as True.
        Assert.Equal(CShort(1), flag.Value)
        Dim id As Guid = Guid.NewGuid()
        Assert.Equal(id, dao.CreateParameter("@id", id).Value)
        ' The trailing True selects NVarChar; without it, as below, strings get VarChar.
        Dim name As SqlParameter = dao.CreateParameter("@name", "Ann", 50, True)
        Assert.Equal(SqlDbType.NVarChar, name.SqlDbType)
        Assert.Equal(50, name.Size)
        Dim total As SqlParameter = dao.CreateOutputParameter("@total", SqlDbType.VarChar, 20)
        Assert.Equal(ParameterDirection.Output, total.Direction)
        Assert.Equal(20, total.Size)
    End Sub

    <Fact>
    Public Sub MissingValuesBecomeNullParameters()
        ' The NullGuid marker becomes DBNull yet keeps its UniqueIdentifier type and Input
        ' direction.
        Dim noGuid As SqlParameter = dao.CreateParameter("@id", NullValues.NullGuid)
        Assert.Equal(SqlDbType.UniqueIdentifier, noGuid.SqlDbType)
        Assert.Equal(DBNull.Value, noGuid.Value)
        Assert.Equal(ParameterDirection.Input, noGuid.Direction)
        ' Nothing and the empty string both become DBNull, and the given size still applies.
        For Each text As String In {Nothing, ""}
            Dim name As SqlParameter = dao.CreateParameter("@name", text, 50)
            Assert.Equal(SqlDbType.VarChar, name.SqlDbType)
            Assert.Equal(DBNull.Value, name.Value)
            Assert.Equal(50, name.Size)
        Next
        Assert.Equal(DBNull.Value, dao.CreateParameter("@count", CType(Nothing, Integer?)).Value)
    End Sub
End Class
