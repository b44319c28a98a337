Imports System.ComponentModel
Imports BELNOVIK.DomainModel
Imports Xunit

''' <summary>
''' Three members with values 1, 9 and 10, declared in that order, which is the order GetAll is
''' expected to return.
''' </summary>
Public Class Color
    Inherits Enumeration
    Public Shared ReadOnly Red As New Color(1, "Red")
    Public Shared ReadOnly Blue As New Color(9, "Blue")
    Public Shared ReadOnly Green As New Color(10, "Green")

    Public Sub New()
    End Sub

    Private Sub New(value As Integer, displayName As String)
        MyBase.New(value, displayName)
    End Sub
End Class

''' <summary>
''' Size uses the same value and base class as Color, so a Size of 1 lets the tests check that
''' equality also compares the type.
''' </summary>
Public Class Size
    Inherits Enumeration

    Public Sub New(value As Integer, displayName As String)
        MyBase.New(value, displayName)
    End Sub
End Class

Public Class Customer
    Inherits DomainEntity(Of Integer)
End Class

''' <summary>
''' Its ID is a String, whose default Nothing is expected to count as transient.
''' </summary>
Public Class Document
    Inherits DomainEntity(Of String)
End Class

Public Class Money
    Inherits ValueObject(Of Money)
    Public Property Amount As Decimal
    Public Property Currency As String
End Class

''' <summary>
''' Name carries a Description attribute and Plain has none, giving the lookup test one hit and one
''' miss.
''' </summary>
Public Class Labeled
    <Description("Full name")>
    Public Property Name As String
    Public Property Plain As String
End Class

Public Class DomainModelTests
    <Fact>
    Public Sub EnumerationListsMembersAndLooksThemUp()
        Assert.Equal({Color.Red, Color.Blue, Color.Green}, Enumeration.GetAll(Of Color)())
        Assert.Same(Color.Blue, Enumeration.FromValue(Of Color)(9))
        Assert.Same(Color.Green, Enumeration.FromDisplayName(Of Color)("Green"))
        ' Red is 1 and Green is 10, so the absolute difference is |1 - 10| = 9.
        Assert.Equal(9, Enumeration.AbsoluteDifference(Color.Red, Color.Green))
    End Sub

    <Fact>
    Public Sub EnumerationLookupWithoutMatchThrows()
        ' No member has the value 5 or the name "Pink", so both lookups must throw
        ' ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() Enumeration.FromValue(Of Color)(5))
        Assert.Throws(Of ApplicationException)(Function() Enumeration.FromDisplayName(Of Color)("Pink"))
    End Sub

    <Fact>
    Public Sub EnumerationEqualityNeedsTheSameTypeAndOrderingIsByText()
        Assert.True(Color.Red = Enumeration.FromValue(Of Color)(1))
        Assert.True(Color.Red <> Color.Blue)
        Assert.False(Color.Red.Equals(New Size(1, "Small")))
        ' Green (10) must sort before Blue (9), although 10 > 9 and "Blue" < "Green"; this holds
        ' when the values compare as text, where "10" comes before "9".
        Assert.True(Color.Green.CompareTo(Color.Blue) < 0)
        ' A Nothing on the left must not throw: = gives False and <> gives True.
        Dim unset As Color = Nothing
        Assert.False(unset = Color.Red)
        Assert.True(unset <> Color.Red)
    End Sub

    <Fact>
    Public Sub EntitiesAreEqualBySavedID()
        ' An ID of 7 counts as saved, so two separate instances with that ID are equal and must
        ' hash alike.
        Dim saved As New Customer With {.UniqueID = 7}
        Dim same As New Customer With {.UniqueID = 7}
        Assert.False(saved.IsTransient())
        Assert.True(saved.Equals(same))
        ' Equals also accepts the bare ID value, not just another entity.
        Assert.True(saved.Equals(7))
        Assert.True(saved = same)
        Assert.Equal(saved.GetHashCode(), same.GetHashCode())
        Assert.True(saved <> New Customer With {.UniqueID = 8})
    End Sub

    <Fact>
    Public Sub UnsavedEntitiesAreTransientAndNeverEqual()
        ' An ID of -1 marks the entity as unsaved; two unsaved entities with the same ID are
        ' unequal, though an instance still equals itself.
        Dim unsaved As New Customer With {.UniqueID = -1}
        Assert.True(unsaved.IsTransient())
        Assert.False(unsaved.Equals(New Customer With {.UniqueID = -1}))
        Assert.True(unsaved = unsaved)
        Assert.True(New Document().IsTransient())
    End Sub

    <Fact>
    Public Sub ValueObjectsAreEqualByTheirPublicProperties()
        Dim price As New Money With {.Amount = 5D, .Currency = "EUR"}
        Dim same As New Money With {.Amount = 5D, .Currency = "EUR"}
        ' Equal because Amount and Currency both match, even though these are two separate
        ' instances.
        Assert.True(price = same)
        Assert.Equal(price.GetHashCode(), same.GetHashCode())
        Assert.True(price <> New Money With {.Amount = 5D, .Currency = "USD"})
        ' A property that is Nothing on both sides makes them unequal.
        Assert.False(New Money With {.Amount = 5D} = New Money With {.Amount = 5D})
    End Sub

    <Fact>
    Public Sub GetAttributeFromReadsAPropertysAttributeOrNothing()
        ' The property is named by a string, and the result is the attribute, or Nothing when the
        ' property has none.
        Assert.Equal("Full name", GetAttributeFrom(Of DescriptionAttribute)(New Labeled(), "Name").Description)
        Assert.Null(GetAttributeFrom(Of DescriptionAttribute)(New Labeled(), "Plain"))
    End Sub
End Class
