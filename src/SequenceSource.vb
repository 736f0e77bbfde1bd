Namespace p
	''' <summary>
	''' Iterator over the four bytes of Seed, low byte first. The state starts at -2 (not yet
	''' enumerated); GetEnumerator moves it to 0, each HasNext to the next byte, and Release to -1.
	''' </summary>
	Friend NotInheritable Class SequenceSource
		Implements Sequence(Of Integer), Cursor(Of Integer)

		Private state As Integer
		Private current As Integer

		Public Property Seed As Integer

		Public Sub New(initialState As Integer)
			state = initialState
		End Sub

		Public Function GetEnumerator() As Cursor(Of Integer) Implements Sequence(Of Integer).GetEnumerator
			If state = -2 Then
				state = 0
				Return Me
			End If

			Return New SequenceSource(0) With {.Seed = Seed}
		End Function

		Public Function HasNext() As Boolean Implements ISequenceCursor.HasNext
			If state < 0 OrElse state >= 4 Then
				Return False
			End If

			current = (Seed >> (state << 3)) And &HFF
			state += 1
			Return True
		End Function

		Public Function GetValue() As Integer Implements Cursor(Of Integer).GetValue
			Return current
		End Function

		Public Function GetCurrent() As Object Implements ISequenceCursor.GetCurrent
			Return current
		End Function

		Public Sub Reset() Implements ISequenceCursor.Reset
			state = 0
		End Sub

		Public Sub Release() Implements IReleasable.Release
			state = -1
		End Sub
	End Class
End Namespace
