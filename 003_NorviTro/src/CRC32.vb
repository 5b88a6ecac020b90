' Computes the reflected CRC-32 in three steps: InitCrc32 fills the shared lookup table and
' returns the starting register, AddCrc32 or AddBinaryCrc32 fold characters or bytes into it, and
' GetCrc32 inverts the register into the checksum. The table is all zeros until InitCrc32 runs, so
' it must be called first, e.g. GetCrc32(AddCrc32(text, InitCrc32())).
Option Compare Text
Option Strict On
Option Explicit On

Module CRC32

	Public Function InitCrc32(Optional ByVal Seed As Integer = &HEDB88320, Optional ByVal Precondition As Integer = -1) As Integer
		On Error Resume Next
		Dim iCrc, jCrc As Short
		For iCrc = 0 To 255
			Dim Crc32Res As Integer = iCrc
			For jCrc = 0 To 7
				Dim ShiftRight As Integer = Crc32Res
				' This emulates an unsigned shift right on a signed Integer. Clearing bit 0 makes
				' the division exact, and the mask drops the sign bit that \ keeps, e.g.
				' &H80000001 → &H80000000 → &HC0000000 → &H40000000.
				ShiftRight = ShiftRight And &HFFFFFFFE
				ShiftRight = ShiftRight \ 2
				ShiftRight = ShiftRight And &H7FFFFFFF
				If (Crc32Res And &H1) <> 0 Then
					Crc32Res = ShiftRight Xor Seed
				Else
					Crc32Res = ShiftRight
				End If
			Next jCrc
			Crc32Table(iCrc) = Crc32Res
		Next iCrc
		InitCrc32 = Precondition
	End Function

	Public Function AddBinaryCrc32(ByRef Data() As Byte, ByVal Crc32 As Integer) As Integer
		Try
			Dim Count As Integer
			Dim Index As Byte
			Dim A1 As Integer
			Dim B1, B2 As Integer
			Dim C1 As Integer

			For Count = LBound(Data) To UBound(Data)
				Index = Data(Count)
				A1 = Crc32
				' The same trick gives an 8-bit logical shift, and the register's low byte XOR the
				' data byte picks the table entry.
				A1 = A1 And &HFFFFFF00
				A1 = A1 \ 256
				A1 = A1 And &HFFFFFF
				B1 = Crc32
				B1 = B1 And &HFF
				B2 = B1 Xor Index
				C1 = Crc32Table(B2)
				Crc32 = A1 Xor C1
			Next Count
			AddBinaryCrc32 = Crc32
		Catch ex As Exception
			NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "{0}", ex)
		End Try
	End Function

	Public Function AddCrc32(ByVal Item As String, Optional ByVal Crc32 As Integer = -1) As Integer
		Try
			Dim Count As Integer
            Dim Index As Byte
            Dim A1 As Integer
            Dim B1, B2 As Integer
            Dim C1 As Integer

            For Count = 1 To Len(Item)
                ' If Asc falls outside 0–255, CByte throws, and the error is logged with 0
                ' returned.
                Index = CByte(Asc(Mid(Item, Count, 1)))
                A1 = Crc32
                A1 = A1 And &HFFFFFF00
                A1 = A1 \ 256
                A1 = A1 And &HFFFFFF
                B1 = Crc32
                B1 = B1 And &HFF
                B2 = B1 Xor Index
                C1 = Crc32Table(B2)
                Crc32 = A1 Xor C1
            Next Count
			AddCrc32 = Crc32
		Catch ex As Exception
			NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "{0}", ex)
		End Try
	End Function

	Public Function GetCrc32(ByVal Crc32 As Integer) As Integer
		Try
			GetCrc32 = Crc32 Xor &HFFFFFFFF
		Catch ex As Exception
			NorviTroTraceSource.TraceEvent(TraceEventType.Error, 0, "{0}", ex)
		End Try
	End Function

	Private Crc32Table(255) As Integer

End Module
