' Copies the current row of an IDataReader into a new instance of DtoType by matching public
' property names to column names. The first Map call reads the reader's columns once and caches a
' property-to-ordinal list that every later call reuses, so one mapper instance should only see
' readers with the same column layout. DtoType needs a public parameterless constructor for
' Activator.CreateInstance.
Imports System.Data
Imports System.Reflection

Namespace DataAccess.Mappers
    Public Class GenericMapper
        Implements IDataMapper

#Region "Declarations"
        Private _isInitialized As Boolean = False
        Private Class PropertyOrdinalMap
            Public Property [Property] As PropertyInfo
            Public Property Ordinal As Integer
        End Class
        Private PropertyOrdinalMappings As List(Of PropertyOrdinalMap)
#End Region

#Region "Properties"
        Private m_DtoType As Type
        Public Property DtoType As Type
            Get
                Return m_DtoType
            End Get
            Set(value As Type)
                m_DtoType = value
            End Set
        End Property
#End Region

#Region "Constructor"
        Public Sub New(type As Type)
            Me.DtoType = type
        End Sub
#End Region

#Region "Private Methods"
        Private Sub InitializeMapper(reader As IDataReader)
            PopulatePropertyOrdinalMappings(reader)

            _isInitialized = True
        End Sub

        ''' <summary>
        ''' Rebuilds the cache from this reader's columns but does not set _isInitialized, so the
        ''' next Map call still rebuilds it from its own reader.
        ''' </summary>
        Public Sub PopulatePropertyOrdinalMappings(reader As IDataReader)
            PropertyOrdinalMappings = New List(Of PropertyOrdinalMap)
            For Each p As PropertyInfo In DtoType.GetProperties()
                Dim map As New PropertyOrdinalMap
                map.Property = p

                'If we can find the ordinal for the property, set it as the ordinal.  If not, ignore that property
                Try
                    ' GetOrdinal throws when no column has the name, so such properties are
                    ' skipped; e.g. a type with Id and Name read against columns Id and Total gets
                    ' one mapping.
                    map.Ordinal = reader.GetOrdinal(p.Name)
                    PropertyOrdinalMappings.Add(map)
                Catch
                    'do nothing.  This is intentional
                End Try
            Next
        End Sub
#End Region

#Region "IDataMapper Implementation"
        Public Function Map(reader As IDataReader) As Object Implements IDataMapper.Map
            If Not _isInitialized Then
                InitializeMapper(reader)
            End If

            Dim result As Object = Activator.CreateInstance(DtoType)
            For Each mapping As PropertyOrdinalMap In PropertyOrdinalMappings
                ' A NULL column leaves the property at whatever value the constructor gave it.
                If reader.IsDBNull(mapping.Ordinal) Then
                    Continue For
                End If
                Try
                    ' A value the property's type cannot accept, such as a string column into an
                    ' Integer property, is rethrown with the ordinal and property name.
                    mapping.Property.SetValue(result, reader.GetValue(mapping.Ordinal), Nothing)
                Catch ex As Exception
                    Throw New Exception("Error mapping ordinal " & mapping.Ordinal & " to property " & mapping.Property.Name & ".", ex)
                End Try
            Next
            Return result
        End Function
#End Region

    End Class
End Namespace
