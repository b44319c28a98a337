' Base for class-style enumerations whose items are public shared fields of a subclass, each
' holding an integer value and a display name. GetAll finds those items by reflection, and
' FromValue and FromDisplayName look one up or throw. T needs a parameterless constructor because
' GetAll creates an instance before reading fields.
Imports System.Linq
Imports System.Reflection

Namespace DomainModel
    Public Class Enumeration
        Implements IComparable

#Region "Declarations"
        Private ReadOnly m_value As Integer

        Private ReadOnly m_displayName As String
#End Region

#Region "Properties"
        Public ReadOnly Property DisplayName() As String
            Get
                Return m_displayName
            End Get

        End Property

        ''' <summary>
        ''' The integer is returned as text, e.g. 3 becomes "3"; equality, hashing and ordering all
        ''' use this text.
        ''' </summary>
        Public ReadOnly Property Value() As String
            Get
                Return CType(m_value, String)
            End Get

        End Property
#End Region

#Region "Constructor"
        Public Sub New()

        End Sub
        Public Sub New(value As Integer, displayName As String)
            Me.m_value = value
            Me.m_displayName = displayName
        End Sub
#End Region

#Region "ToString"
        Public Overrides Function ToString() As String
            Return Me.DisplayName
        End Function
#End Region

#Region "Equality Methods"
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim otherValue As Enumeration = TryCast(obj, Enumeration)

            If otherValue Is Nothing Then
                Return False
            End If

            Dim typeMatches As Boolean = Me.GetType().Equals(obj.GetType())
            Dim valueMatches As Boolean = Me.Value.Equals(otherValue.Value)

            ' Both type and value must match, so items of two different subclasses that both have
            ' value 1 are unequal.
            Return typeMatches And valueMatches
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.Value.GetHashCode()
        End Function
#End Region

#Region "CompareTo Method"
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            ' Ordering compares the text of Value, so 10 sorts before 9; obj must be an
            ' Enumeration, otherwise TryCast yields Nothing and reading Value throws.
            Return Me.Value.CompareTo(TryCast(obj, Enumeration).Value)
        End Function
#End Region

#Region "Operators"
        Public Shared Operator =(obj As Enumeration, obj2 As Enumeration) As Boolean
            Return Object.Equals(obj, obj2)
        End Operator

        Public Shared Operator <>(obj As Enumeration, obj2 As Enumeration) As Boolean
            Return Not Object.Equals(obj, obj2)
        End Operator
#End Region

#Region "Public Methods"
        Public Shared Function AbsoluteDifference(firstValue As Enumeration, secondValue As Enumeration) As Integer
            ' E.g. values 2 and 7 give 5, in either order.
            Return CInt(Math.Abs(CDbl(firstValue.Value) - CDbl(secondValue.Value)))
        End Function

        Public Shared Function FromValue(Of T As {New, Enumeration})(value As Integer) As T
            Return parse(Of T, Integer)(value, "value", Function(item) item.Value = value)
        End Function

        Public Shared Function FromDisplayName(Of T As {New, Enumeration})(displayName As String) As T
            Return parse(Of T, String)(displayName, "display name", Function(item) item.DisplayName = displayName)
        End Function

        ''' <summary>
        ''' Searches GetAll in field order and returns the first match; when nothing matches it
        ''' throws ApplicationException naming the value, what was searched and T.
        ''' </summary>
        Private Shared Function parse(Of T As {New, Enumeration}, K)(value As K, description As String, predicate As Func(Of T, Boolean)) As T
            Dim matchingItem As T = GetAll(Of T)().FirstOrDefault(predicate)

            If matchingItem Is Nothing Then
                Dim message As String = String.Format("'{0} is not a valid {1} in {2}", value, description, GetType(T))
                Throw New ApplicationException(message)
            End If

            Return matchingItem
        End Function

        Public Shared Iterator Function GetAll(Of T As {New, Enumeration})() As IEnumerable(Of T)
            ' DeclaredOnly keeps inherited shared fields out, and TryCast drops shared fields of T
            ' that are not of type T or are Nothing.
            Dim fields = GetType(T).GetFields(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)

            For Each info In fields
                Dim instance As New T()
                Dim locatedValue As T = TryCast(info.GetValue(instance), T)

                If locatedValue IsNot Nothing Then
                    Yield locatedValue
                End If
            Next
        End Function

        Public Shared Iterator Function GetAll(type As Type) As IEnumerable
            Dim fields = type.GetFields(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)

            For Each info In fields
                ' Unlike the generic version, this yields every public shared field value
                ' unfiltered, including Nothing, and needs a parameterless constructor on type.
                Dim instance As Object = Activator.CreateInstance(type)
                Yield info.GetValue(instance)
            Next
        End Function
#End Region
    End Class
End Namespace
