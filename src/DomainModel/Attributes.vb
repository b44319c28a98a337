' Returns the first attribute of type T applied directly to the named public property of the
' instance's runtime type, or Nothing when none is applied; the name must match an existing public
' property.
Imports System.Reflection

Namespace DomainModel
    Public Module Attributes
        Public Function GetAttributeFrom(Of T As Attribute)(instance As Object, propertyName As String) As T
            Dim attrType As Type = GetType(T)
            Dim prop As PropertyInfo = instance.GetType().GetProperty(propertyName)
            If prop.GetCustomAttributes(attrType, False).Count > 0 Then
                Return CType(prop.GetCustomAttributes(attrType, False).First(), T)
            End If
            Return Nothing
        End Function
    End Module
End Namespace
