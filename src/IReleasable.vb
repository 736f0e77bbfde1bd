''' <summary>
''' Cleanup hook that takes no arguments and returns nothing to the caller.
''' </summary>
Friend Interface IReleasable
	Sub Release()
End Interface
