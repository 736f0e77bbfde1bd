Namespace p
	''' <summary>
	''' Iterator over the four bytes of Seed, low byte first. The state starts at -2 (not yet
	''' enumerated); GetEnumerator moves it to 0, each MoveNext to the next byte, and Dispose to -1.
	''' </summary>
	Friend NotInheritable Class SequenceSource
		Implements IEnumerable(Of Integer), IEnumerator(Of Integer)

		Private state As Integer
		Private currentValue As Integer

		Public Property Seed As Integer

		Public Sub New(initialState As Integer)
			state = initialState
		End Sub

		Public Function GetEnumerator() As IEnumerator(Of Integer) Implements IEnumerable(Of Integer).GetEnumerator
			If state = -2 Then
				state = 0
				Return Me
			End If

			Return New SequenceSource(0) With {.Seed = Seed}
		End Function

		Private Function GetUntypedEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return GetEnumerator()
		End Function

		Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
			If state < 0 OrElse state >= 4 Then
				Return False
			End If

			currentValue = (Seed >> (state << 3)) And &HFF
			state += 1
			Return True
		End Function

		Public ReadOnly Property Current As Integer Implements IEnumerator(Of Integer).Current
			Get
				Return currentValue
			End Get
		End Property

		Private ReadOnly Property UntypedCurrent As Object Implements IEnumerator.Current
			Get
				Return currentValue
			End Get
		End Property

		Public Sub Reset() Implements IEnumerator.Reset
			state = 0
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			state = -1
		End Sub
	End Class
End Namespace
