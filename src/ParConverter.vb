' Converts between numbers, strings and the raw bytes or 16-bit words of a buffer, using
' BitConverter in the machine's byte order plus two flags for other layouts: ReverseBytes swaps
' the two bytes inside each 16-bit half, and bReverseWords swaps the two halves of a 32-bit value.
' The GetArr readers and SetArr writers apply these flags so that writing and then reading with
' the same flags gives back the original value. Each SetArr writer returns the index just past its
' field, so calls can be chained to lay out a buffer field by field. Errors such as a buffer that
' is too short are swallowed: readers yield 0 or an empty string and writers still return the
' advanced index. The bit helpers read or change one bit of an integer, short, byte or of the bit
' pattern of a single.
Imports System.Text

Friend Class ParConverter

    Public Function GetBytes(ByVal obj As Integer) As Byte()

        Return BitConverter.GetBytes(obj)

    End Function

    Public Function GetBytes(ByVal obj As Int16) As Byte()

        Return BitConverter.GetBytes(obj)

    End Function

    Public Function GetBytes(ByVal obj As Single) As Byte()

        Return BitConverter.GetBytes(obj)

    End Function

    ''' <summary>
    ''' Keeps only the low two bytes of n and reads them as a signed 16-bit value, so on a
    ''' little-endian machine 65535 becomes -1 and 40000 becomes -25536; the upper bytes are
    ''' dropped.
    ''' </summary>
    Public Function Signed16(ByVal n As Integer) As Int16


        Dim bArr(3) As Byte
        bArr = GetBytes(n)
        Dim I As Int16 = BitConverter.ToInt16(bArr, 0)
        Return I

    End Function

    ''' <summary>
    ''' Inverse of Signed16: the two bytes of s go into the low half of a zeroed 4-byte buffer,
    ''' giving 0 to 65535, so -1 becomes 65535.
    ''' </summary>
    Public Function Unsigned16(ByVal s As Int16) As Int32


        Dim bArr(1) As Byte
        Dim bArr2(3) As Byte
        bArr = GetBytes(s)
        bArr2(0) = bArr(0)
        bArr2(1) = bArr(1)


        Dim I As Int32
        I = BitConverter.ToInt32(bArr2, 0)
        Return I


    End Function

    ''' <summary>
    ''' Reads the two bytes at Index and Index + 1; with ReverseBytes set, bytes 0x12, 0x34 give
    ''' 0x1234 (4660) on a little-endian machine, otherwise 0x3412. An index too close to the end
    ''' returns 0, which cannot be told apart from a stored zero.
    ''' </summary>
    Public Function GetArrShort(ByVal bArr() As Byte, ByVal Index As Integer, ByVal ReverseBytes As Boolean) As Int16

        Dim bArr2(1) As Byte
        Dim I As Int16
        Try

            bArr2(0) = bArr(Index)
            bArr2(1) = bArr(Index + 1)

            If ReverseBytes Then
                Array.Reverse(bArr2, 0, 2)
            End If
            I = BitConverter.ToInt16(bArr2, 0)

        Catch
            I = 0
        End Try
        GetArrShort = I
    End Function


    Public Function GetArrSingle(ByVal bArr() As Byte, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Single

        Dim S As Single = 0
        Dim bArr2(3) As Byte

        Try


            ' Source bytes A B C D become C D A B here, and with ReverseBytes as well D C B A, a
            ' full reversal of the four bytes.
            If bReverseWords Then
                bArr2(0) = bArr(Index + 2)
                bArr2(1) = bArr(Index + 3)
                bArr2(2) = bArr(Index + 0)
                bArr2(3) = bArr(Index + 1)
            Else
                bArr2(0) = bArr(Index + 0)
                bArr2(1) = bArr(Index + 1)
                bArr2(2) = bArr(Index + 2)
                bArr2(3) = bArr(Index + 3)
            End If

            If ReverseBytes Then
                Array.Reverse(bArr2, 0, 2)
                Array.Reverse(bArr2, 2, 2)
            End If
            S = BitConverter.ToSingle(bArr2, 0)

        Catch
            S = 0
        End Try
        GetArrSingle = S
    End Function


    ''' <summary>
    ''' Builds the four bytes from two consecutive 16-bit words: without bReverseWords sArr(Index)
    ''' fills bytes 0 and 1, with it bytes 2 and 3. An Index whose second word is missing returns 0.
    ''' </summary>
    Public Function GetArrSingleFromShort(ByVal sArr() As Short, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Single

        Dim S As Single = 0
        Dim bArr2(3) As Byte

        Try


            If bReverseWords Then
                SetArr16(sArr(Index), bArr2, 2, ReverseBytes)
                SetArr16(sArr(Index + 1), bArr2, 0, ReverseBytes)
            Else
                SetArr16(sArr(Index), bArr2, 0, ReverseBytes)
                SetArr16(sArr(Index + 1), bArr2, 2, ReverseBytes)
            End If


            S = BitConverter.ToSingle(bArr2, 0)

        Catch
            S = 0
        End Try
        GetArrSingleFromShort = S
    End Function


    ''' <summary>
    ''' Copies eight bytes unchanged into a double; there are no byte-order flags, so the buffer
    ''' must already hold the machine's order.
    ''' </summary>
    Public Function GetArrTimestamp(ByVal bArr() As Byte, ByVal Index As Integer) As Double

        Dim D As Double = 0
        Dim bArr2(7) As Byte
        Dim I As Integer

        Try

            For I = 0 To 7
                bArr2(I) = bArr(Index + I)
            Next
            D = BitConverter.ToDouble(bArr2, 0)

        Catch
            D = 0
        End Try
        GetArrTimestamp = D
    End Function

    ''' <summary>
    ''' Maps each byte to one character through Chr; if any byte lies outside the buffer the whole
    ''' result is "", not the part read so far. A Count of 0 or less also gives "".
    ''' </summary>
    Public Function GetArrString(ByVal bArr() As Byte, ByVal Index As Integer, ByVal Count As Integer) As String

        Dim sBuilder As New StringBuilder
        Dim I As Integer
        Try
            For I = 0 To Count - 1
                sBuilder.Append(Chr(bArr(Index + I)))
            Next

            GetArrString = sBuilder.ToString
        Catch
            GetArrString = ""
        End Try

    End Function

    ''' <summary>
    ''' Same byte placement and flags as GetArrSingle, read as a signed 32-bit integer.
    ''' </summary>
    Public Function GetArrInteger(ByVal bArr() As Byte, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Integer

        Dim I As Integer = 0
        Dim bArr2(3) As Byte

        Try

            If bReverseWords Then
                bArr2(0) = bArr(Index + 2)
                bArr2(1) = bArr(Index + 3)
                bArr2(2) = bArr(Index + 0)
                bArr2(3) = bArr(Index + 1)
            Else
                bArr2(0) = bArr(Index + 0)
                bArr2(1) = bArr(Index + 1)
                bArr2(2) = bArr(Index + 2)
                bArr2(3) = bArr(Index + 3)
            End If

            If ReverseBytes Then
                Array.Reverse(bArr2, 0, 2)
                Array.Reverse(bArr2, 2, 2)
            End If
            I = BitConverter.ToInt32(bArr2, 0)


        Catch
            I = 0
        End Try

        GetArrInteger = I
    End Function


    ''' <summary>
    ''' Same word placement as GetArrSingleFromShort, read as a signed 32-bit integer.
    ''' </summary>
    Public Function GetArrIntegerFromShort(ByVal sArr() As Short, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Integer

        Dim I As Integer = 0
        Dim bArr2(3) As Byte

        Try

            If bReverseWords Then
                SetArr16(sArr(Index), bArr2, 2, ReverseBytes)
                SetArr16(sArr(Index + 1), bArr2, 0, ReverseBytes)
            Else
                SetArr16(sArr(Index), bArr2, 0, ReverseBytes)
                SetArr16(sArr(Index + 1), bArr2, 2, ReverseBytes)
            End If


            I = BitConverter.ToInt32(bArr2, 0)


        Catch
            I = 0
        End Try

        GetArrIntegerFromShort = I
    End Function

    ''' <summary>
    ''' Writes the two bytes of sValue at Index, swapped when ReverseBytes is set, and returns Index
    ''' + 2 even when the write failed, so chained offsets stay aligned.
    ''' </summary>
    Public Function SetArr16(ByVal sValue As Short, ByVal bArr() As Byte, ByVal Index As Integer, ByVal ReverseBytes As Boolean) As Integer


        Try
            Dim bValue() As Byte
            bValue = BitConverter.GetBytes(sValue)
            If ReverseBytes Then
                Array.Reverse(bValue, 0, 2)
            End If

            bArr(Index) = bValue(0)
            bArr(Index + 1) = bValue(1)
        Catch

        End Try
        SetArr16 = Index + 2
    End Function


    Public Function SetArr32(ByVal sValue As Integer, ByVal bArr() As Byte, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Integer


        Try
            Dim bValue(3) As Byte
            bValue = BitConverter.GetBytes(sValue)

            ' ReverseBytes is applied before the words are placed; this order makes the method the
            ' inverse of GetArrInteger: with both flags, bytes v0 v1 v2 v3 land as v3 v2 v1 v0,
            ' which GetArrInteger turns back into v0 v1 v2 v3.
            If ReverseBytes Then
                Array.Reverse(bValue, 0, 2)
                Array.Reverse(bValue, 2, 2)
            End If
            If bReverseWords Then

                bArr(Index + 2) = bValue(0)
                bArr(Index + 3) = bValue(1)
                bArr(Index + 0) = bValue(2)
                bArr(Index + 1) = bValue(3)

            Else
                bArr(Index + 0) = bValue(0)
                bArr(Index + 1) = bValue(1)
                bArr(Index + 2) = bValue(2)
                bArr(Index + 3) = bValue(3)
            End If


        Catch

        End Try

        SetArr32 = Index + 4
    End Function

    ''' <summary>
    ''' Splits the value into two 16-bit words through GetArrShort; on a little-endian machine
    ''' 0x12345678 gives sArr(Index) = 0x5678 and sArr(Index + 1) = 0x1234, the other way round when
    ''' bReverseWords is set. It returns Index + 2 because it counts words, not bytes, and
    ''' GetArrIntegerFromShort with the same flags reads the value back.
    ''' </summary>
    Public Function SetArrShort32(ByVal sValue As Integer, ByVal sArr() As Short, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Integer


        Try
            Dim bValue(3) As Byte
            bValue = BitConverter.GetBytes(sValue)


            If bReverseWords Then

                sArr(Index) = GetArrShort(bValue, 2, ReverseBytes)
                sArr(Index + 1) = GetArrShort(bValue, 0, ReverseBytes)

            Else
                sArr(Index) = GetArrShort(bValue, 0, ReverseBytes)
                sArr(Index + 1) = GetArrShort(bValue, 2, ReverseBytes)
            End If

        Catch

        End Try

        SetArrShort32 = Index + 2
    End Function


    ''' <summary>
    ''' Single counterpart of the integer SetArr32, with the same order of steps so GetArrSingle
    ''' with the same flags reads it back.
    ''' </summary>
    Public Function SetArr32(ByVal sValue As Single, ByVal bArr() As Byte, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Integer


        Try
            Dim bValue(3) As Byte
            bValue = BitConverter.GetBytes(sValue)

            If ReverseBytes Then
                Array.Reverse(bValue, 0, 2)
                Array.Reverse(bValue, 2, 2)
            End If
            If bReverseWords Then

                bArr(Index + 2) = bValue(0)
                bArr(Index + 3) = bValue(1)
                bArr(Index + 0) = bValue(2)
                bArr(Index + 1) = bValue(3)

            Else
                bArr(Index + 0) = bValue(0)
                bArr(Index + 1) = bValue(1)
                bArr(Index + 2) = bValue(2)
                bArr(Index + 3) = bValue(3)
            End If


        Catch

        End Try

        SetArr32 = Index + 4
    End Function

    ''' <summary>
    ''' Single counterpart of the integer SetArrShort32; GetArrSingleFromShort with the same flags
    ''' reads the value back.
    ''' </summary>
    Public Function SetArrShort32(ByVal sValue As Single, ByVal sArr() As Short, ByVal Index As Integer, ByVal bReverseWords As Boolean, ByVal ReverseBytes As Boolean) As Integer


        Try
            Dim bValue(3) As Byte
            bValue = BitConverter.GetBytes(sValue)


            If bReverseWords Then

                sArr(Index) = GetArrShort(bValue, 2, ReverseBytes)
                sArr(Index + 1) = GetArrShort(bValue, 0, ReverseBytes)
            Else
                sArr(Index) = GetArrShort(bValue, 0, ReverseBytes)
                sArr(Index + 1) = GetArrShort(bValue, 2, ReverseBytes)
            End If


        Catch

        End Try

        SetArrShort32 = Index + 2
    End Function


    ''' <summary>
    ''' Writes the eight bytes of the double in machine order and returns Index + 8, matching
    ''' GetArrTimestamp.
    ''' </summary>
    Public Function SetArrTimestamp(ByVal sValue As Double, ByVal bArr() As Byte, ByVal Index As Integer) As Integer

        Dim I As Integer

        Try
            Dim bValue(7) As Byte
            bValue = BitConverter.GetBytes(sValue)


            For I = 0 To 7
                bArr(Index + I) = bValue(I)
            Next


        Catch

        End Try

        SetArrTimestamp = Index + 8

    End Function

    Public Function SetArrString(ByVal sValue As String, ByVal bArr() As Byte, ByVal Index As Integer) As Integer

        Dim I As Integer
        Dim L As Integer
        Dim sTemp As String


        ' If sValue is Nothing, Length throws before L is set, so nothing is written and Index
        ' comes back unchanged.
        Try
            L = sValue.Length


            For I = 0 To L - 1

                sTemp = sValue.Substring(I, 1)
                ' A character whose Asc code falls outside 0 to 255 makes CByte throw; characters
                ' before it stay written, and the return value still advances by the full length.
                bArr(Index + I) = CByte(Asc(sTemp))
            Next


        Catch

        End Try

        SetArrString = Index + L
    End Function
    '*************
    'bit getting
    '*************

    Public Function GetBit(ByVal Value As Integer, ByVal BitNo As Integer) As Integer
        ' For a BitNo outside 0 to 31 nothing is assigned, so the function returns 0.
        Dim Mask As Integer = 1

        If BitNo >= 0 And BitNo <= 31 Then
            If CBool(Value And (Mask << BitNo)) Then
                GetBit = 1
            Else
                GetBit = 0
            End If

        End If

    End Function


    ''' <summary>
    ''' Works on the single's IEEE bit pattern: BitNo \ 8 picks the byte and BitNo And 7 the bit
    ''' inside it; for 1.0, bytes 00 00 80 3F on a little-endian machine, bit 23 is in byte 2 under
    ''' mask 0x80, so the result is 1.
    ''' </summary>
    Public Function GetBit(ByVal Value As Single, ByVal BitNo As Integer) As Integer
        Dim Index As Integer = BitNo \ 8
        Dim Bytes() As Byte
        Dim Mask As Byte = 1

        If BitNo >= 0 And BitNo <= 31 Then

            Bytes = BitConverter.GetBytes(Value)

            If CBool(Bytes(Index) And (Mask << (BitNo And 7))) Then
                GetBit = 1
            Else
                GetBit = 0
            End If

        End If

    End Function

    ''' <summary>
    ''' Bit 15 is the sign bit; the shifted mask is -32768, which is still nonzero for CBool.
    ''' </summary>
    Public Function GetBit(ByVal Value As Short, ByVal BitNo As Integer) As Integer
        Dim Mask As Short = 1

        If BitNo >= 0 And BitNo <= 15 Then

            If CBool(Value And (Mask << (BitNo And 15))) Then
                GetBit = 1
            Else
                GetBit = 0
            End If

        End If

    End Function

    Public Function GetBit(ByVal Value As Byte, ByVal BitNo As Integer) As Integer
        Dim Mask As Byte = 1

        If BitNo >= 0 And BitNo <= 7 Then

            If CBool(Value And (Mask << (BitNo And 7))) Then
                GetBit = 1
            Else
                GetBit = 0
            End If
        End If

    End Function

    '********************
    'bit setting 
    '********************

    Public Function SetBit(ByVal Value As Integer, ByVal BitNo As Integer, ByVal Status As Boolean) As Integer
        ' Returns Value with one bit forced to 1 or 0; setting bit 31 makes the result negative.
        Dim Mask As Integer = 1

        If BitNo >= 0 And BitNo <= 31 Then
            If Status Then
                SetBit = Value Or (Mask << BitNo)
            Else
                SetBit = Value And (Not (Mask << BitNo))
            End If
        End If

    End Function

    ''' <summary>
    ''' Changes one bit of the single's bit pattern, choosing byte and bit as GetBit does for
    ''' singles; setting bit 31 of 1.0 turns byte 3 from 0x3F into 0xBF, giving -1.0.
    ''' </summary>
    Public Function SetBit(ByVal Value As Single, ByVal BitNo As Integer, ByVal Status As Boolean) As Single
        Dim Index As Integer = BitNo \ 8
        Dim Bytes() As Byte
        Dim Mask As Byte = 1
        If BitNo >= 0 And BitNo <= 31 Then
            Bytes = BitConverter.GetBytes(Value)

            If Status Then
                Bytes(Index) = Bytes(Index) Or (Mask << (BitNo And 7))
            Else
                Bytes(Index) = Bytes(Index) And (Not (Mask << (BitNo And 7)))
            End If
        End If

        SetBit = BitConverter.ToSingle(Bytes, 0)
    End Function

    ''' <summary>
    ''' Setting bit 15 flips the sign, so setting it on 1 gives -32767.
    ''' </summary>
    Public Function SetBit(ByVal Value As Short, ByVal BitNo As Integer, ByVal Status As Boolean) As Int16
        Dim Mask As Short = 1

        If BitNo >= 0 And BitNo <= 15 Then
            If Status Then
                SetBit = Value Or (Mask << (BitNo And 15))
            Else
                SetBit = Value And (Not (Mask << (BitNo And 15)))
            End If
        End If

    End Function

    ''' <summary>
    ''' BitNo And 7 keeps the shift within the byte; the range check already limits BitNo to 0 to 7.
    ''' </summary>
    Public Function SetBit(ByVal Value As Byte, ByVal BitNo As Integer, ByVal Status As Boolean) As Byte
        Dim Mask As Byte = 1

        If BitNo >= 0 And BitNo <= 7 Then
            If Status Then
                SetBit = Value Or (Mask << (BitNo And 7))
            Else
                SetBit = Value And (Not (Mask << (BitNo And 7)))
            End If
        End If

    End Function

End Class
