''' <summary>
''' A source of values of type T that hands out a cursor over them.
''' </summary>
Friend Interface Sequence(Of T)
	Function GetEnumerator() As Cursor(Of T)
End Interface
