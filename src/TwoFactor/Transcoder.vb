Imports System.Text

Namespace TwoFactor
''' <summary>
''' Converts between bytes and unpadded Base32 text, 5 bits per character.
''' </summary>
Public Class Transcoder

    Private Const IN_BYTE_SIZE As Integer = 8
    Private Const OUT_BYTE_SIZE As Integer = 5
    Private Const Base32Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
    Private Shared alphabet As Char() = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567".ToCharArray()


    ' Encode the specifed data to a Base32 string
    ''' <summary>
    ''' Encodes an unsigned byte array to a Base32 string.
    ''' </summary>
    ''' <param name="data">
    ''' A <see cref="System.Byte"/> array.
    ''' </param>
    ''' <returns>
    ''' A Base32 <see cref="System.String"/> representation.
    ''' </returns>
    Public Shared Function Base32Encode(data As Byte()) As String
        ' data must not be Nothing; output has ceil(n*8/5) characters, e.g. 1 byte gives 2.
        Dim index As Integer = 0
        Dim digit As Integer = 0
        Dim currentValue As Integer = 0
        Dim currByte As Integer, nextByte As Integer
        Dim base32 As New StringBuilder((data.Length + 7) * IN_BYTE_SIZE \ OUT_BYTE_SIZE)

        Do While index < data.Length

            ' unsign the current Byte for shifting
            currByte = If(data(index) >= 0, data(index), (data(index) + 256))

            ' Is the current digit going to span a Byte boundary?
            If digit > (IN_BYTE_SIZE - OUT_BYTE_SIZE) Then
                ' Past the last byte the missing low bits are filled with zeros.
                If (index + 1) < data.Length Then
                    nextByte = If(data(index + 1) >= 0, data(index + 1), (data(index + 1) + 256))
                Else
                    nextByte = 0
                End If
                ' E.g. digit=6: keep the low 2 bits, shift left 3, add the top 3 bits of nextByte.
                currentValue = currByte And (&HFF >> digit)
                digit = (digit + OUT_BYTE_SIZE) Mod IN_BYTE_SIZE
                currentValue <<= digit
                currentValue = currentValue Or (nextByte >> (IN_BYTE_SIZE - digit))
                index += 1
            Else
                ' Here the 5 bits lie inside one byte; digit=0 takes bits 7..3.
                currentValue = (currByte >> (IN_BYTE_SIZE - (digit + OUT_BYTE_SIZE))) And &H1F
                digit = (digit + OUT_BYTE_SIZE) Mod IN_BYTE_SIZE
                If digit = 0 Then
                    index += 1
                End If
            End If
            base32.Append(alphabet(currentValue))

        Loop

        Return base32.ToString()

    End Function

    ' Decode the specified Base32 string to a byte array
    ''' <summary>
    ''' Parses a Base32 <see cref="System.String"/> to an unsigned byte array.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="System.Byte"/> array.
    ''' </returns>
    ''' <param name="base32String">
    ''' A Base32 <see cref="System.String"/> representation.
    ''' </param>
    ''' <exception cref="System.ArgumentException">
    ''' Thrown if the specified <paramref name="base32String"/> does not have enough lenth to construct a complete byte array or invalid Base32 representation.
    ''' </exception>
    Friend Shared Function FromBase32String(base32String As String) As Byte()

        ' Nothing returns Nothing and an empty string returns an empty array, before any length
        ' check.
        If base32String Is Nothing Then
            Return Nothing
        End If

        If base32String = String.Empty Then
            Return New Byte(-1) {}
        End If

        Dim base32Chars As String = base32String.ToUpperInvariant()
        ' Bytes = floor(chars*5/8): 8 characters give 5 bytes, 2 give 1, and 1 gives 0, which
        ' throws below; leftover bits are dropped.
        Dim arrayLength As Integer = (base32Chars.Length * OUT_BYTE_SIZE \ IN_BYTE_SIZE) - 1
        Dim binaryData As Byte() = New Byte(arrayLength) {}

        ' Throw exception if length of data is zero
        If binaryData.Length = 0 Then
            Throw New ArgumentException("Specified string is not valid Base32 format because it doesn't have enough data to construct a complete byte array")
        End If


        ' currByte counts bits filled in binaryData(index); nextByte counts bits used from
        ' character digit.
        Dim index As Integer = 0
        Dim digit As Integer = 0
        Dim currByte As Integer = 0, nextByte As Integer = 0
        Dim lookup As Integer

        ' Stops once every output byte is full, so characters beyond those bytes are never read or
        ' validated.
        Do While index < binaryData.Length

            ' Get the value of the current character to decode in its base 32 (5 bits) format decimal equivalent
            lookup = Base32Alphabet.IndexOf(base32Chars(digit))
            If lookup < 0 Then
                Throw New ArgumentException([String].Format("Specified string is not valid Base32 format because character ""{0}"" does not exist in Base32 alphabet", base32String(digit)))
            End If


            ' Get the requires number of right shifts of the current character value
            ' To isolate the first byte
            Dim shiftsIf0 As Integer = Math.Min(OUT_BYTE_SIZE - nextByte, IN_BYTE_SIZE - currByte)


            ' Compute the decimal equivalent of the binary representation of the encoded character inserting
            ' them in the first byte in big-endian order
            binaryData(index) = CByte(binaryData(index) << (shiftsIf0 And &H7))
            ' lookup is not masked: already-used high bits sit above the new ones, and later
            ' shifts push them out of the Byte.
            binaryData(index) = CByte(binaryData(index) Or CByte(lookup >> (OUT_BYTE_SIZE - (nextByte + shiftsIf0))))


            ' Increment the next byte counter by the current encoded character used
            currByte += shiftsIf0
            If currByte >= IN_BYTE_SIZE Then
                index += 1
                currByte = 0
            End If

            ' Increment the current encoded character digit counter
            nextByte += shiftsIf0
            If nextByte >= OUT_BYTE_SIZE Then
                digit += 1
                nextByte = 0
            End If

        Loop

        Return binaryData

    End Function

End Class
End Namespace
