Namespace DomainModel
    ''' <summary>
    ''' Defines the standard interface for persistent objects.
    ''' </summary>
    ''' <typeparam name="K">The object's type of identifier</typeparam>
    Public Interface IPersistent(Of K)

        ''' <summary>
        ''' This is the only member required; K is not used by any member shown.
        ''' </summary>
        Function IsTransient() As Boolean
    End Interface
End Namespace
