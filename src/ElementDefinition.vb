''' <summary>
''' A tree node with sibling links (next and previous) and child links (first and last). No setter
''' updates the opposite link, so callers must keep both directions consistent.
''' </summary>
Public NotInheritable Class ElementDefinition
	''' <summary>
	''' Every field is marked Never and the class exposes only methods, so a debugger's variable
	''' view shows no members of an instance; read its state through the getters.
	''' </summary>
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _id As Integer
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _label As String
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _key As String
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _behavior As Behavior
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _detail As Detail
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _condition As Condition
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _effect As Effect
	''' <summary>
	''' The constructor sets none of the four links, so a new node starts with all of them Nothing
	''' and stays detached until callers link it.
	''' </summary>
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _next As ElementDefinition
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _previous As ElementDefinition
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _firstChild As ElementDefinition
	<DebuggerBrowsable(DebuggerBrowsableState.Never)>
	Private _lastChild As ElementDefinition

	''' <summary>
	''' The effect is not set here and stays Nothing until SetEffect is called. The id is not
	''' checked for uniqueness.
	''' </summary>
	Public Sub New(id As Integer, label As String, key As String, Optional behavior As Behavior = Nothing, Optional detail As Detail = Nothing, Optional condition As Condition = Nothing)
		' Behavior, detail and condition default to Nothing, and the setters store whatever they
		' get, so any of them may be Nothing afterwards.
		SetId(id)
		SetLabel(label)
		SetKey(key)
		SetBehavior(behavior)
		SetDetail(detail)
		SetCondition(condition)
	End Sub

	Public Function GetId() As Integer
		Return _id
	End Function

	Public Sub SetId(value As Integer)
		_id = value
	End Sub

	Public Function GetLabel() As String
		Return _label
	End Function

	Public Sub SetLabel(value As String)
		_label = value
	End Sub

	Public Function GetKey() As String
		Return _key
	End Function

	Public Sub SetKey(value As String)
		_key = value
	End Sub

	Public Function GetBehavior() As Behavior
		Return _behavior
	End Function

	Public Sub SetBehavior(value As Behavior)
		_behavior = value
	End Sub

	Public Function GetDetail() As Detail
		Return _detail
	End Function

	Public Sub SetDetail(value As Detail)
		_detail = value
	End Sub

	Public Function GetCondition() As Condition
		Return _condition
	End Function

	Public Sub SetCondition(value As Condition)
		_condition = value
	End Sub

	Public Function GetEffect() As Effect
		Return _effect
	End Function

	Public Sub SetEffect(value As Effect)
		' Only this setter gives the effect a value.
		_effect = value
	End Sub

	Public Function GetNext() As ElementDefinition
		Return _next
	End Function

	''' <summary>
	''' To append node C after B, a caller runs B.SetNext(C) and C.SetPrevious(B), and if B was its
	''' parent's last child, also parent.SetLastChild(C); skipping any step leaves the links
	''' disagreeing.
	''' </summary>
	Public Sub SetNext(value As ElementDefinition)
		_next = value
	End Sub

	Public Function GetPrevious() As ElementDefinition
		Return _previous
	End Function

	Public Sub SetPrevious(value As ElementDefinition)
		_previous = value
	End Sub

	Public Function GetFirstChild() As ElementDefinition
		Return _firstChild
	End Function

	''' <summary>
	''' With a single child, both the first and last child links must point to that same node.
	''' </summary>
	Public Sub SetFirstChild(value As ElementDefinition)
		_firstChild = value
	End Sub

	Public Function GetLastChild() As ElementDefinition
		Return _lastChild
	End Function

	Public Sub SetLastChild(value As ElementDefinition)
		_lastChild = value
	End Sub
End Class
