' Gives derived types equality by value, using reflection. Two instances are equal when every
' public property holds matching values, and the hash code is built from the same property values.
' The typed Equals does the comparison and passes each property to CheckValue; the object overload
' and the = and <> operators all lead into it.
Imports System.Reflection

Namespace DomainModel
''' <summary>
''' Not used, unable to hydrate from EF
''' </summary>
Public MustInherit Class ValueObject(Of T As ValueObject(Of T))
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False

        If ReferenceEquals(Me, obj) Then Return True

        Dim other = TryCast(obj, ValueObject(Of T))

        If other IsNot Nothing Then Return Equals(DirectCast(other, T))

        Return False
    End Function

    Public Overloads Function Equals(other As T) As Boolean
        If other Is Nothing Then Return False

        If ReferenceEquals(Me, other) Then Return True

        ' Properties come from the runtime type of Me and are read from other through the same
        ' PropertyInfo objects.
        Dim properties = [GetType]().GetProperties()

        If properties.Any() Then
            Return properties.All(Function(p) CheckValue(p, other))
        End If

        ' A type with no public properties equals any non-null T.
        Return True
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim toggle As Boolean = False
        Dim result = 31
        Dim counter = 1

        Dim properties = [GetType]().GetProperties()

        If properties.Any() Then
            For Each p As PropertyInfo In properties
                Dim value = p.GetValue(Me, Nothing)

                If value IsNot Nothing Then
                    ' Multiplies alternately by 114 and 59, adds the property's hash, and takes
                    ' the remainder by Integer.MaxValue in Long arithmetic so the result fits back
                    ' into an Integer.
                    result = CInt((CLng(result) * (If(toggle, 59, 114)) + value.GetHashCode()) Mod Integer.MaxValue)

                    toggle = Not toggle
                Else
                    ' Each null property XORs counter * 13 into the result, which is 13 because
                    ' counter stays 1.
                    result = result Xor (counter * 13)
                End If
            Next
        End If

        Return result
    End Function

    Public Shared Operator =(left As ValueObject(Of T), right As ValueObject(Of T)) As Boolean
        If System.Object.Equals(left, Nothing) Then
            Return (System.Object.Equals(right, Nothing))
        Else
            Return left.Equals(right)
        End If
    End Operator

    Public Shared Operator <>(left As ValueObject(Of T), right As ValueObject(Of T)) As Boolean
        Return Not (left = right)
    End Operator

    Private Function CheckValue(p As PropertyInfo, other As T) As Boolean
        Dim valueForThisProperty = p.GetValue(Me, Nothing)
        Dim valueForOtherProperty = p.GetValue(other, Nothing)

        ' A null on either side makes the property unequal, even when both sides are null.
        If ((valueForThisProperty Is Nothing) Or (valueForOtherProperty Is Nothing)) Then Return False

        If (GetType(T).IsAssignableFrom(valueForThisProperty.GetType())) Then
            'If property is derived from ValueObject, use ReferenceEquals() to avoid infinite looping
            Return ReferenceEquals(valueForThisProperty, valueForOtherProperty)
        Else
            'Property is not derived from ValueObject, Call .Equals() for property
            Return valueForThisProperty.Equals(valueForOtherProperty)
        End If
    End Function
End Class

End Namespace
