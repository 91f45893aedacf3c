Imports System.Text

Namespace QRCode
	Friend Module HelperFunctions 'module containing all QRCode operations
#Region " QRCode functions "

		''' <summary>
		''' Encodes data into a QR Code.
		''' </summary>
		''' <param name="content">String to be encoded.</param>
		''' <param name="qrcodeVersion">Version (size) of the QRCode used for the output. 0=auto; 1-40</param>
		''' <param name="ErrorCorrectionLevel">Value from 0 to 3 specifying the percentage of 
		''' data that can get destroyed without the content losing integrity.
		''' 0 = 15%; 1 = 7%; 2 = 30%; 3 = 25%</param>
		''' <returns>Returns the QRCode as a string for output on the console.</returns>
		''' <remarks>Code example: Console.Write(HelperFunctions.Encode("Hello, World", 0, 3))</remarks>
		Public Function Encode(ByVal content As String, ByVal qrcodeVersion As Byte, ByVal ErrorCorrectionLevel As Integer) As String
			' Encoding.ASCII turns non-ASCII characters into "?".
			Return Encode(content, qrcodeVersion, ErrorCorrectionLevel, System.Text.Encoding.ASCII)
		End Function

		''' <summary>
		''' Encodes data into a QR Code.
		''' </summary>
		''' <param name="content">String to be encoded.</param>
		''' <param name="qrcodeVersion">Version (size) of the QRCode used for the output. 0=auto; 1-40</param>
		''' <param name="ErrorCorrectionLevel">Value from 0 to 3 specifying the percentage of 
		''' data that can get destroyed without the content losing integrity.
		''' 0 = 15%; 1 = 7%; 2 = 30%; 3 = 25%</param>
		''' <param name="encoding">The encoding you want to use.</param>
		''' <returns>Returns the QRCode as a string for output on the console.</returns>
		''' <remarks>Code example: Console.Write(HelperFunctions.Encode("Hello, World", 0, 3, System.Text.Encoding.UTF8))</remarks>
		Public Function Encode(ByVal content As String, ByVal qrcodeVersion As Byte, ByVal ErrorCorrectionLevel As Integer, _
		 ByVal encoding As System.Text.Encoding) As String
			Dim matrix As Boolean()()
			Dim qrString As String = ""

			'get the matrix from the string
			matrix = calQrcode(encoding.GetBytes(content), qrcodeVersion, ErrorCorrectionLevel)

			'write the string, two matrix rows per text line
			For y As Integer = 0 To matrix.Length \ 2 - 1
				qrString &= vbNullChar

				' Second indexes 2y and 2y + 1 share one character as its upper and lower half.
				For x As Integer = 0 To matrix.Length - 1
					If matrix(x)(y * 2) And matrix(x)(y * 2 + 1) Then
						qrString &= "█"
					ElseIf matrix(x)(y * 2) Then
						qrString &= "▀"
					ElseIf matrix(x)(y * 2 + 1) Then
						qrString &= "▄"
					Else
						qrString &= " "
					End If
				Next x

				qrString &= vbNullChar & vbLf
			Next y
			qrString &= vbNullChar

			' The size is always odd, so the last row prints alone as upper halves.
			For x As Integer = 0 To matrix.Length - 1
				If CInt(CBool(matrix(x)(matrix.Length - 1)) And 1) Then
					qrString &= "▀"
				Else
					qrString &= " "
				End If
			Next x

			qrString &= vbNullChar

			'return the finished string
			Return qrString
		End Function

		''' <summary>
		''' Calculates the main matrix of the QRCode.
		''' </summary>
		''' <param name="qrcodeRawData">Byte array of the data to encode.</param>
		''' <param name="qrcodeVersion">
		''' Version (or size) of the QRCode.
		''' 0 = auto
		''' 1-40 = fixed size
		''' </param>
		''' <param name="ErrorCorrectionLevel">
		''' Value from 0 to 3 specifying the percentage of data that can be destroyed without
		''' the content losing integrity.
		''' 0 = 15%
		''' 1 = 7%
		''' 2 = 30%
		''' 3 = 25%
		''' </param>
		''' <returns>Returns a boolean matrix representing the QRCode and its contents.</returns>
		Private Function calQrcode(ByVal qrcodeRawData() As Byte, ByVal qrcodeVersion As Byte, ByVal ErrorCorrectionLevel As Integer) As Boolean()()
			'int variables
			Dim i As Integer, j As Integer, x As Integer, y As Integer, c As Integer, cw As Integer, par As Integer
			Dim numRem As Integer, dataIndex As Integer, row As Integer, col As Integer, maskIndex As Integer
			Dim shortBlocks As Integer, longBlocks As Integer, blockLen As Integer, dataLen As Integer

			'byte variables
			Dim alignCount As Byte, alignTotal As Byte, alignDist As Byte, mask As Byte, pen As Byte, currentPen As Byte
			Dim lenIndex As Byte, bestMask As Byte, moduleBit As Byte

			'uint variables
			Dim mcx As UInteger, bitOffset As UInteger, bitAdd As UInteger

			Dim gf256 As Integer() 'galois field 256 log array
			Dim gf256InvLog As Integer() 'galois field 256 inverse log array
			Dim ChrExch As Char() 'special characters of the alphanumeric mode
			Dim dataCodeWordLen As Integer 'number of bits for the encoded data
			Dim numerCount As Integer, alphanumerCount As Integer 'number of full groups and remaining characters
			Dim minMode As Byte 'minimum "encoding mode"

			'mcx = message length
			mcx = CUInt(qrcodeRawData.Length)
			' Each mode branch must dequeue exactly the bytes it encodes, in order.
			Dim rawQueue As Queue(Of Byte) = New Queue(Of Byte)(qrcodeRawData)
			'check if string is empty
			If mcx <= 0 Then Return New Boolean()() {New Boolean() {False}}

			'gets the minimum mode
			ChrExch = {" "c, "$"c, "%"c, "*"c, "+"c, "-"c, "."c, "/"c, ":"c}
			For i = 0 To CInt(mcx - 1L)
				' Lowercase letters fall through to byte mode, and the first such byte ends the
				' scan.
				If qrcodeRawData(i) < 48 OrElse qrcodeRawData(i) > 57 Then
					minMode = 1
					'not a digit, so at least alphanumeric;
					'a character outside the alphanumeric set needs byte mode
					If qrcodeRawData(i) < 65 OrElse qrcodeRawData(i) > 90 Then
						If Array.IndexOf(ChrExch, Chr(qrcodeRawData(i))) < 0 Then
							minMode = 2
							Exit For
						End If
					End If
				End If
			Next

			'number of bits of the message length, by mode and version range
			Static lengthBits As Byte()() = New Byte()() {New Byte() {10, 12, 14}, New Byte() {9, 11, 13}, New Byte() {8, 16, 16}}

			If minMode = 0 Then
				'Numeric
				'every 3 digits take 10 bits
				numerCount = CInt(mcx \ 3) 'number of 3 digit groups
				alphanumerCount = CInt(mcx Mod 3) 'extra characters (maximum of 2)
				' Eight digits: 20 bits for two groups, 7 for the two left over, plus 4 for the
				' mode, gives 31 bits before the length field.
				dataCodeWordLen = 4 + 10 * numerCount + 7 * (alphanumerCount >> 1) + 4 * (alphanumerCount And 1)
			ElseIf minMode = 1 Then
				'Alphanumeric
				numerCount = CInt(mcx \ 2) 'number of 2 character groups
				alphanumerCount = CInt(mcx Mod 2) 'extra characters (only 1 possible)
				' "HELLO": 22 bits for two pairs, 6 for the last, plus 4 for the mode, gives 32
				' bits.
				dataCodeWordLen = 4 + 11 * numerCount + 6 * (alphanumerCount And 1)
			Else
				'Byte
				numerCount = CInt(mcx)
				alphanumerCount = 0
				dataCodeWordLen = 4 + 8 * numerCount
			End If

			'number of error correction blocks per version
			Static blockCount As Integer()() = New Integer()() { _
			 New Integer() {0, 1, 1, 1, 2, 2, 4, 4, 4, 5, 5, 5, 8, 9, 9, 10, 10, 11, 13, 14, 16, 17, 17, 18, 20, 21, 23, 25, 26, 28, 29, 31, 33, _
			  35, 37, 38, 40, 43, 45, 47, 49}, _
			 New Integer() {0, 1, 1, 1, 1, 1, 2, 2, 2, 2, 4, 4, 4, 4, 4, 6, 6, 6, 6, 7, 8, 8, 9, 9, 10, 12, 12, 12, 13, 14, 15, 16, 17, 18, 19, _
			  19, 20, 21, 22, 24, 25}, _
			 New Integer() {0, 1, 1, 2, 4, 4, 4, 5, 6, 8, 8, 11, 11, 16, 16, 18, 16, 19, 21, 25, 25, 25, 34, 30, 32, 35, 37, 40, 42, 45, 48, 51, _
			  54, 57, 60, 63, 66, 70, 74, 77, 81}, _
			 New Integer() {0, 1, 1, 2, 2, 4, 4, 6, 6, 8, 8, 8, 10, 12, 16, 12, 17, 16, 18, 21, 20, 23, 23, 25, 27, 29, 34, 34, 35, 38, 40, 43, 45, _
			  48, 51, 53, 56, 59, 62, 65, 68}}

			'share of error correction code words per level
			Static eccFactor As Double() = {0.1855, 0.1, 0.32, 0.2699}

			'number of error correction code words per block for the smallest versions
			Static eccWords As Integer()() = New Integer()() {New Integer() {0}, New Integer() {0, 7, 10, 15}, New Integer() {0, 17}, New Integer() {0, 13, 22}}

			'find minimum size
			'version 0 (auto) starts the search at version 1
			For qrcodeVersion = Math.Max(qrcodeVersion, CByte(1)) To 40
				'size of the symbol
				alignDist = CByte(17 + 4 * qrcodeVersion)
				If qrcodeVersion > 1 Then
					'alignment patterns per axis and in total
					alignCount = CByte(qrcodeVersion \ 7 + 2)
					' Three grid positions fall on finder patterns. Version 2 gives 1 pattern and
					' version 7 gives 6.
					alignTotal = CByte(Math.Pow(alignCount, 2) - 3)
				End If

				'max number of code words
				cw = CInt(Math.Pow(alignDist, 2) - 191)
				'take out alignment patterns
				cw -= alignTotal * 25
				'take out timing patterns
				cw -= 2 * alignDist
				'give back the overlap of alignment and timing patterns
				If alignCount > 2 Then cw += (alignCount - 2) * 10
				'take out version information
				If qrcodeVersion > 6 Then cw -= 36
				'to bytes
				cw \= 8

				'ECC code words per block
				If qrcodeVersion >= eccWords(ErrorCorrectionLevel).Length Then
					' par is doubled here, so it is always even on this path. Version 5 at level
					' 1: 134 * 0.1 = 13.4, which rounds to 13, so par is 26.
					par = CInt(Math.Round(cw / blockCount(ErrorCorrectionLevel)(qrcodeVersion) * eccFactor(ErrorCorrectionLevel)) * 2)
				Else
					par = eccWords(ErrorCorrectionLevel)(qrcodeVersion)
				End If

				'the length field grows at versions 10 and 27
				lenIndex = CByte(If(qrcodeVersion < 10, 0, If(qrcodeVersion < 27, 1, 2)))
				'bytes needed for mode, length and data
				numRem = CInt(Math.Ceiling((dataCodeWordLen + lengthBits(minMode)(lenIndex)) / 8))

				'if the data bytes and all ECC bytes fit into the available code words this version is correct.
				If numRem + par * blockCount(ErrorCorrectionLevel)(qrcodeVersion) <= cw Then Exit For
			Next

			'reedsolomon
			'Create and init gf (galois field) of 256 characters 2^8
			'with the primitive polynomial 285
			gf256InvLog = New Integer(256) {}
			gf256 = New Integer(256) {}
			gf256(0) = 1
			' α^255 wraps back to 1, so gf256InvLog(1) ends as 255, which is 0 modulo 255.
			i = 1
			Do
				gf256(i) = gf256(i - 1) * 2
				If gf256(i) > 255 Then gf256(i) = gf256(i) Xor 285
				gf256InvLog(gf256(i)) = i
				i += 1
			Loop Until i > 255

			'create generator polynomial of degree par
			Dim gen As Byte() = New Byte(par) {}
			gen(0) = 1

			' Multiplies gen by (x + α^i) for i = 0 to par - 1. gen(k) is the coefficient of x^k,
			' and gen(par) stays 1. Walking j downwards lets gen(j) be read before it is scaled.
			For i = 0 To par - 1
				For j = i To 0 Step -1
					gen(j + 1) = gen(j + 1) Xor gen(j)
					gen(j) = CByte(gf256((gf256InvLog(gen(j)) + i) Mod 255))
				Next
			Next

			'split the code words into short and long blocks
			shortBlocks = blockCount(ErrorCorrectionLevel)(qrcodeVersion) - cw Mod blockCount(ErrorCorrectionLevel)(qrcodeVersion)
			' Long blocks carry one more data byte. With cw = 346, 4 blocks and par = 24: 2 short
			' blocks of 62 and 2 long blocks of 63, for 250 data bytes.
			longBlocks = cw Mod blockCount(ErrorCorrectionLevel)(qrcodeVersion)
			blockLen = cw \ blockCount(ErrorCorrectionLevel)(qrcodeVersion)
			dataLen = cw \ blockCount(ErrorCorrectionLevel)(qrcodeVersion) - par

			'mode indicator and length, then the data itself
			Dim data(cw - par - 1) As Byte
			' Gives mode bits 0001, 0010 or 0100.
			writeBits(data, bitOffset, CUInt(1 << minMode), 4)
			writeBits(data, bitOffset, mcx, lengthBits(minMode)(lenIndex))

			'writing the whole data
			Select Case minMode
				Case 0
					'Numeric
					For y = 0 To numerCount - 1
						' VB evaluates the Dequeue calls left to right, so the digits stay in
						' order. "123" gives 123; at most 999 fits 10 bits.
						bitAdd = CUInt((rawQueue.Dequeue - 48) * 100 + (rawQueue.Dequeue - 48) * 10 + (rawQueue.Dequeue - 48))
						writeBits(data, bitOffset, bitAdd, 10)
					Next
					If alphanumerCount = 2 Then
						' Two leftover digits fit 7 bits (at most 99), and one fits 4.
						bitAdd = CUInt((rawQueue.Dequeue - 48) * 10 + (rawQueue.Dequeue - 48))
						writeBits(data, bitOffset, bitAdd, 7)
					ElseIf alphanumerCount = 1 Then
						bitAdd = CUInt(rawQueue.Dequeue - 48)
						writeBits(data, bitOffset, bitAdd, 4)
					End If

				Case 1
					'Alphanumeric
					For y = 0 To numerCount - 1
						Dim alpha(1) As UInteger
						For i = 0 To 1
							If rawQueue.Peek >= 48 AndAlso rawQueue.Peek <= 57 Then
								alpha(i) = CUInt(rawQueue.Dequeue - 48)
							ElseIf rawQueue.Peek >= 65 AndAlso rawQueue.Peek <= 90 Then
								alpha(i) = CUInt(10 + rawQueue.Dequeue - 65)
							Else
								alpha(i) = CUInt(36 + Array.IndexOf(ChrExch, Chr(rawQueue.Dequeue)))
							End If
						Next
						' 45 * first + second is at most 2024, within 11 bits. "AC" gives 10 * 45
						' + 12 = 462.
						writeBits(data, bitOffset, CUInt(45L * alpha(0) + alpha(1)), 11)
					Next
					If alphanumerCount = 1 Then
						If rawQueue.Peek >= 48 AndAlso rawQueue.Peek <= 57 Then
							bitAdd = CUInt(rawQueue.Dequeue - 48)
						ElseIf rawQueue.Peek >= 65 AndAlso rawQueue.Peek <= 90 Then
							bitAdd = CUInt(10 + rawQueue.Dequeue - 65)
						Else
							bitAdd = CUInt(36 + Array.IndexOf(ChrExch, Chr(rawQueue.Dequeue)))
						End If
						writeBits(data, bitOffset, bitAdd, 6)
					End If

				Case Else
					'Byte mode
					For i = 0 To qrcodeRawData.Length - 1
						bitAdd = rawQueue.Dequeue
						writeBits(data, bitOffset, bitAdd, 8)
					Next
			End Select

			'pad code words
			Static padBytes As Byte() = {236, 17}

			If cw - par - numRem > 1 Then
				'add terminator and fill zone
				writeBits(data, bitOffset, 0, 4)
				' Rounds up to whole bytes; the unused low bits stay 0.
				y = CInt(Math.Ceiling(bitOffset / 8))
				For x = 0 To cw - par - y - 1
					data(y + x) = padBytes(x Mod 2)
				Next
			End If

			' Short blocks take their data first, then long ones.
			Dim eccBuf As Queue(Of Byte) = New Queue(Of Byte)(data)

			'allocate places for blocks
			Dim ecWork(shortBlocks + longBlocks - 1)() As Byte
			Dim ecBytes(shortBlocks + longBlocks - 1)() As Byte

			For y = 0 To shortBlocks - 1
				ecWork(y) = New Byte(dataLen - 1) {}
				' Each register holds par + 1 bytes. The last byte is never written and stays 0,
				' so it shifts a zero in at c = par - 1.
				ecBytes(y) = New Byte(par) {}
				For x = 0 To dataLen - 1
					'data part
					ecWork(y)(x) = eccBuf.Dequeue
					'ECC part: divides the message polynomial by the generator polynomial and keeps the remainder
					currentPen = CByte(ecBytes(y)(0) Xor ecWork(y)(x))
					If currentPen <> 0 Then
						For c = 0 To par - 1
							' Multiplies in GF(256) by adding logs modulo 255. A zero feedback
							' byte takes the other branch, because 0 has no log.
							ecBytes(y)(c) = CByte(gf256((gf256InvLog(currentPen) + gf256InvLog(gen(par - c - 1))) Mod 255))
							ecBytes(y)(c) = CByte(ecBytes(y)(c) Xor ecBytes(y)(c + 1))
						Next
					Else
						For c = 0 To par - 2
							ecBytes(y)(c) = ecBytes(y)(c + 1)
						Next
						ecBytes(y)(par - 1) = 0
					End If
				Next
			Next
			For y = 0 To longBlocks - 1
				ecWork(shortBlocks + y) = New Byte(dataLen) {}
				ecBytes(shortBlocks + y) = New Byte(par) {}

				For x = 0 To dataLen
					'data part
					ecWork(shortBlocks + y)(x) = eccBuf.Dequeue
					'ECC part
					currentPen = CByte(ecBytes(shortBlocks + y)(0) Xor ecWork(shortBlocks + y)(x))
					If currentPen <> 0 Then
						For c = 0 To par - 1
							ecBytes(shortBlocks + y)(c) = CByte(gf256((gf256InvLog(currentPen) + gf256InvLog(gen(par - c - 1))) Mod 255))
							ecBytes(shortBlocks + y)(c) = CByte(ecBytes(shortBlocks + y)(c) Xor ecBytes(shortBlocks + y)(c + 1))
						Next
					Else
						For c = 0 To par - 2
							ecBytes(shortBlocks + y)(c) = ecBytes(shortBlocks + y)(c + 1)
						Next
						ecBytes(shortBlocks + y)(par - 1) = 0
					End If
				Next
			Next

			'interleave data and ECC
			Dim interleaved As Byte() = New Byte(cw) {}
			' Byte x of every block, then each long block's extra byte, then the ECC bytes in the
			' same column order.
			For x = 0 To dataLen - 1
				For i = 0 To shortBlocks + longBlocks - 1
					interleaved(dataIndex) = ecWork(i)(x)
					dataIndex += 1
				Next
			Next
			For i = shortBlocks To shortBlocks + longBlocks - 1
				interleaved(dataIndex) = ecWork(i)(dataLen)
				dataIndex += 1
			Next
			For x = 0 To par - 1
				For i = 0 To shortBlocks + longBlocks - 1
					interleaved(dataIndex) = ecBytes(i)(x)
					dataIndex += 1
				Next
			Next

			'-CODE MATRIX GENERATION--------------------------------------------------------
			'distance between alignment patterns
			Dim width As Byte = CByte(Math.Ceiling(Math.Round((4 + 4 * qrcodeVersion) / (qrcodeVersion \ 7 + 1)) / 2) * 2)
			Dim qr(alignDist - 1)() As Byte 'we can use a byte array instead of bit array
			For x = 0 To alignDist - 1
				qr(x) = New Byte(alignDist - 1) {}
			Next

			'Add big finder patterns: 0 is free for data, 1 is a dark data module, 2 and 3 are fixed light and dark modules
			For y = 0 To 7
				For x = 0 To 7
					If ((y Mod 6 = 0) And (x < 7)) Or ((x Mod 6 = 0) And (y < 7)) Then
						qr(y)(x) = 3
						qr(alignDist - y - 1)(x) = 3
						qr(x)(alignDist - y - 1) = 3
					ElseIf (y > 1) And (y < 5) And (x > 1) And (x < 5) Then
						qr(y)(x) = 3
						qr(alignDist - y - 1)(x) = 3
						qr(x)(alignDist - y - 1) = 3
					Else
						qr(y)(x) = 2
						qr(alignDist - y - 1)(x) = 2
						qr(x)(alignDist - y - 1) = 2
					End If
				Next x
			Next y

			'timing patterns
			For i = 8 To alignDist - 9 Step 2
				' Even positions are dark and odd ones light.
				qr(i)(6) = 3
				qr(6)(i) = 3
				qr(i + 1)(6) = 2
				qr(6)(i + 1) = 2
			Next i

			'alignment patterns
			For j = -2 To 2
				For i = -2 To 2
					If Math.Abs(j) = 2 Or Math.Abs(i) = 2 Or (j = 0 And i = 0) Then
						mask = 3
					Else
						mask = 2
					End If
					For y = 1 To alignCount - 2
						qr(j + alignDist - 7 - y * width)(i + 6) = mask
						qr(i + 6)(j + alignDist - 7 - y * width) = mask
					Next
					For x = 0 To alignCount - 2
						For y = 0 To alignCount - 2
							' Written at (a, b) and (b, a). This comes after the timing patterns,
							' so these cells win where the two cross.
							qr(j + alignDist - 7 - x * width)(i + alignDist - 7 - y * width) = mask
							qr(i + alignDist - 7 - y * width)(j + alignDist - 7 - x * width) = mask
						Next
					Next
				Next
			Next

			'reserve space for version and format
			For i = 0 To 7
				qr(8)(alignDist - 1 - i) = 2
				qr(alignDist - 1 - i)(8) = 2
				qr(8)(i + i \ 6) = 2
				qr(i + i \ 6)(8) = 2
			Next

			If qrcodeVersion >= 7 Then
				For j = 0 To 2
					For i = 0 To 5
						qr(i)(alignDist - 9 - j) = 2
						qr(alignDist - 9 - j)(i) = 2
					Next i
				Next j
			End If

			'Add data, two columns at a time in a zigzag
			bitOffset = 0UI
			' The size is always 4 * version + 17, so dropping row 6 leaves exactly size \ 4
			' groups of four lines. For version 1 (21), j runs 4 to 0 and rows 20 down to 0 are
			' visited, except 6.
			For j = alignDist \ 4 - 1 To 0 Step -1
				' Positive i walks one line pair from the last column down to 0, and negative i
				' walks the next pair back up. \ truncates toward zero, so -1 \ 2 is 0.
				For i = alignDist * 2 - 1 To 1 - alignDist * 2 Step -2
					For y = 3 To 2 Step -1
						row = j * 4 + y + Math.Sign(i)
						col = Math.Abs(i \ 2)

						If row < 7 Then row -= 1

						' Only free cells (0) take a data bit, so fixed patterns are stepped over
						' without using one. Bits are read most significant first.
						If qr(row)(col) = 0 Then
							'Checking of every data bit
							If ((interleaved(CInt(bitOffset \ 8)) << CInt(bitOffset Mod 8)) And 128) > 0 Then qr(row)(col) = 1
							bitOffset += 1
						End If
					Next
				Next
			Next

			'masking: each bit of a cell holds the module for one of the 8 mask patterns
			Dim EvalMatrix(alignDist - 1)() As Byte
			For i = 0 To alignDist - 1
				EvalMatrix(i) = New Byte(alignDist - 1) {}
			Next
			For i = 0 To alignDist - 1
				For j = 0 To alignDist - 1
					' Bit k of a free cell holds its module under mask k; a pattern condition that
					' holds flips it. Fixed cells become 0 or 255, so every mask bit reads the
					' same.
					If (qr(i)(j) >> 1) = 0 Then
						moduleBit = CByte(qr(i)(j) And 1)
						EvalMatrix(i)(j) = CByte(moduleBit Xor (CByte(((j * i) Mod 3 + (j + i) Mod 2) Mod 2 = 0) And 1))
						EvalMatrix(i)(j) <<= 1
						EvalMatrix(i)(j) += CByte(moduleBit Xor (CByte(((j * i) Mod 2 + (j * i) Mod 3) Mod 2 = 0) And 1))
						EvalMatrix(i)(j) <<= 1
						EvalMatrix(i)(j) += CByte(moduleBit Xor (CByte((j * i) Mod 2 + (j * i) Mod 3 = 0) And 1))
						EvalMatrix(i)(j) <<= 1
						EvalMatrix(i)(j) += CByte(moduleBit Xor (CByte((j \ 2 + i \ 3) Mod 2 = 0) And 1))
						EvalMatrix(i)(j) <<= 1
						EvalMatrix(i)(j) += CByte(moduleBit Xor (CByte((j + i) Mod 3 = 0) And 1))
						EvalMatrix(i)(j) <<= 1
						EvalMatrix(i)(j) += CByte(moduleBit Xor (CByte(i Mod 3 = 0) And 1))
						EvalMatrix(i)(j) <<= 1
						EvalMatrix(i)(j) += CByte(moduleBit Xor (CByte(j Mod 2 = 0) And 1))
						EvalMatrix(i)(j) <<= 1
						EvalMatrix(i)(j) += CByte(moduleBit Xor (CByte((j + i) Mod 2 = 0) And 1))
					Else
						EvalMatrix(i)(j) = CByte((qr(i)(j) And 1) * 255)
					End If
				Next
			Next

			'format information for each mask
			maskIndex = 7
			Do
				' Level and mask form 5 bits, moved up 10 so the XOR division by 1335 below leaves
				' a 10-bit remainder.
				bitOffset = CUInt((ErrorCorrectionLevel << 3 Or maskIndex) << 10)
				bitAdd = bitOffset
				While bitAdd > &H3FF
					pen = 0
					While 2048 << pen < bitAdd
						pen += 1
					End While
					bitAdd = CUInt(bitAdd Xor (1335 << pen))
				End While
				bitOffset += bitAdd
				' For level 0 and mask 0 the value is 0, so the 15 bits are just &H5412.
				bitOffset = CUInt(bitOffset Xor &H5412UL)

				' These cells were reserved as 2, so they start at 0 here. Each pass adds one bit
				' and shifts, except the last, leaving mask 7's bit at bit 7 and mask 0's at bit
				' 0.
				For i = 0 To 7
					EvalMatrix(alignDist - 1 - i)(8) += CByte(bitOffset >> i And 1)
					If maskIndex <> 0 Then EvalMatrix(alignDist - 1 - i)(8) <<= 1
					EvalMatrix(8)(i + i \ 6) += CByte(bitOffset >> i And 1)
					If maskIndex <> 0 Then EvalMatrix(8)(i + i \ 6) <<= 1
				Next

				For i = 0 To 6
					EvalMatrix(8)(alignDist - 7 + i) += CByte(bitOffset >> (i + 8) And 1)
					If maskIndex <> 0 Then EvalMatrix(8)(alignDist - 7 + i) <<= 1
					EvalMatrix(i + i \ 6)(8) += CByte(bitOffset >> (14 - i) And 1)
					If maskIndex <> 0 Then EvalMatrix(i + i \ 6)(8) <<= 1
				Next

				maskIndex -= 1
			Loop While maskIndex >= 0

			'dark module
			EvalMatrix(8)(alignDist - 8) = 255

			'version information
			If qrcodeVersion > 6 Then
				' Same XOR division, here by 7973. mcx is reused, since its use as the data length
				' has ended.
				mcx = CUInt(qrcodeVersion) << 12
				bitOffset = mcx
				While bitOffset > &HFFF
					mask = 0
					While 8192 << mask < bitOffset
						mask += 1
					End While
					bitOffset = CUInt(bitOffset Xor (7973 << mask))
				End While
				mcx += bitOffset

				For y = 0 To 2
					For x = 0 To 5
						EvalMatrix(x)(alignDist - 11 + y) = CByte((mcx >> (y + x * 3) And 1) * 255)
						EvalMatrix(alignDist - 11 + y)(x) = CByte((mcx >> (y + x * 3) And 1) * 255)
					Next
				Next
			End If

			'penalty points of each mask
			Dim Sum(7) As Integer, vert(7) As Integer
			For y = 0 To alignDist - 1
				Dim MatrixModule(7)()() As Integer
				Dim MatrixPen(1) As Byte
				' row1 holds the previous module of row y (c = 0) and of column y (c = 1), so one
				' pass scores both.
				Dim row1 As Byte() = {EvalMatrix(y)(0), EvalMatrix(0)(y)}
				pen = EvalMatrix(y)(0)

				For mask = 0 To 7
					' The last five run lengths per mask and direction, newest at index 0.
					MatrixModule(mask) = New Integer()() {New Integer() {1, 0, 0, 0, 0}, New Integer() {1, 0, 0, 0, 0}}
					vert(mask) += pen And 1
					pen >>= 1
				Next

				For x = 1 To alignDist - 1
					pen = EvalMatrix(y)(x)
					For mask = 0 To 7
						vert(mask) += pen And 1
						pen >>= 1
					Next
					MatrixPen(0) = EvalMatrix(y)(x)
					MatrixPen(1) = EvalMatrix(x)(y)

					'c = 0: row, c = 1: column
					For c = 0 To 1
						Dim tmpPen As Byte
						tmpPen = CByte(MatrixPen(c) Xor row1(c))
						pen = MatrixPen(c)
						For mask = 0 To 7
							MatrixModule(mask)(c)(0) += 1
							If (tmpPen And 1) = 1 OrElse x = (alignDist - 1) Then
								' A run of 6 adds 4.
								If MatrixModule(mask)(c)(0) > 5 Then Sum(mask) += (MatrixModule(mask)(c)(0) - 2)
								If ((pen And 1) = 1) AndAlso (MatrixModule(mask)(c)(0) = MatrixModule(mask)(c)(1)) AndAlso ((3 * MatrixModule(mask)(c)(0)) = MatrixModule(mask)(c)(2)) AndAlso (MatrixModule(mask)(c)(0) = MatrixModule(mask)(c)(3)) AndAlso (MatrixModule(mask)(c)(0) = MatrixModule(mask)(c)(4)) Then
									Sum(mask) += 40
								End If
								For i = 3 To 0 Step -1
									MatrixModule(mask)(c)(i + 1) = MatrixModule(mask)(c)(i)
								Next
								MatrixModule(mask)(c)(0) = 1
							End If
							tmpPen >>= 1
							pen >>= 1
						Next
						row1(c) = MatrixPen(c)
					Next

					'2 x 2 blocks of the same color
					If y > 0 Then
						Dim allDark As Byte = EvalMatrix(y)(x) And EvalMatrix(y - 1)(x) And EvalMatrix(y)(x - 1) And EvalMatrix(y - 1)(x - 1)
						Dim anyDark As Byte = EvalMatrix(y)(x) Or EvalMatrix(y - 1)(x) Or EvalMatrix(y)(x - 1) Or EvalMatrix(y - 1)(x - 1)

						For mask = 0 To 7
							' An all-dark or all-light 2 x 2 block adds 3.
							If ((allDark And 1) = 1) OrElse ((anyDark And 1) = 0) Then Sum(mask) += 3
							allDark >>= 1
							anyDark >>= 1
						Next
					End If
				Next
			Next

			'add the dark module balance and choose the mask with the fewest points
			For mask = 0 To 7
				' Every 5% away from half adds 10: 45% gives 10. Math.Round rounds .5 to even.
				Sum(mask) = CInt(Sum(mask) + 10 * Math.Abs(Math.Round((0.5 - vert(mask) / alignDist ^ 2) * 20)))
				' The strict comparison keeps the lowest mask number on a tie.
				If Sum(mask) < Sum(bestMask) Then bestMask = mask
			Next

			Dim result(alignDist - 1)() As Boolean
			For x = 0 To alignDist - 1
				result(x) = New Boolean(alignDist - 1) {}
			Next

			For x = 0 To alignDist - 1
				For y = 0 To alignDist - 1
					result(x)(y) = CBool((EvalMatrix(x)(y) >> bestMask) And 1)
				Next y
			Next x

			'returns the matrix of the chosen mask
			Return result

		End Function

		''' <summary>
		''' Writes the lowest bitCount bits of dataVal into outBuffer at the given bit offset,
		''' most significant bit first, and advances the offset.
		''' </summary>
		''' <param name="outBuffer">Out buffer to add the values</param>
		''' <param name="bitOffset">Position in bits where writing starts; advanced by bitCount</param>
		''' <param name="dataVal">Value to add</param>
		''' <param name="bitCount">Bits to add</param>
		Private Sub writeBits(ByRef outBuffer() As Byte, ByRef bitOffset As UInteger, ByVal dataVal As UInteger, ByVal bitCount As Byte)
			'align the value to the current bit position in the top byte
			dataVal <<= CInt(8L - (bitOffset Mod 8L) + 24L - bitCount)

			' The value now starts at bit 31 - bitOffset Mod 8, and byte i takes bits 31 - 8i down
			' to 24 - 8i. Example: offset 13 and 10 bits give a shift of 17 and write two bytes;
			' the first gets the top 3 bits in its low end. Bytes are ORed in, so the buffer must
			' start zeroed and dataVal must fit in bitCount bits, or extra bits land before the
			' offset.
			For i As Integer = 0 To CInt(Math.Ceiling((bitCount + (bitOffset Mod 8L)) / 8) - 1)
				' Bytes past the buffer end are dropped without error.
				If (bitOffset \ 8) + i < outBuffer.Length Then outBuffer(CInt((bitOffset \ 8) + i)) = CByte(outBuffer(CInt((bitOffset \ 8) + i)) Or ((dataVal >> (8 * (3 - i))) And 255))
			Next

			bitOffset += bitCount
		End Sub

#End Region

	End Module
End Namespace
