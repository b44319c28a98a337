' Base for persisted entities whose identity is UniqueID: two entities are equal, and hash alike,
' only when both are saved and their IDs are equal. An entity counts as unsaved while its ID is
' Nothing or, for Int16, Int32 and Int64 IDs, equals -1. The = and <> operators go through
' Equals(Object), so they follow the same rule.
Imports System.Runtime.Serialization

Namespace DomainModel
    <DataContract> _
    Partial Public MustInherit Class DomainEntity(Of T)
        Implements IPersistent(Of T), IEquatable(Of T)
#Region "Identity"
        <DataMember> Public Property UniqueID As T

        Public Function IsTransient() As Boolean Implements IPersistent(Of T).IsTransient
            Dim result As Boolean = False
            If Me.UniqueID Is Nothing Then
                Return True
            End If
            Dim typeOfUniqueIDProperty As Type = Me.UniqueID.GetType()
            ' Integer IDs use -1 as the unsaved marker: UniqueID 42 is saved, -1 is not.
            If typeOfUniqueIDProperty Is GetType(Int32) Or typeOfUniqueIDProperty Is GetType(Int16) Or typeOfUniqueIDProperty Is GetType(Int64) Then
                result = (CLng(CObj(Me.UniqueID)) = -1)
            Else
                result = Me.UniqueID.Equals(Nothing)
            End If

            Return result
        End Function
#End Region

#Region "IEquatable(Of T) Implementation"
        Public Overloads Function Equals(other As T) As Boolean Implements IEquatable(Of T).Equals
            ' Compares with an ID; an unsaved entity equals no ID, as in Equals(Object).
            Return Not Me.IsTransient() AndAlso Me.UniqueID.Equals(other)
        End Function
#End Region

#Region "Base Class Equality Method Implementations"
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing OrElse Not (TypeOf obj Is DomainEntity(Of T)) Then
                Return False
            End If
            If Object.ReferenceEquals(Me, obj) Then
                Return True
            End If

            Dim objAsDomainEntity As DomainEntity(Of T) = CType(obj, DomainEntity(Of T))
            ' An unsaved entity equals only itself, so two new entities are unequal unless they
            ' are the same object.
            If objAsDomainEntity.IsTransient() OrElse Me.IsTransient() Then
                Return False
            Else
                Return objAsDomainEntity.UniqueID.Equals(Me.UniqueID)
            End If
        End Function

        Public Overrides Function GetHashCode() As Int32
            ' Saved entities hash by ID so equal entities hash alike; unsaved ones fall back to
            ' the object hash, matching their reference-only equality.
            If Not Me.IsTransient() Then
                Return Me.UniqueID.GetHashCode() Xor 31 ' XOR for random distribution. (http://blogs.msdn.com/bcl/archive/2004/05/10/128958.aspx)
            Else
                Return MyBase.GetHashCode()
            End If
        End Function

#End Region

#Region "Operator Overrides"
        Public Shared Operator =(left As DomainEntity(Of T), right As DomainEntity(Of T)) As Boolean
            ' Object.Equals avoids recursing into this operator; two Nothing operands are equal
            ' and a single Nothing is not.
            If Object.Equals(left, Nothing) Then
                Return (Object.Equals(right, Nothing))
            Else
                Return left.Equals(right)
            End If
        End Operator

        Public Shared Operator <>(left As DomainEntity(Of T), right As DomainEntity(Of T)) As Boolean
            Return Not (left = right)
        End Operator
#End Region
    End Class
End Namespace
