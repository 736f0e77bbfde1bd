Imports System.IO

Partial Friend NotInheritable Class StringResolver
	''' <summary>
	''' Reads little-endian values from source, through the 4-byte buffer for the fixed sizes.
	''' </summary>
	Partial Private NotInheritable Class BlobStream
		Public Function ReadInt16() As Short
			Fill(buffer, 2)
			Return CShort(CInt(buffer(0)) Or (CInt(buffer(1)) << 8))
		End Function

		Public Function ReadInt32() As Integer
			Fill(buffer, 4)
			Return CInt(buffer(0)) Or (CInt(buffer(1)) << 8) Or (CInt(buffer(2)) << 16) Or (CInt(buffer(3)) << 24)
		End Function

		Public Function ReadBytes(count As Integer) As Byte()
			Dim result As Byte() = New Byte(count - 1) {}
			Fill(result, count)
			Return result
		End Function

		Public Function GetStream() As Stream
			Return source
		End Function

		Public Sub Close()
			source.Close()
		End Sub

		Private Sub Fill(target As Byte(), count As Integer)
			Dim done As Integer = 0

			While done < count
				Dim read As Integer = source.Read(target, done, count - done)

				If read = 0 Then
					Throw New EndOfStreamException()
				End If

				done += read
			End While
		End Sub
	End Class
End Class
