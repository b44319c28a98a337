' Builds SqlCommand and SqlParameter objects bound to one shared SqlConnection and runs those
' commands, returning row counts, scalars, single values, string lists or objects mapped from
' rows. Parameter helpers turn absent values (Nothing, empty strings, Nullable without a value, a
' sentinel Guid) into DBNull so SQL receives NULL. Each execute method opens the command's
' connection if it is not already open and wraps any failure in a System.Exception whose
' InnerException holds the original error. Row mapping goes to the IDataMapper that an
' IDataMapperFactory returns for the requested type.
Imports System.Data.SqlClient
Imports BELNOVIK.DataAccess.Mappers

Namespace DataAccess
	''' <summary>
	''' Wraps one SqlConnection that every command from this class shares. Every Execute/Get method
	''' closes it when it returns (GetReader when its reader is closed), so the caller cannot keep
	''' it open across calls.
	''' </summary>
	Public Class SqlDaoLegacy

#Region "Declarations"
        ''' <summary>
        ''' Held for the DAO's lifetime and given to every command it builds.
        ''' </summary>
        Private _sharedConnection As SqlConnection
#End Region
#Region "Properties"
        Public Property SharedConnection() As SqlConnection
            Get
                ' Commands read this property when they are built, so a DAO made with the
                ' parameterless constructor must have SharedConnection set before GetSqlCommand or
                ' GetSprocCommand is called.
                If _sharedConnection Is Nothing Then
                    Throw New System.Exception("No connection defined for SqlDao.")
                End If
                Return _sharedConnection
            End Get
            Set(ByVal value As SqlConnection)
                _sharedConnection = value
            End Set
        End Property
#End Region

#Region "Constructors"
        Public Sub New()

        End Sub

        Public Sub New(ByVal connection As SqlConnection)
            Me.SharedConnection = connection
        End Sub

#End Region

#Region "Parameter Population Methods"
        ''' <summary>
        ''' The returned command holds the shared connection, and the execute methods below open and
        ''' close command.Connection rather than a connection of their own.
        ''' </summary>
        Public Function GetSqlCommand(ByVal sqlQuery As String) As SqlCommand
            Dim command As New SqlCommand()
            command.Connection = Me.SharedConnection
            command.CommandType = CommandType.Text
            command.CommandText = sqlQuery
            Return command
        End Function

        Public Function GetSprocCommand(ByVal sprocName As String) As SqlCommand
            ' The procedure name becomes CommandText; the caller adds parameters through
            ' Parameters.Add.
            Dim command As New SqlCommand(sprocName)
            command.Connection = Me.SharedConnection
            command.CommandType = CommandType.StoredProcedure
            Return command
        End Function

        ''' <summary>
        ''' Sends SQL NULL through DBNull.Value; the typed CreateParameter overloads return this for
        ''' their absent values.
        ''' </summary>
        Public Function CreateNullParameter(ByVal name As String, ByVal paramType As SqlDbType) As SqlParameter
            Dim parameter As New SqlParameter
            parameter.SqlDbType = paramType
            parameter.ParameterName = name
            parameter.Value = DBNull.Value
            parameter.Direction = ParameterDirection.Input

            Return parameter
        End Function

        ''' <summary>
        ''' For variable-length types such as VarChar, so the declared size travels with the NULL.
        ''' </summary>
        Public Function CreateNullParameter(ByVal name As String, ByVal paramType As SqlDbType, ByVal size As Integer) As SqlParameter
            Dim parameter As New SqlParameter
            parameter.SqlDbType = paramType
            parameter.ParameterName = name
            parameter.Size = size
            parameter.Value = DBNull.Value
            parameter.Direction = ParameterDirection.Input

            Return parameter
        End Function

        ''' <summary>
        ''' No value is set; after the command runs, ADO.NET writes the server's output into Value.
        ''' Variable-length output types such as VarChar need the size overload so the returned
        ''' value has room.
        ''' </summary>
        Public Function CreateOutputParameter(ByVal name As String, ByVal paramType As SqlDbType) As SqlParameter
            Dim parameter As New SqlParameter
            parameter.SqlDbType = paramType
            parameter.ParameterName = name
            parameter.Direction = ParameterDirection.Output

            Return parameter
        End Function

        Public Function CreateOutputParameter(ByVal name As String, ByVal paramType As SqlDbType, ByVal size As Integer) As SqlParameter
            Dim parameter As New SqlParameter
            parameter.SqlDbType = paramType
            parameter.Size = size
            parameter.ParameterName = name
            parameter.Direction = ParameterDirection.Output

            Return parameter
        End Function

        ''' <summary>
        ''' Shared by the typed overloads, which set Value themselves afterwards.
        ''' </summary>
        Private Function CreateInputParameter(ByVal name As String, ByVal paramType As SqlDbType) As SqlParameter
            Dim input As New SqlParameter
            input.SqlDbType = paramType
            input.ParameterName = name
            input.Direction = ParameterDirection.Input

            Return input
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As Guid) As SqlParameter
            Dim input As SqlParameter
            ' A Guid equal to NullValues.NullGuid stands for no value and is sent as NULL; any
            ' other Guid is sent as given.
            If value.Equals(NullValues.NullGuid) Then
                Return CreateNullParameter(name, SqlDbType.UniqueIdentifier)
            Else
                input = CreateInputParameter(name, SqlDbType.UniqueIdentifier)
                input.Value = value
            End If

            Return input
        End Function
        Public Function CreateParameter(ByVal name As String, ByVal value As Integer) As SqlParameter
            Dim input As SqlParameter
            input = CreateInputParameter(name, SqlDbType.Int)
            input.Value = value

            Return input
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As Int16) As SqlParameter
            Dim input As SqlParameter
            input = CreateInputParameter(name, SqlDbType.SmallInt)
            input.Value = value

            Return input
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As Boolean) As SqlParameter
            Dim input As SqlParameter
            input = CreateInputParameter(name, SqlDbType.Bit)
            ' Bit values are sent as Int16: True becomes 1 and False becomes 0.
            input.Value = Convert.ToInt16(value)

            Return input
        End Function

        ''' <summary>
        ''' The caller picks the SQL date type, for example SqlDbType.Date or SqlDbType.DateTime,
        ''' since a DateTime fits several.
        ''' </summary>
        Public Function CreateParameter(ByVal name As String, ByVal value As DateTime, ByVal paramType As SqlDbType) As SqlParameter
            Dim input As SqlParameter
            input = CreateInputParameter(name, paramType)
            input.Value = value

            Return input
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As Decimal) As SqlParameter
            Dim input As SqlParameter
            input = CreateInputParameter(name, SqlDbType.Decimal)
            input.Value = value

            Return input
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As String, ByVal size As Integer, Optional ByVal useUnicode As Boolean = False) As SqlParameter
            Dim parameter As SqlParameter
            Dim dbType As SqlDbType
            If useUnicode = True Then
                dbType = SqlDbType.NVarChar
            Else
                dbType = SqlDbType.VarChar
            End If

            ' Nothing and the empty string both become NULL; e.g. ("@Code", "", 10) yields a NULL
            ' VarChar of size 10, and useUnicode True switches to NVarChar.
            If String.IsNullOrEmpty(value) Then
                Return CreateNullParameter(name, dbType, size)
            Else
                parameter = CreateInputParameter(name, dbType)
                parameter.Value = value
                parameter.Size = size
            End If

            Return parameter
        End Function

        ''' <summary>
        ''' VarBinary with no size; the length overload below uses fixed-length Binary with the
        ''' given size.
        ''' </summary>
        Public Function CreateParameter(ByVal name As String, ByVal value As Byte()) As SqlParameter
            Dim parameter As SqlParameter
            parameter = CreateInputParameter(name, SqlDbType.VarBinary)

            parameter.Value = value

            Return parameter
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As Byte(), ByVal length As Integer) As SqlParameter
            Dim parameter As SqlParameter
            parameter = CreateInputParameter(name, SqlDbType.Binary)
            parameter.Size = length
            parameter.Value = value

            Return parameter
        End Function

        ''' <summary>
        ''' The Nullable overloads send NULL of the same SQL type when HasValue is False, and
        ''' otherwise behave like their non-nullable counterparts.
        ''' </summary>
        Public Function CreateParameter(ByVal name As String, ByVal value As Integer?) As SqlParameter
            Dim input As SqlParameter

            If Not value.HasValue Then
                Return CreateNullParameter(name, SqlDbType.Int)
            Else
                input = CreateInputParameter(name, SqlDbType.Int)
                input.Value = value.Value
            End If

            Return input
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As Int16?) As SqlParameter
            Dim input As SqlParameter
            If Not value.HasValue Then
                Return CreateNullParameter(name, SqlDbType.SmallInt)
            Else
                input = CreateInputParameter(name, SqlDbType.SmallInt)
                input.Value = value.Value
            End If

            Return input
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As Boolean?) As SqlParameter
            Dim input As SqlParameter
            If Not value.HasValue Then
                Return CreateNullParameter(name, SqlDbType.Bit)
            Else
                input = CreateInputParameter(name, SqlDbType.Bit)
                input.Value = Convert.ToInt16(value.Value)
            End If

            Return input
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As DateTime?, ByVal paramType As SqlDbType) As SqlParameter
            Dim input As SqlParameter
            If Not value.HasValue Then
                Return CreateNullParameter(name, paramType)
            Else
                input = CreateInputParameter(name, paramType)
                input.Value = value
            End If

            Return input
        End Function

        Public Function CreateParameter(ByVal name As String, ByVal value As Decimal?) As SqlParameter
            Dim input As SqlParameter
            If Not value.HasValue Then
                Return CreateNullParameter(name, SqlDbType.Decimal)
            Else
                input = CreateInputParameter(name, SqlDbType.Decimal)
                input.Value = value.Value
            End If

            Return input
        End Function

#End Region

#Region "Crud Methods"
        ''' <summary>
        ''' Returns the count the server reports; for statements other than INSERT, UPDATE and
        ''' DELETE, ADO.NET reports -1.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal command As SqlCommand) As Integer
            Dim rowsAffected As Integer = 0
            Try
                ' Opens only when not already open, so a caller may open the connection first; it
                ' is still closed in Finally.
                If command.Connection.State <> ConnectionState.Open Then
                    command.Connection.Open()
                End If
                
                rowsAffected = command.ExecuteNonQuery()

            Catch ex As System.Exception
                Throw New System.Exception("Error executing query", ex)
            Finally
                command.Connection.Close()
            End Try

            Return rowsAffected
        End Function

        ''' <summary>
        ''' Returns the first column of the first row, Nothing when there are no rows and
        ''' DBNull.Value when that column is NULL; the connection closes in Finally after that value
        ''' is taken.
        ''' </summary>
        Public Function ExecuteScalar(ByVal command As SqlCommand) As Object
            Try
                If command.Connection.State <> ConnectionState.Open Then
                    command.Connection.Open()
                End If

                Return command.ExecuteScalar()
            Catch ex As Exception
                Throw New System.Exception("Error executing query", ex)
            Finally
                command.Connection.Close()
            End Try
        End Function

        ''' <summary>
        ''' The caller owns the returned reader and must close it, since until then the shared
        ''' connection stays open; on failure the connection is closed here before rethrowing.
        ''' </summary>
        <Obsolete("Remove immediately")> _
        Public Function GetReader(ByVal command As SqlCommand) As SqlDataReader
            Try
                If command.Connection.State <> ConnectionState.Open Then
                    command.Connection.Open()
                End If
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch ex As Exception
                command.Connection.Close()
                Throw New System.Exception("Error executing query", ex)
            End Try
        End Function

        ''' <summary>
        ''' Reads only the first column of the first row; the result stays at T's default when there
        ''' are no rows or the value is NULL. DirectCast does not convert, so T must match the boxed
        ''' column type exactly: an int column read as GetSingleValue(Of Long) throws, wrapped as
        ''' "Error populating data".
        ''' </summary>
        Public Function GetSingleValue(Of T)(ByVal command As SqlCommand) As T
            Dim result As T = Nothing
            Try
                If command.Connection.State <> ConnectionState.Open Then
                    command.Connection.Open()
                End If
                Dim reader As SqlDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    reader.Read()
                    If reader.IsDBNull(0) = False Then
                        result = DirectCast(reader.Item(0), T)
                    End If
                    reader.Close()
                End If
            Catch ex As Exception
                Throw New System.Exception("Error populating data", ex)
            Finally
                command.Connection.Close()
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Returns 0 both for no rows and for a NULL value, so a caller cannot tell these from a
        ''' stored 0; GetInt32 throws for columns that are not int.
        ''' </summary>
        Public Function GetSingleInt32(ByVal command As SqlCommand) As Int32
            Dim result As Int32 = 0
            Try
                If command.Connection.State <> ConnectionState.Open Then
                    command.Connection.Open()
                End If
                Dim reader As SqlDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    reader.Read()
                    If reader.IsDBNull(0) = False Then
                        result = reader.GetInt32(0)
                    End If
                    reader.Close()
                End If
            Catch ex As Exception
                Throw New System.Exception("Error populating data", ex)
            Finally
                command.Connection.Close()
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Returns Nothing for no rows or a NULL first value.
        ''' </summary>
        Public Function GetSingleString(ByVal command As SqlCommand) As String
            Dim result As String = Nothing
            Try
                If command.Connection.State <> ConnectionState.Open Then
                    command.Connection.Open()
                End If
                Dim reader As SqlDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    reader.Read()
                    If reader.IsDBNull(0) = False Then
                        result = reader.GetString(0)
                    End If
                    reader.Close()
                End If
            Catch ex As Exception
                Throw New System.Exception("Error populating data", ex)
            Finally
                command.Connection.Close()
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Returns Nothing, not an empty list, when the query yields no rows; NULL values are
        ''' skipped, so rows "a", NULL, "b" give a list of two.
        ''' </summary>
        Public Function GetStringList(ByVal command As SqlCommand) As List(Of String)
            Dim result As List(Of String) = Nothing
            Try
                If command.Connection.State <> ConnectionState.Open Then
                    command.Connection.Open()
                End If
                Dim reader As SqlDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    result = New List(Of String)
                    While reader.Read()
                        If reader.IsDBNull(0) = False Then
                            result.Add(reader.GetString(0))
                        End If
                    End While
                    reader.Close()
                End If
            Catch ex As Exception
                Throw New System.Exception("Error populating data", ex)
            Finally
                command.Connection.Close()
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Maps only the first row with the mapper the factory gives for T; further rows are
        ''' ignored, and Nothing is returned when there are none.
        ''' </summary>
        Public Function GetSingle(Of T As Class)(ByVal command As SqlCommand, ByVal factory As IDataMapperFactory) As T
            Dim result As T = Nothing
            Try
                If command.Connection.State <> ConnectionState.Open Then
                    command.Connection.Open()
                End If
                Dim reader As SqlDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    reader.Read()
                    result = CType(factory.GetMapper(GetType(T)).Map(reader), T)
                    reader.Close()
                End If
            Catch ex As Exception
                Throw New System.Exception("Error populating data", ex)
            Finally
                command.Connection.Close()
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Unlike GetStringList, returns an empty list when there are no rows. The mapper is
        ''' fetched once and reused for every row, so a mapper that caches ordinals on its first
        ''' Map, such as GenericMapper, builds them from the first row.
        ''' </summary>
        Public Function GetList(Of T As Class)(ByVal command As SqlCommand, ByVal factory As IDataMapperFactory) As List(Of T)
            Dim result As New List(Of T)

            Try
                If command.Connection.State <> ConnectionState.Open Then
                    command.Connection.Open()
                End If
                Dim reader As SqlDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    Dim mapper As IDataMapper = factory.GetMapper(GetType(T))
                    While reader.Read()
                        result.Add(CType(mapper.Map(reader), T))
                    End While
                    reader.Close()
                End If
            Catch ex As Exception
                Throw New System.Exception("Error populating data", ex)
            Finally
                command.Connection.Close()
            End Try

            Return result
        End Function

#End Region

	End Class
End Namespace
