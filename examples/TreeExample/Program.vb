''' <summary>
''' Builds a small tree of ElementDefinition, linked both ways, and prints it by walking the
''' first-child and next links.
''' </summary>
Module Program
	Sub Main()
		Dim root As New ElementDefinition(1, "Town", "town", behavior:=New Behavior())
		Dim square As New ElementDefinition(2, "Square", "square", condition:=New Condition())
		Dim well As New ElementDefinition(3, "Well", "well", detail:=New Detail())
		Dim gate As New ElementDefinition(4, "Gate", "gate")
		gate.SetEffect(New Effect())

		AddChild(root, square)
		AddChild(square, well)
		AddChild(root, gate)
		Print(root, 0)
	End Sub

	Private Sub AddChild(parent As ElementDefinition, child As ElementDefinition)
		Dim last As ElementDefinition = parent.GetLastChild()

		If last Is Nothing Then
			parent.SetFirstChild(child)
		Else
			last.SetNext(child)
			child.SetPrevious(last)
		End If

		parent.SetLastChild(child)
	End Sub

	Private Sub Print(node As ElementDefinition, depth As Integer)
		While node IsNot Nothing
			Console.WriteLine(New String(" "c, depth * 2) & node.GetId() & " " & node.GetLabel() & " (" & node.GetKey() & ")")
			Print(node.GetFirstChild(), depth + 1)
			node = node.GetNext()
		End While
	End Sub
End Module
