Public Class ElementDefinitionTests
	<Fact>
	Public Sub TreeIsWalkedBackThroughItsLinks()
		Dim detail As New Detail()
		Dim effect As New Effect()
		Dim root As New ElementDefinition(1, "root", "r")
		Dim first As New ElementDefinition(2, "first", "a", detail:=detail)
		Dim second As New ElementDefinition(3, "second", "b")
		second.SetEffect(effect)
		root.SetFirstChild(first)
		root.SetLastChild(second)
		first.SetNext(second)
		second.SetPrevious(first)

		Dim forward As New List(Of String)
		Dim node As ElementDefinition = root.GetFirstChild()
		While node IsNot Nothing
			forward.Add(node.GetId() & ":" & node.GetLabel() & ":" & node.GetKey())
			node = node.GetNext()
		End While

		Assert.Equal({"2:first:a", "3:second:b"}, forward)
		Assert.Same(first, root.GetLastChild().GetPrevious())
		Assert.Null(first.GetPrevious())
		Assert.Same(detail, first.GetDetail())
		Assert.Null(first.GetEffect())
		Assert.Same(effect, second.GetEffect())
	End Sub
End Class
