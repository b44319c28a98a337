' Contract for entities that expose read-write creation and last-modified dates.
Namespace DomainModel
Public Interface IDateTracking
	Property DateCreated As Date
	Property DateModified As Date
End Interface
End Namespace
