' A stand-in for Moserware.SecretSplitter (SecretCombiner), for running here: Shamir's secret sharing over GF(256).
Imports System.Text

Namespace Global.Moserware.Security.Cryptography

    Public Class CombinedSecret
        Public Property RecoveredTextString As String
    End Class

    Public Class SecretCombiner

        ' One share a line, "<x>-<hex bytes>" with x from 1 to 255. Each byte of the secret is the
        ' value at x = 0 of the polynomial through the shares' bytes (Lagrange interpolation).
        Public Shared Function Combine(shares As String) As CombinedSecret
            Dim xs As New List(Of Integer)
            Dim ys As New List(Of Byte())
            For Each line In shares.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts = line.Trim().Split("-"c)
                Dim hex = parts(1)
                Dim bytes(hex.Length \ 2 - 1) As Byte
                For i = 0 To bytes.Length - 1
                    bytes(i) = Convert.ToByte(hex.Substring(2 * i, 2), 16)
                Next
                xs.Add(CInt(parts(0)))
                ys.Add(bytes)
            Next

            Dim secret(If(ys.Count = 0, 0, ys(0).Length) - 1) As Byte
            For i = 0 To xs.Count - 1
                ' Lagrange basis at 0: the product of x(j) / (x(j) - x(i)); subtraction is XOR.
                Dim basis As Integer = 1
                For j = 0 To xs.Count - 1
                    If j <> i Then basis = Multiply(basis, Multiply(xs(j), Inverse(xs(j) Xor xs(i))))
                Next
                For k = 0 To secret.Length - 1
                    secret(k) = CByte(secret(k) Xor Multiply(ys(i)(k), basis))
                Next
            Next

            Return New CombinedSecret With {.RecoveredTextString = Encoding.UTF8.GetString(secret)}
        End Function

        ' Multiplication in GF(256) modulo x^8 + x^4 + x^3 + x + 1.
        Private Shared Function Multiply(a As Integer, b As Integer) As Integer
            Dim result As Integer = 0
            Do While b <> 0
                If (b And 1) <> 0 Then result = result Xor a
                a <<= 1
                If (a And &H100) <> 0 Then a = a Xor &H11B
                b >>= 1
            Loop
            Return result
        End Function

        ' a^254 is the inverse of a in GF(256).
        Private Shared Function Inverse(a As Integer) As Integer
            Dim result As Integer = 1
            For i = 1 To 254
                result = Multiply(result, a)
            Next
            Return result
        End Function

    End Class

End Namespace
