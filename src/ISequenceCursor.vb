''' <summary>
''' ResolveCore casts its cursor to this interface to call HasNext.
''' </summary>
Friend Interface ISequenceCursor
	Function HasNext() As Boolean
	Function GetCurrent() As Object
	Sub Reset()
End Interface
