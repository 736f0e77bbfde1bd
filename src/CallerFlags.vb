''' <summary>
''' How StringResolver's caller was judged. ResolveCore reads the Verified bit.
''' </summary>
<Flags>
Friend Enum CallerFlags
	Reflection = 1
	Unverified = 2
	Verified = 16
End Enum
