Imports System.Data.SqlClient
Imports BELNOVIK.DataAccess
Imports BELNOVIK.DataAccess.Mappers
Imports BELNOVIK.IO
Imports BELNOVIK.Security

''' <summary>
''' A caller of BELNOVIK: hashing, a safe file name, and SqlDaoLegacy against the SQL Server given
''' by the setting BELNOVIK_SQLSERVER (by default the stand-in from stubs/).
''' </summary>
Module Program
    Public Class Product
        Public Property Id As Integer
        Public Property Name As String
        Public Property Price As Decimal
    End Class

    ''' <summary>
    ''' The caller decides which mapper serves a type; here GenericMapper serves every type.
    ''' </summary>
    Private Class MapperFactory
        Implements IDataMapperFactory
        Public Function GetMapper(objectType As Type) As IDataMapper Implements IDataMapperFactory.GetMapper
            Return New GenericMapper(objectType)
        End Function
    End Class

    Sub Main()
        Dim salt As String = Encryption.CreateSalt(16)
        Console.WriteLine("Hash of 'secret': " & Encryption.Hash("secret", salt))
        Console.WriteLine("Download name: " & Files.SafeDownloadFilename("Price list, 2024; final.pdf"))

        ' The two-argument If returns the environment variable's value when it is set and the
        ' built-in connection string only when the variable is Nothing.
        Dim connectionString As String = If(Environment.GetEnvironmentVariable("BELNOVIK_SQLSERVER"), "Data Source=localhost,14330;User ID=sa;Password=stand-in;Encrypt=False")
        Dim dao As New SqlDaoLegacy(New SqlConnection(connectionString))
        ' Dropping the table first makes repeated runs start from an empty products table, so the
        ' insert and the listing below give the same output each time.
        dao.ExecuteNonQuery(dao.GetSqlCommand("DROP TABLE IF EXISTS products; CREATE TABLE products (id int, name varchar(50), price numeric(10, 2))"))
        ' One statement inserts two rows, and all six named parameters must be added before it
        ' runs.
        Dim insert As SqlCommand = dao.GetSqlCommand("INSERT INTO products VALUES (@id1, @name1, @price1), (@id2, @name2, @price2)")
        insert.Parameters.Add(dao.CreateParameter("@id1", 1))
        ' The third argument, 50, matches the varchar(50) width of the name column.
        insert.Parameters.Add(dao.CreateParameter("@name1", "Tea", 50))
        ' The D suffix makes 3.5 a Decimal, the type of Product.Price and of the numeric(10, 2)
        ' column.
        insert.Parameters.Add(dao.CreateParameter("@price1", 3.5D))
        insert.Parameters.Add(dao.CreateParameter("@id2", 2))
        insert.Parameters.Add(dao.CreateParameter("@name2", "Coffee", 50))
        insert.Parameters.Add(dao.CreateParameter("@price2", 4.25D))
        ' The statement inserts two rows, so two is the count expected here.
        Console.WriteLine("Rows inserted: " & dao.ExecuteNonQuery(insert))

        ' ORDER BY id lists Tea before Coffee, and each row is turned into a Product by the
        ' GenericMapper the factory returns.
        For Each item As Product In dao.GetList(Of Product)(dao.GetSqlCommand("SELECT id, name, price FROM products ORDER BY id"), New MapperFactory())
            ' InvariantCulture keeps "." as the decimal separator on every machine, so the price
            ' prints as 4.25 and not 4,25.
            Console.WriteLine(item.Id & " " & item.Name & " " & item.Price.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
    End Sub
End Module
