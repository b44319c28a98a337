' Contract for finding the IDataMapper that builds objects of a given type.
Namespace DataAccess.Mappers
Public Interface IDataMapperFactory
    Function GetMapper(objectType As Type) As IDataMapper
End Interface
End Namespace
