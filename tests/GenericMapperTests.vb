Imports BELNOVIK.DataAccess.Mappers
Imports Xunit

''' <summary>
''' Name and Nickname start with known values, so the tests can see which properties the mapper
''' leaves alone.
''' </summary>
Public Class Person
    Public Property Id As Integer
    Public Property Name As String = "unknown"
    Public Property Nickname As String = "none"
End Class

Public Class GenericMapperTests
    ''' <summary>
    ''' Ann has ID 1, and the row with ID 2 has a NULL Name; there is no Nickname column.
    ''' </summary>
    Private Shared Function People() As DataTableReader
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(Integer))
        table.Columns.Add("Name", GetType(String))
        table.Rows.Add(1, "Ann")
        table.Rows.Add(2, DBNull.Value)
        Return table.CreateDataReader()
    End Function

    <Fact>
    Public Sub MapCopiesColumnsOntoPropertiesOfTheSameName()
        Dim reader As DataTableReader = People()
        Dim mapper As New GenericMapper(GetType(Person))
        ' Map reads the reader's current row, so Read must be called first.
        reader.Read()
        Dim ann As Person = CType(mapper.Map(reader), Person)
        Assert.Equal(1, ann.Id)
        Assert.Equal("Ann", ann.Name)
    End Sub

    <Fact>
    Public Sub NullColumnsAndPropertiesWithoutAColumnKeepTheConstructorsValue()
        Dim reader As DataTableReader = People()
        Dim mapper As New GenericMapper(GetType(Person))
        reader.Read()
        ' The first row is mapped and discarded only to move on to the second.
        mapper.Map(reader)
        reader.Read()
        Dim second As Person = CType(mapper.Map(reader), Person)
        Assert.Equal(2, second.Id)
        ' A NULL column leaves the initial value, and Nickname, which has no column, keeps "none"
        ' too.
        Assert.Equal("unknown", second.Name)
        Assert.Equal("none", second.Nickname)
    End Sub

    <Fact>
    Public Sub AColumnOfAnotherTypeThrowsNamingTheProperty()
        Dim table As New DataTable()
        table.Columns.Add("Id", GetType(String))
        table.Rows.Add("x")
        Dim reader As DataTableReader = table.CreateDataReader()
        reader.Read()
        ' Assert.Throws checks the exact type, so the failure must be a plain Exception whose
        ' message names ordinal 0 and property Id.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New GenericMapper(GetType(Person)).Map(reader))
        Assert.Equal("Error mapping ordinal 0 to property Id.", ex.Message)
    End Sub
End Class
