' Bit flags, combined with Or, that choose how text truncation behaves.
Namespace Common
<Flags>
Public Enum TruncateOptions
	None = 0
	FinishWord = 1
	AllowLastWordToGoOverMaxLength = 2
	IncludeEllipsis = 4
End Enum
End Namespace
