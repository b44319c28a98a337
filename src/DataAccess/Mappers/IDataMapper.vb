' Contract for building an object from the IDataReader's current row.
Imports System.Data

Namespace DataAccess.Mappers
Public Interface IDataMapper
    Function Map(reader As IDataReader) As Object
End Interface
End Namespace
