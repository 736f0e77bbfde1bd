''' <summary>
''' The typed cursor of a Sequence(Of T): HasNext moves it, GetValue reads the current value.
''' </summary>
Friend Interface Cursor(Of T)
	Inherits ISequenceCursor, IReleasable

	Function GetValue() As T
End Interface
