Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text

Partial Friend NotInheritable Class StringResolver
	''' <summary>
	''' Holds decoded strings by id. Every read and write happens under SyncLock on this dictionary,
	''' so a cached id returns the same interned instance.
	''' </summary>
	Private Shared cache As Dictionary(Of Integer, String)
	Private Shared streamKey As Integer
	Private Shared seedKey As Integer
	Private Shared callerKind As CallerFlags
	Private Shared state As Integer
	Private Shared blob As BlobStream
	Private Shared publicKeyToken As Byte()
	Private Shared keyLength As Short
	Private Shared sharedKey As Byte()

	<MethodImpl(MethodImplOptions.NoInlining)>
	Shared Sub New()
		Dim value, depth As Integer
		Dim seed As Integer = 1843504446
		Dim mix As Integer = seed + 1149414305
		cache = New Dictionary(Of Integer, String)(541456093 - seed - mix)
		depth = 2
		Dim callerType As Type
		Dim caller As MethodBase
		Dim frameIndex As Integer
		Dim frame As StackFrame
		Dim trace As New StackTrace(depth, False)
		depth -= 2
		frame = trace.GetFrame(depth)
		frameIndex = depth

		' StackTrace(2) has no frames when the stack is too shallow, so a full trace is taken and
		' frame 1 is used instead.
		If frame Is Nothing Then
			trace = New StackTrace()
			frameIndex = 1
			frame = trace.GetFrame(frameIndex)
		End If

		value = (-(seed + -1038292109 + mix) - 2) Xor (-((seed Xor -230139961) - mix) - 2)
		caller = If(frame IsNot Nothing, frame.GetMethod(), Nothing)

		If frame IsNot Nothing Then
			value = value Xor (-((-247461403 + seed) Xor mix) - 4)
		End If

		callerType = If(caller IsNot Nothing, caller.DeclaringType, Nothing)

		If callerType Is GetType(RuntimeMethodHandle) Then
			value = value Xor ((seed Xor -544870088) - mix + depth)
			callerKind = callerKind Or CallerFlags.Reflection
		ElseIf callerType Is Nothing Then
			If IsTrustedCaller(trace, frameIndex) Then
				value = value Xor (-((-1149396989 - seed) Xor mix) - 2 - depth)
				callerKind = CallerFlags.Verified Or callerKind
			Else
				value = value Xor (-(seed + -541492949 + mix) - 2)
				callerKind = callerKind Or CallerFlags.Unverified
			End If
		Else
			value = value Xor (-((seed Xor -545105978) - mix) - 3 - depth)
			callerKind = callerKind Or CallerFlags.Verified
		End If

		seedKey += value
	End Sub

	<MethodImpl(MethodImplOptions.NoInlining)>
	Friend Shared Function Resolve(id As Integer) As String
		Dim result As String = Nothing

		' ResolveCore moves the shared stream position and rewrites the static keys, so it is only
		' called from inside this lock.
		SyncLock cache
			If cache.TryGetValue(id, result) Then
				Return result
			End If

			Return ResolveCore(id, True)
		End SyncLock
	End Function

	<MethodImpl(MethodImplOptions.NoInlining)>
	Private Shared Function ResolveCore(id As Integer, cacheResult As Boolean) As String
		Dim seed As Integer = 357375991
		Dim mix As Integer = seed + -1605449838
		Dim key, work As Integer
		Dim result As String = Nothing
		Dim builder As StringBuilder
		Dim depth, frameIndex As Integer
		Dim trace As StackTrace
		Dim frame As StackFrame
		Dim caller As MethodBase
		Dim callerType As Type
		Dim suspicious As Boolean
		Dim length As Short

		' The loop repeats only when a record redirects to another id. Every other path returns on
		' the first pass.
		Do
			' The resource is opened and streamKey derived only when blob is Nothing. Later calls
			' reuse streamKey.
			If blob Is Nothing Then
				Dim executingAssembly As [Assembly] = [Assembly].GetExecutingAssembly()
				Dim callingAssembly As [Assembly] = [Assembly].GetCallingAssembly()
				state = state Or (seed Xor -1597084932 Xor mix)
				builder = New StringBuilder()
				work = -1068308589 + seed - mix
				builder.Append(ChrW((work >> 16) And &HFFFF)).Append(ChrW(work And &HFFFF))
				work = (-1427773575 - seed) Xor mix
				builder.Append(ChrW((work >> 16) And &HFFFF)).Append(ChrW(work And &HFFFF))
				work = (2132944768 Xor seed) + mix
				builder.Append(ChrW((work >> 16) And &HFFFF)).Append(ChrW(work And &HFFFF))
				work = (-1427380353 - seed) Xor mix
				builder.Append(ChrW(work And &HFFFF)).Append(ChrW((work >> 16) And &HFFFF))
				work = (-1596909468 Xor seed) - mix
				builder.Append(ChrW(work And &HFFFF))
				Dim resourceStream As Stream = executingAssembly.GetManifestResourceStream(builder.ToString())
				depth = 2
				trace = New StackTrace(depth, False)
				state = state Xor ((1605456308 - seed + mix) Or depth)
				depth -= 2
				frame = trace.GetFrame(depth)
				frameIndex = depth

				If frame Is Nothing Then
					trace = New StackTrace()
					frameIndex = 1
					frame = trace.GetFrame(frameIndex)
				End If

				caller = If(frame IsNot Nothing, frame.GetMethod(), Nothing)
				state = state Xor (depth + ((-1605449966 + seed) Xor mix))
				callerType = If(caller IsNot Nothing, caller.DeclaringType, Nothing)

				If frame Is Nothing Then
					state = state Xor (1605669153 - seed + mix)
				End If

				suspicious = callerType Is GetType(RuntimeMethodHandle)
				state = state Xor (-1605449678 + seed - mix)

				If Not suspicious Then
					suspicious = callerType Is Nothing

					If suspicious Then
						If IsTrustedCaller(trace, frameIndex) Then
							suspicious = False
						Else
							state = state Xor ((1596616445 Xor seed) + mix)
						End If
					End If
				End If

				If suspicious = (trace IsNot Nothing) Then
					state = 32 Xor state
				End If

				state = state Xor ((-890691354 - seed - mix) Or (1 + depth))
				blob = New BlobStream(resourceStream)
				length = CShort(blob.ReadInt16() Xor CShort(-(seed + 890681648 + mix) - 3))

				' A leading Int16 of 0 means the key length is read next and applied per record.
				' Any other value is the length of one shared key read here.
				If length = 0 Then
					keyLength = CShort(blob.ReadInt16() Xor CShort(-((seed Xor -1596906057) - mix) - 3))
				Else
					sharedKey = blob.ReadBytes(length)
				End If

				' The token is taken from this assembly, not from the real caller.
				callingAssembly = executingAssembly
				Dim name As AssemblyName = GetAssemblyName(callingAssembly)
				publicKeyToken = GetPublicKeyToken(name)
				key = seedKey
				key = key Xor (-1676030882 - seed + mix)
				' Cleared so the constructor's contribution is folded into the key only once.
				seedKey = 0
				Dim ticks As Long = Stopwatch.GetTimestamp()
				key = key Xor CInt(CUInt(ticks))
				key = key Xor (-578904456 Xor seed Xor mix)
				key = key Xor (-1241770678 - seed + mix)
				Dim stepValue As Integer = (-1596524535 Xor seed) - mix
				Dim mixed As Integer = key
				Dim cursor As IEnumerator(Of Integer) = New p.SequenceSource(1605449836 - seed + mix) With {.Seed = mixed}.GetEnumerator()

				Try
					While cursor.MoveNext()
						Dim item As Integer = cursor.Current
						mixed = mixed Xor (item - stepValue)
						stepValue -= (mixed + 3) >> 8
					End While
				Finally
					' The cursor is released even if enumeration throws.
					If cursor IsNot Nothing Then
						cursor.Dispose()
					End If
				End Try

				Dim product As Integer = (mixed + (-643619170 + seed - mix)) Xor ((171947187 - seed) Xor mix)
				key = key Xor (-((seed Xor 90353258) + mix) - 3)
				Dim remainder As Integer = ((1596535507 Xor seed) + mix) * product Mod (-862956179 - seed - mix)
				key = remainder + key
				state = (state And (-622262542 - seed - mix)) Xor (890704644 + seed + mix)
				streamKey = key

				If (CInt(callerKind) And (-(-890697871 - seed - mix) + 1)) = 0 Then
					state = -1596566588 Xor seed Xor mix
				End If
			Else
				key = streamKey
			End If

			If state = seed + 890741818 + mix Then
				Dim chars As Char() = New Char(2) {}
				chars(0) = ChrW(((-890697784 - seed) Xor mix) And &HFFFF)
				chars(1) = "0"c
				chars(2) = ChrW((890697944 + seed + mix) And &HFFFF)
				result = New String(chars)
				Return result
			End If

			Dim offset As Integer = id Xor (-753987503 - seed - mix) Xor key
			offset = offset Xor ((-1027491803 + seed) Xor mix)
			' The position is set before every read, because all later reads continue from it.
			blob.GetStream().Position = offset
			Dim blockKey As Byte()

			If sharedKey IsNot Nothing Then
				blockKey = sharedKey
			Else
				Dim blockLength As Short

				' A keyLength of -1 means each record starts with its own length prefix, masked
				' with the offset.
				If keyLength = -1 Then
					blockLength = CShort(blob.ReadInt16() Xor (1605425792 - seed + mix) Xor offset)
				Else
					blockLength = keyLength
				End If

				If blockLength = 0 Then
					blockKey = Nothing
				Else
					blockKey = blob.ReadBytes(blockLength)

					For i As Integer = 0 To blockKey.Length - 1
						' Key byte i is XORed with byte (i And 3) of streamKey, low byte first.
						' For example, i = 5 uses bits 8 to 15.
						blockKey(i) = blockKey(i) Xor CByte((streamKey >> ((i And 3) << 3)) And &HFF)
					Next
				End If
			End If

			Dim header As Integer = blob.ReadInt32() Xor offset Xor (-(seed Xor -1875187195 Xor mix) + 2) Xor key

			' This is a redirect record. Its 4 bytes give another id, which is served from the
			' cache if present or decoded on the next pass.
			If header = -890697858 - seed - mix Then
				Dim redirect As Byte() = blob.ReadBytes(4)
				id = seed Xor 1875187193 Xor mix Xor key
				' The bytes are assembled in the order 1, 3, 0, 2, from high to low. For example,
				' {&H11, &H22, &H33, &H44} gives &H22441133 before the XOR.
				id = ((CInt(redirect(2)) Or (CInt(redirect(3)) << 16) Or (CInt(redirect(0)) << 8) Or (CInt(redirect(1)) << 24))) Xor -id

				If cache.TryGetValue(id, result) Then
					Return result
				End If

				Continue Do
			End If

			' The top bits of header are flags. After masking, header is the byte length of the
			' record.
			Dim isAscii As Boolean = (header And (seed + -1256785792 + mix)) <> 0
			Dim isCompressed As Boolean = (header And (183043968 - seed - mix)) <> 0
			Dim isVolatile As Boolean = (header And ((-2142320750 + seed) Xor mix)) <> 0
			header = header And ((seed Xor 1328088961) + mix)
			Dim data As Byte() = blob.ReadBytes(header)
			Dim keyByte As Byte = blockKey(1)
			Dim dataLength As Integer = data.Length
			Dim previous As Byte = CByte(((dataLength + 11) Xor (7 + keyByte)) And &HFF)
			Dim generator As UInteger = (CUInt(blockKey(0)) Or (CUInt(blockKey(2)) << 8)) + (CUInt(previous) << 3)
			Dim noise As UShort = 0
			Dim index As Integer = 0

			' The generator advances on every even index. Its upper 16 bits supply two noise
			' bytes, low byte first. previous keeps the encoded byte, so each step chains on the
			' input rather than the output.
			While index < dataLength
				If (index And 1) = 0 Then
					generator = generator * CUInt((-890911637 - seed) Xor mix) + CUInt((seed Xor -1601201733) - mix)
					noise = CUShort(generator >> 16)
				End If

				Dim noiseByte As Byte = CByte(noise And &HFF)
				noise >>= 8
				Dim current As Byte = data(index)
				data(index) = CByte((keyByte Xor current Xor (3 + previous) Xor noiseByte) And &HFF)
				index += 1
				previous = current
			End While

			Dim decoded As Byte() = data

			If (publicKeyToken IsNot Nothing) <> (state <> ((-1607053544 + seed) Xor mix)) Then
				For position As Integer = 0 To header - 1
					Dim tokenByte As Byte = publicKeyToken(position And 7)
					' Each token byte is rotated left by 3 bits before use. For example, &H81
					' becomes &H0C. Position 8 reuses token byte 0.
					tokenByte = CByte(((CInt(tokenByte) << 3) Or (CInt(tokenByte) >> 5)) And &HFF)
					decoded(position) = CByte(decoded(position) Xor tokenByte)
				Next
			End If

			Dim kind As Integer = state - 12
			Dim textLength As Integer
			Dim text As Byte()

			If Not isCompressed Then
				textLength = header
				text = decoded
			Else
				' The first four bytes give the expanded length in byte order 1, 0, 3, 2. For
				' example, {0, 0, 0, 1} gives 256. The packed data starts at index 4.
				textLength = CInt(decoded(2)) Or (CInt(decoded(0)) << 16) Or (CInt(decoded(3)) << 8) Or (CInt(decoded(1)) << 24)
				text = New Byte(textLength - 1) {}
				Decompress(decoded, 4, text)
			End If

			' The ASCII path widens each byte to one Char. Otherwise the bytes are read as UTF-16
			' little-endian.
			If isAscii AndAlso kind = 1607057640 - seed + mix Then
				Dim chars As Char() = New Char(textLength - 1) {}

				For i As Integer = 0 To textLength - 1
					chars(i) = ChrW(text(i))
				Next

				result = New String(chars)
			Else
				result = Encoding.Unicode.GetString(text, 0, text.Length)
			End If

			kind += ((((seed Xor -1596524545) - mix) + (3 And kind)) << 5)

			If kind <> 892309786 + seed + mix Then
				Dim number As Integer = (header + id) Xor (seed Xor -1596411386 Xor mix) Xor (kind And (-890696563 - seed - mix))
				builder = New StringBuilder()
				work = (-1605449766 + seed) Xor mix
				builder.Append(ChrW(work And &HFF))
				result = number.ToString(builder.ToString())
			End If

			' Volatile records, and calls made with cacheResult False, are decoded again on every
			' call and never interned.
			If Not isVolatile And cacheResult Then
				result = String.Intern(result)
				cache(id) = result

				' Once the cache reaches this fixed count, the stream and key material are
				' dropped. A later miss goes through the opening branch again.
				If cache.Count = (seed Xor 1596524224) + mix Then
					blob.Close()
					blob = Nothing
					sharedKey = Nothing
					publicKeyToken = Nothing
				End If
			End If

			Return result
		Loop
	End Function

	''' <summary>
	''' Falls back to parsing FullName if GetName throws.
	''' </summary>
	Private Shared Function GetAssemblyName(target As [Assembly]) As AssemblyName
		Try
			Return target.GetName()
		Catch
			Return New AssemblyName(target.FullName)
		End Try
	End Function

	''' <summary>
	''' An empty token becomes Nothing, so callers test only for Nothing.
	''' </summary>
	Private Shared Function GetPublicKeyToken(name As AssemblyName) As Byte()
		Dim token As Byte() = name.GetPublicKeyToken()

		If token IsNot Nothing AndAlso token.Length = 0 Then
			token = Nothing
		End If

		Return token
	End Function

	<MethodImpl(MethodImplOptions.NoInlining)>
	Private Shared Function IsTrustedCaller(trace As StackTrace, index As Integer) As Boolean
		Dim frame As StackFrame = trace.GetFrame(index + 1)
		Dim owner As [Assembly] = If(frame IsNot Nothing, frame.GetMethod()?.DeclaringType?.Assembly, Nothing)

		If owner IsNot Nothing Then
			Dim name As AssemblyName = GetAssemblyName(owner)
			Dim token As Byte() = GetPublicKeyToken(name)

			If token IsNot Nothing AndAlso token.Length = 8 AndAlso token(0) = 183 AndAlso token(7) = 137 Then
				Return True
			End If
		End If

		Return False
	End Function

	''' <summary>
	''' Control bytes hold one flag per item, lowest bit first. The mask starts at 128, so the first
	''' shift reads a control byte at once. A set bit marks a 2-byte back-reference: the top 6 bits
	''' plus 3 give the count (3 to 66), and the low 10 bits give the distance. For example,
	''' &amp;H0C &amp;H05 copies 6 bytes from 5 back.
	''' </summary>
	Private Shared Sub Decompress(input As Byte(), index As Integer, output As Byte())
		Dim outPos As Integer = 0
		Dim mask As Integer
		Dim copyPos As Integer
		Dim control As Integer = 0
		mask = 128
		Dim outLength As Integer = output.Length

		While outPos < outLength
			mask = mask << 1

			If mask = 256 Then
				mask = 1
				control = input(index)
				index += 1
			End If

			If (control And mask) <> 0 Then
				Dim count As Integer = (input(index) >> 2) + 3
				Dim distance As Integer = ((CInt(input(index)) << 8) Or input(index + 1)) And 1023
				index += 2
				copyPos = outPos - distance

				' A reference before the start of the output ends decoding, and the remaining
				' output stays zero.
				If copyPos < 0 Then
					Return
				End If

				count -= 1

				' Copying byte by byte lets a source that overlaps the output repeat a short run.
				While count >= 0 AndAlso outPos < outLength
					output(outPos) = output(copyPos)
					outPos += 1
					copyPos += 1
					count -= 1
				End While
			Else
				output(outPos) = input(index)
				outPos += 1
				index += 1
			End If
		End While
	End Sub

	Partial Private NotInheritable Class BlobStream
		Private source As Stream
		Private buffer As Byte()

		Public Sub New(input As Stream)
			source = input
			buffer = New Byte(3) {}
		End Sub
	End Class
End Class
