' Supplies the shared cryptographic helpers: random keys, hex and Base32 conversion, plain hashes
' and HMACs, string encryption with an appended IV, and a reversible XOR-to-hex encoding.
' JoinSplitSecrets and JoinSplitSecrets_FIPS are the shown code that sets
' SystemSettings.EncryptionKey and SystemSettings.HMACKey. They build these keys from two
' appSettings values and two columns of the SystemSettings table. AES_Encrypt, AES_Decrypt,
' GenerateHMACHash and ValidateHMACHash then read those shared keys. Encryption and decryption
' branch on SystemSettings.FIPSMode: one path uses RijndaelManaged with a 256-bit block and a
' 32-byte IV, the other uses AesCryptoServiceProvider in CBC/PKCS7 with a 16-byte IV. Both paths
' append the IV after the ciphertext, so data can only be read back under the same mode and key.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Net
Imports Moserware.Security.Cryptography
Imports System.Configuration
Imports System.Web.Configuration

Namespace Passwordstate
Public Class Crypto
    ''' <summary>
    ''' Bits per input byte in the Base32 conversions.
    ''' </summary>
    Private Const InByteSize As Integer = 8
    ''' <summary>
    ''' Bits per Base32 digit; each output character carries exactly five bits.
    ''' </summary>
    Private Const OutByteSize As Integer = 5
    ''' <summary>
    ''' A digit's 5-bit value is its index in this string, so 0 is 'A' and 31 is '7'.
    ''' </summary>
    Private Const Base32Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

    ''' <summary>
    ''' Returns KeySize bytes from the cryptographic random generator; a KeySize of 0 yields an
    ''' empty array.
    ''' </summary>
    Public Shared Function GenerateKey(ByVal KeySize As Integer) As Byte()
        Dim abytResult As Byte()

        Using rng = New RNGCryptoServiceProvider()
            ReDim abytResult(KeySize - 1)

            rng.GetBytes(abytResult)
        End Using

        Return abytResult
    End Function

    ''' <summary>
    ''' Hashes the ASCII bytes of the input with SHA-1 and returns 40 lowercase hex characters;
    ''' characters outside ASCII are each encoded as '?' before hashing.
    ''' </summary>
    Public Shared Function getSHA1Hash(strToHash As String) As String
        Dim sha1Obj As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)
        Dim sb As New System.Text.StringBuilder

        bytesToHash = sha1Obj.ComputeHash(bytesToHash)

        For Each b As Byte In bytesToHash
            sb.Append(b.ToString("x2"))
        Next

        getSHA1Hash = sb.ToString
    End Function

    ''' <summary>
    ''' Renders each byte as two lowercase hex digits, e.g. {&amp;H0A, &amp;HFF} gives "0aff";
    ''' Nothing maps to Nothing and an empty array to an empty string.
    ''' </summary>
    Public Shared Function ToHexString(hex As Byte()) As String
        If (hex Is Nothing) Then Return Nothing
        If (hex.Length = 0) Then Return String.Empty

        Dim sb = New StringBuilder()
        For Each b As Byte In hex
            sb.Append(b.ToString("x2"))
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Inverse of ToHexString that accepts either letter case, e.g. "0aff" gives {&amp;H0A,
    ''' &amp;HFF}; an odd-length string makes the last Substring run past the end and throw.
    ''' </summary>
    Public Shared Function ToHexBytes(HexString As String) As Byte()
        Dim NumberChars As Integer = HexString.Length
        Dim bytes As Byte() = New Byte(NumberChars / 2 - 1) {}

        Dim i As Integer = 0
        Do While i < NumberChars
            ' i is always even here, so the Double result of i / 2 converts to an exact index.
            bytes(i / 2) = Convert.ToByte(HexString.Substring(i, 2), 16)
            i += 2
        Loop

        Return bytes
    End Function

    ''' <summary>
    ''' Keys HMAC-SHA256 with key and returns the 32-byte tag; the Using block disposes the
    ''' algorithm once the tag is taken.
    ''' </summary>
    Public Shared Function ComputeHmacsha256(ByVal toBeHashed As Byte(), ByVal key As Byte()) As Byte()
        Dim hash As Byte()
        Using hmac = New HMACSHA256(key)
            hash = hmac.ComputeHash(toBeHashed)
        End Using

        Return hash
    End Function

    ''' <summary>
    ''' Same pattern with HMAC-SHA1, returning a 20-byte tag.
    ''' </summary>
    Public Shared Function ComputeHmacsha1(ByVal toBeHashed As Byte(), ByVal key As Byte()) As Byte()
        Dim hash As Byte()
        Using hmac = New HMACSHA1(key)
            hash = hmac.ComputeHash(toBeHashed)
        End Using

        Return hash
    End Function

    ''' <summary>
    ''' Same pattern with HMAC-SHA512, returning a 64-byte tag; GenerateHMACHash and
    ''' ValidateHMACHash both go through this method.
    ''' </summary>
    Public Shared Function ComputeHmacsha512(ByVal toBeHashed As Byte(), ByVal key As Byte()) As Byte()
        Dim hash As Byte()
        Using hmac = New HMACSHA512(key)
            hash = hmac.ComputeHash(toBeHashed)
        End Using

        Return hash
    End Function

    ''' <summary>
    ''' Same pattern with HMAC-MD5, returning a 16-byte tag.
    ''' </summary>
    Public Shared Function ComputeHmacmd5(ByVal toBeHashed As Byte(), ByVal key As Byte()) As Byte()
        Dim hash As Byte()
        Using hmac = New HMACMD5(key)
            hash = hmac.ComputeHash(toBeHashed)
        End Using

        Return hash
    End Function


    ''' <summary>
    ''' Returns True only when the HMAC-SHA512 of the message under SystemSettings.HMACKey matches
    ''' StoredHash. A value from GenerateHMACHash on the same message and key therefore passes.
    ''' </summary>
    Public Shared Function ValidateHMACHash(ExpectedHashString As String, StoredHash As Byte()) As Boolean
        ' ********************************************************************************************************************
        ' For the PasswordstateAPI we are computing a Hash of the PasswordList.ClientID, Secret1, Secret2 & Key variables.
        ' This process ensures that settings such as PasswordListID's have not been tampered with.
        ' ********************************************************************************************************************
        Dim HashResult As Boolean = True

        Try
            ' Both sides go through ToHexString, so the check compares lowercase hex strings, not
            ' byte arrays; the message is encoded with Encoding.Default exactly as
            ' GenerateHMACHash does.
            If ToHexString(ComputeHmacsha512(Text.Encoding.Default.GetBytes(ExpectedHashString), SystemSettings.HMACKey)) <> ToHexString(StoredHash) Then
                HashResult = False
            End If

        Catch ex As Exception
            ' Any failure while computing, such as a missing key, is reported as a mismatch, not
            ' thrown.
            HashResult = False
        End Try

        Return HashResult

    End Function


    ''' <summary>
    ''' Produces the 64-byte tag that ValidateHMACHash later recomputes; the Default encoding here
    ''' and there must stay the same or every stored tag stops matching.
    ''' </summary>
    Public Shared Function GenerateHMACHash(Message As String) As Byte()
        Return ComputeHmacsha512(Text.Encoding.Default.GetBytes(Message), SystemSettings.HMACKey)

    End Function

    ''' <summary>
    ''' Maps a case-sensitive algorithm name to a freshly created algorithm and hashes the ASCII
    ''' bytes of input. The keyed names are created without a key being set here.
    ''' </summary>
    Private Shared Function GetHash(input As String, hashType As String) As Byte()
        ' *********************************************************************
        ' Function used by the ComputeHash function, to actually compute the hash
        ' code and return it back to the ComputeHash calling function
        ' *********************************************************************
        Dim StringBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(input)
        ' The names here must stay in step with the list in ComputeHash, which rejects anything
        ' else before this is reached.
        Select Case [hashType]
            Case "HMAC" : Return System.Security.Cryptography.HMAC.Create().ComputeHash(StringBytes)
            Case "HMACMD5" : Return System.Security.Cryptography.HMAC.Create(hashType).ComputeHash(StringBytes)
            Case "HMACSHA1" : Return System.Security.Cryptography.HMAC.Create(hashType).ComputeHash(StringBytes)
            Case "HMACSHA256" : Return System.Security.Cryptography.HMAC.Create(hashType).ComputeHash(StringBytes)
            Case "HMACSHA384" : Return System.Security.Cryptography.HMAC.Create(hashType).ComputeHash(StringBytes)
            Case "HMACSHA512" : Return System.Security.Cryptography.HMAC.Create(hashType).ComputeHash(StringBytes)
            Case "MACTripleDES" : Return System.Security.Cryptography.KeyedHashAlgorithm.Create(hashType).ComputeHash(StringBytes)
            Case "MD5" : Return System.Security.Cryptography.MD5.Create().ComputeHash(StringBytes)
            ' The name "RIPEMD16" is the one that selects RIPEMD-160.
            Case "RIPEMD16" : Return System.Security.Cryptography.RIPEMD160.Create().ComputeHash(StringBytes)
            Case "SHA1" : Return System.Security.Cryptography.SHA1.Create().ComputeHash(StringBytes)
            Case "SHA256" : Return System.Security.Cryptography.SHA256.Create().ComputeHash(StringBytes)
            Case "SHA384" : Return System.Security.Cryptography.SHA384.Create().ComputeHash(StringBytes)
            Case "SHA512" : Return System.Security.Cryptography.SHA512.Create().ComputeHash(StringBytes)
            ' Returns the unhashed ASCII bytes; ComputeHash lets only listed names through, so
            ' this runs only if the two lists diverge.
            Case Else : Return StringBytes
        End Select
    End Function

    ''' <summary>
    ''' Hashes input with the named algorithm through GetHash and returns lowercase hex, e.g.
    ''' "SHA256" gives 64 characters. An empty hashType echoes input, an unlisted name returns an
    ''' error sentence, and any exception returns an empty string.
    ''' </summary>
    Public Shared Function ComputeHash(input As String, hashType As String) As String
        ' *********************************************************************
        ' Used for testing purposes to ensure your connection to the PasswordstateAPI is working
        ' *********************************************************************
        Dim IsValidHash As Boolean = False

        Try
            ' An empty hashType means no hashing, so input comes back unchanged.
            If hashType = "" Then Return input.ToString

            ' The whitelist is case-sensitive, so "sha256" falls to Case Else and gets the error
            ' message.
            Select Case hashType
                Case "HMAC" : IsValidHash = True
                Case "HMACMD5" : IsValidHash = True
                Case "HMACSHA1" : IsValidHash = True
                Case "HMACSHA256" : IsValidHash = True
                Case "HMACSHA384" : IsValidHash = True
                Case "HMACSHA512" : IsValidHash = True
                Case "MACTripleDES" : IsValidHash = True
                Case "MD5" : IsValidHash = True
                Case "RIPEMD16" : IsValidHash = True
                Case "SHA1" : IsValidHash = True
                Case "SHA256" : IsValidHash = True
                Case "SHA384" : IsValidHash = True
                Case "SHA512" : IsValidHash = True
                Case Else
                    IsValidHash = False
                    Return "Invalid Hash Type specified - please check spelling."
            End Select

            If IsValidHash = True Then
                ' Each byte is written as two lowercase hex digits below, the same format
                ' ToHexString uses.
                Dim arrBytes As Byte() = GetHash(input, hashType)
                Dim stringBuilder As New System.Text.StringBuilder()

                For Each theByte As Byte In arrBytes
                    stringBuilder.Append(theByte.ToString("x2"))
                Next
                Return stringBuilder.ToString()
            Else
                Return input.ToString
            End If
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Concatenates the arrays in argument order, e.g. lengths 3 and 2 give a 5-byte result. The
    ''' encrypt methods rely on this order to place the IV after the ciphertext, and a Nothing
    ''' element throws when its Length is read.
    ''' </summary>
    Public Shared Function Combine(ByVal ParamArray arrays As Byte()()) As Byte()
        Dim rv(arrays.Sum(Function(a) a.Length) - 1) As Byte
        Dim offset As Integer = 0
        For Each array() As Byte In arrays
            System.Buffer.BlockCopy(array, 0, rv, offset, array.Length)
            offset += array.Length
        Next
        Return rv
    End Function

    ''' <summary>
    ''' Rebuilds the two shared keys from four parts. Secret1 and Secret3 are joined through
    ''' SecretCombiner into SystemSettings.EncryptionKey, and Secret2 and Secret4 into
    ''' SystemSettings.HMACKey. Secret1 and Secret2 come from appSettings, Secret3 and Secret4 from
    ''' the SystemSettings table.
    ''' </summary>
    Shared Sub JoinSplitSecrets()

        Dim tmpSecret1 = ""
        Dim tmpSecret2 = ""
        Dim tmpSecret3 = ""
        Dim tmpSecret4 = ""
        Dim SQLQuery = ""

        ' The OLE DB provider name is prepended to the configured connection string, so that
        ' string must not carry its own Provider entry.
        Using objConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            SQLQuery = "SELECT Secret3, Secret4 FROM [SystemSettings]"

            Using objCommand As New OleDb.OleDbCommand(SQLQuery, objConnection)
                Using objReader As OleDb.OleDbDataReader = objCommand.ExecuteReader

                    If objReader.HasRows Then
                        ' Every row read overwrites the two values, so with several rows the last
                        ' one wins; with no rows both stay empty strings.
                        Do While objReader.Read()
                            tmpSecret3 = objReader.Item("Secret3").ToString
                            tmpSecret4 = objReader.Item("Secret4").ToString
                        Loop
                    End If

                End Using
            End Using
        End Using

        ' Opens the application root configuration; if its appSettings section is missing, TryCast
        ' yields Nothing and the next line throws.
        Dim appSettings = TryCast(WebConfigurationManager.OpenWebConfiguration("~").GetSection("appSettings"), AppSettingsSection)

        tmpSecret1 = appSettings.Settings("Secret1").Value.ToString
        tmpSecret2 = appSettings.Settings("Secret2").Value.ToString

        ' AppendLine ends each share with a newline, so the combiner receives one share per line,
        ' Secret1 first.
        Dim sb As New StringBuilder()
        sb.AppendLine(tmpSecret1)
        sb.AppendLine(tmpSecret3)
        Dim secret As CombinedSecret = SecretCombiner.Combine(sb.ToString())

        Dim temp As String = secret.RecoveredTextString
        ' The recovered text is used only if it holds no control characters other than whitespace;
        ' otherwise EncryptionKey keeps whatever value it already had.
        If Not temp.Any(Function(c) Char.IsControl(c) AndAlso Not Char.IsWhiteSpace(c)) Then
            ' The recovered text is read as hex, so 64 hex characters give the 32-byte key the
            ' 256-bit cipher settings need.
            SystemSettings.EncryptionKey = ToHexBytes(temp)
        End If

        Dim sb2 As New StringBuilder()
        sb2.AppendLine(tmpSecret2)
        sb2.AppendLine(tmpSecret4)
        ' Same combine for the HMAC pair, in the order Secret2 then Secret4.
        Dim temp2 As String = SecretCombiner.Combine(sb2.ToString()).RecoveredTextString

        Dim temp2_2 As String = temp2
        If Not temp2_2.Any(Function(c) Char.IsControl(c) AndAlso Not Char.IsWhiteSpace(c)) Then
            ' HMACKey takes the hex-decoded text only under the same control-character check used
            ' for EncryptionKey.
            SystemSettings.HMACKey = ToHexBytes(temp2)
        End If

        ' Empties the builders so the share text no longer sits in them once the keys are set.
        If sb IsNot Nothing Then
            sb.Clear()
            sb = Nothing
        End If

        If sb2 IsNot Nothing Then
            sb2.Clear()
            sb2 = Nothing
        End If

        If secret IsNot Nothing Then
            secret = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Builds the same two keys from the same four sources without SecretCombiner: each key is the
    ''' hex of the two halves simply concatenated.
    ''' </summary>
    Shared Sub JoinSplitSecrets_FIPS()

        Dim tmpSecret1 = ""
        Dim tmpSecret2 = ""
        Dim tmpSecret3 = ""
        Dim tmpSecret4 = ""
        Dim SQLQuery = ""

        Using objConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            objConnection.Open()

            SQLQuery = "SELECT Secret3, Secret4 FROM [SystemSettings]"

            Using objCommand As New OleDb.OleDbCommand(SQLQuery, objConnection)
                Using objReader As OleDb.OleDbDataReader = objCommand.ExecuteReader

                    If objReader.HasRows Then
                        Do While objReader.Read()
                            tmpSecret3 = objReader.Item("Secret3").ToString
                            tmpSecret4 = objReader.Item("Secret4").ToString
                        Loop
                    End If

                End Using
            End Using
        End Using

        Dim appSettings = TryCast(WebConfigurationManager.OpenWebConfiguration("~").GetSection("appSettings"), AppSettingsSection)

        tmpSecret1 = appSettings.Settings("Secret1").Value.ToString
        tmpSecret2 = appSettings.Settings("Secret2").Value.ToString

        ' For example Secret1 "0a1b" and Secret3 "2c3d" give "0a1b2c3d" and so {&H0A, &H1B, &H2C,
        ' &H3D}; a 32-byte key needs 64 hex characters in total.
        SystemSettings.EncryptionKey = ToHexBytes(tmpSecret1 + tmpSecret3)
        SystemSettings.HMACKey = ToHexBytes(tmpSecret2 + tmpSecret4)

    End Sub

    ''' <summary>
    ''' Encrypts myString under SystemSettings.EncryptionKey and returns ciphertext followed by the
    ''' IV, which is the layout AES_Decrypt splits apart.
    ''' </summary>
    Public Shared Function AES_Encrypt(myString As String) As Byte()

        Dim EncryptedBytes As Byte() = New Byte() {}

        ' The mode chosen here must match the mode used when decrypting, since the IV length and
        ' block size differ between the branches.
        If Not SystemSettings.FIPSMode Then

            Dim aes As New RijndaelManaged
            aes.KeySize = 256
            ' A 256-bit block makes the IV 32 bytes, which is why the decrypt methods cut 32 bytes
            ' off the end in this mode.
            aes.BlockSize = 256
            aes.Key = SystemSettings.EncryptionKey
            ' A fresh random IV per call means the same text encrypts to different bytes each
            ' time.
            aes.GenerateIV()

            ' The text goes through encryptStringToBytes_AES, which writes it as UTF-8 and throws
            ' on an empty string.
            EncryptedBytes = encryptStringToBytes_AES(myString, aes.Key, aes.IV)
            EncryptedBytes = Crypto.Combine(EncryptedBytes, aes.IV)
            aes.Dispose()
            aes = Nothing

        Else

            ' ************************************
            ' Added in 1.1.6 Release
            ' ************************************
            Dim AES_FIPS As New System.Security.Cryptography.AesCryptoServiceProvider
            ' The 128-bit block gives a 16-byte IV in this branch.
            AES_FIPS.BlockSize = 128
            AES_FIPS.KeySize = 256
            AES_FIPS.Key = SystemSettings.EncryptionKey
            AES_FIPS.GenerateIV()

            AES_FIPS.Mode = CipherMode.CBC
            AES_FIPS.Padding = PaddingMode.PKCS7

            ' This branch encodes the text with Encoding.Default, and the FIPS decrypt path
            ' decodes with the same encoding.
            Dim mEncryptTextBytes = System.Text.Encoding.Default.GetBytes(myString)
            Using encryptor As ICryptoTransform = AES_FIPS.CreateEncryptor()
                ' PKCS7 pads to whole 16-byte blocks, e.g. 20 text bytes give 32 ciphertext bytes,
                ' and the IV appended next makes 48.
                Dim encbytes = encryptor.TransformFinalBlock(mEncryptTextBytes, 0, mEncryptTextBytes.Length)
                encbytes = Crypto.Combine(encbytes, AES_FIPS.IV)
                EncryptedBytes = encbytes
            End Using

            AES_FIPS.Dispose()
            AES_FIPS = Nothing
            ' ************************************

        End If

        Return EncryptedBytes

    End Function

    ''' <summary>
    ''' Same as AES_Encrypt but with a caller-supplied key. Both parameters are untyped, so myString
    ''' is passed on late-bound and the key must be a Byte array.
    ''' </summary>
    Public Shared Function AES_Encrypt_SelfDestruct(myString, EncryptionKey) As Byte()

        Dim EncryptedBytes As Byte() = New Byte() {}

        If Not SystemSettings.FIPSMode Then

            Dim aes As New RijndaelManaged
            aes.KeySize = 256
            aes.BlockSize = 256
            ' CType throws unless EncryptionKey is a Byte array, and setting Key throws for a
            ' length the cipher does not accept.
            aes.Key = CType(EncryptionKey, Byte())
            aes.GenerateIV()

            EncryptedBytes = encryptStringToBytes_AES(myString, aes.Key, aes.IV)
            EncryptedBytes = Crypto.Combine(EncryptedBytes, aes.IV)
            aes.Dispose()
            aes = Nothing

        Else

            ' ************************************
            ' Added in 1.1.6 Release
            ' ************************************
            Dim AES_FIPS As New System.Security.Cryptography.AesCryptoServiceProvider
            AES_FIPS.BlockSize = 128
            AES_FIPS.KeySize = 256
            AES_FIPS.Key = CType(EncryptionKey, Byte())
            AES_FIPS.GenerateIV()

            AES_FIPS.Mode = CipherMode.CBC
            AES_FIPS.Padding = PaddingMode.PKCS7

            Dim mEncryptTextBytes = System.Text.Encoding.Default.GetBytes(myString)
            Using encryptor As ICryptoTransform = AES_FIPS.CreateEncryptor()
                Dim encbytes = encryptor.TransformFinalBlock(mEncryptTextBytes, 0, mEncryptTextBytes.Length)
                encbytes = Crypto.Combine(encbytes, AES_FIPS.IV)
                EncryptedBytes = encbytes
            End Using

            AES_FIPS.Dispose()
            AES_FIPS = Nothing
            ' ************************************

        End If

        Return EncryptedBytes

    End Function

    ''' <summary>
    ''' Same steps and output layout as AES_Encrypt_SelfDestruct, keyed by the caller's key;
    ''' AES_Decrypt_Agent reads its output given the same key.
    ''' </summary>
    Public Shared Function AES_Encrypt_Agent(myString, EncryptionKey) As Byte()

        Dim EncryptedBytes As Byte() = New Byte() {}

        If Not SystemSettings.FIPSMode Then

            Dim aes As New RijndaelManaged
            aes.KeySize = 256
            aes.BlockSize = 256
            aes.Key = CType(EncryptionKey, Byte())
            aes.GenerateIV()

            EncryptedBytes = encryptStringToBytes_AES(myString, aes.Key, aes.IV)
            EncryptedBytes = Crypto.Combine(EncryptedBytes, aes.IV)
            aes.Dispose()
            aes = Nothing

        Else

            ' ************************************
            ' Added in 1.1.6 Release
            ' ************************************
            Dim AES_FIPS As New System.Security.Cryptography.AesCryptoServiceProvider
            AES_FIPS.BlockSize = 128
            AES_FIPS.KeySize = 256
            AES_FIPS.Key = CType(EncryptionKey, Byte())
            AES_FIPS.GenerateIV()

            AES_FIPS.Mode = CipherMode.CBC
            AES_FIPS.Padding = PaddingMode.PKCS7

            Dim mEncryptTextBytes = System.Text.Encoding.Default.GetBytes(myString)
            Using encryptor As ICryptoTransform = AES_FIPS.CreateEncryptor()
                Dim encbytes = encryptor.TransformFinalBlock(mEncryptTextBytes, 0, mEncryptTextBytes.Length)
                encbytes = Crypto.Combine(encbytes, AES_FIPS.IV)
                EncryptedBytes = encbytes
            End Using

            AES_FIPS.Dispose()
            AES_FIPS = Nothing
            ' ************************************

        End If

        Return EncryptedBytes

    End Function

    ''' <summary>
    ''' Reverses AES_Encrypt_Agent and AES_Encrypt_SelfDestruct. It splits the trailing IV from the
    ''' ciphertext and decrypts with the caller's key, returning an empty string when there is
    ''' nothing to decrypt.
    ''' </summary>
    Public Shared Function AES_Decrypt_Agent(myByte As Byte(), EncryptionKey As Object) As String

        Dim DecryptedBytes = ""

        Try

            ' Added in 6.6 release, as this function was throwing an error when the Agent is trying to 
            ' perform an Autodiscovery on a Local Administrator account between two People who both have
            ' those accounts added to their respective Personal Folders.
            If System.Text.Encoding.Default.GetString(myByte) <> "" Then

                If Not SystemSettings.FIPSMode Then

                    Dim aes As New RijndaelManaged
                    aes.KeySize = 256
                    aes.BlockSize = 256

                    ' The IV is the last 32 bytes, matching the 32-byte
                    ' IV that the non-FIPS encrypt appends after the ciphertext.
                    Dim IV(31) As Byte
                    ' For a 96-byte input the IV is bytes 64 to 95; inputs shorter than 32 bytes
                    ' make this copy throw into the Catch.
                    Array.Copy(myByte, myByte.Length - 32, IV, 0, 32)
                    Dim cipherBytes(myByte.Length - 33) As Byte
                    ' Copies bytes 0 to Length - 33, the ciphertext without its IV.
                    Array.Copy(myByte, cipherBytes, cipherBytes.Length)

                    aes.Key = CType(EncryptionKey, Byte())
                    aes.IV = IV

                    ' Wrong key or damaged data usually surfaces as a padding error when the
                    ' reader hits the end of the stream.
                    DecryptedBytes = decryptStringFromBytes_AES(cipherBytes, aes.Key, aes.IV)

                    aes.Dispose()
                    aes = Nothing
                    IV = Nothing

                Else

                    ' ************************************
                    ' Added in 1.1.6 Release
                    ' ************************************
                    Dim AES_FIPS As New System.Security.Cryptography.AesCryptoServiceProvider
                    AES_FIPS.BlockSize = 128
                    AES_FIPS.KeySize = 256
                    AES_FIPS.Key = CType(EncryptionKey, Byte())
                    AES_FIPS.Mode = CipherMode.CBC
                    AES_FIPS.Padding = PaddingMode.PKCS7

                    Dim IV(15) As Byte ' Must be 16 bytes for CBC Mode
                    ' The IV is the trailing 16 bytes that the FIPS encrypt branch appended.
                    Array.Copy(myByte, myByte.Length - 16, IV, 0, 16)
                    AES_FIPS.IV = IV

                    ' ReDim Preserve copies into a shorter array, dropping the 16 IV bytes; only
                    ' the local parameter is rebound, not the caller's array.
                    ReDim Preserve myByte(myByte.Length - 17)

                    Using decryptor As ICryptoTransform = AES_FIPS.CreateDecryptor()
                        ' TransformFinalBlock decrypts and strips the PKCS7 padding in one call.
                        Dim decbytes = decryptor.TransformFinalBlock(myByte, 0, myByte.Length)
                        DecryptedBytes = System.Text.Encoding.Default.GetString(decbytes)
                    End Using

                    AES_FIPS.Dispose()
                    AES_FIPS = Nothing
                    myByte = Nothing
                    IV = Nothing
                    ' ************************************

                End If

            End If

            ' Normal exit, with the decrypted text or an empty string when the input was empty.
            Return DecryptedBytes

        Catch ex As Exception
            ' Padding is invalid and cannot be removed. System.Security.Cryptography.CryptographicException
            If Not ex.Message.ToString.Contains("Padding is invalid") Then
                ' Report the error message
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, "An error has occurred trying to decrypt data. The error is : " & ex.Message.ToString, True)
            End If

        End Try

        ' Reached only through the Catch; a padding failure is returned silently as the empty
        ' string, while other errors have also been sent to Common.ShowHttpResponseMessage as
        ' BadRequest.
        Return DecryptedBytes

    End Function


    ''' <summary>
    ''' Reverses AES_Encrypt under SystemSettings.EncryptionKey with the same split, error handling
    ''' and empty-input rule as AES_Decrypt_Agent.
    ''' </summary>
    Public Shared Function AES_Decrypt(myByte As Byte()) As String

        Dim DecryptedBytes = ""

        Try

            ' Added in 6.6 release, as this function was throwing an error when the Agent is trying to 
            ' perform an Autodiscovery on a Local Administrator account between two People who both have
            ' those accounts added to their respective Personal Folders.
            If System.Text.Encoding.Default.GetString(myByte) <> "" Then

                If Not SystemSettings.FIPSMode Then

                    Dim aes As New RijndaelManaged
                    aes.KeySize = 256
                    aes.BlockSize = 256

                    ' Takes the trailing 32 bytes as the IV, mirroring the IV that
                    ' AES_Encrypt appends.
                    Dim IV(31) As Byte
                    Array.Copy(myByte, myByte.Length - 32, IV, 0, 32)
                    Dim cipherBytes(myByte.Length - 33) As Byte
                    ' The ciphertext is everything before the trailing 32-byte IV, Length - 32
                    ' bytes in all.
                    Array.Copy(myByte, cipherBytes, cipherBytes.Length)

                    ' Must be the same key AES_Encrypt used, so the key-building step has to
                    ' produce identical bytes between encrypt and decrypt.
                    aes.Key = SystemSettings.EncryptionKey
                    aes.IV = IV

                    DecryptedBytes = decryptStringFromBytes_AES(cipherBytes, aes.Key, aes.IV)

                    aes.Dispose()
                    aes = Nothing
                    IV = Nothing

                Else

                    ' ************************************
                    ' Added in 1.1.6 Release
                    ' ************************************
                    Dim AES_FIPS As New System.Security.Cryptography.AesCryptoServiceProvider
                    AES_FIPS.BlockSize = 128
                    AES_FIPS.KeySize = 256
                    AES_FIPS.Key = SystemSettings.EncryptionKey
                    AES_FIPS.Mode = CipherMode.CBC
                    AES_FIPS.Padding = PaddingMode.PKCS7

                    ' Take the last 16 bytes as the IV, mirroring the 16-byte IV appended by
                    ' the FIPS encrypt path.
                    Dim IV(15) As Byte ' Must be 16 bytes for CBC Mode
                    Array.Copy(myByte, myByte.Length - 16, IV, 0, 16)
                    AES_FIPS.IV = IV

                    ' Drops the trailing 16 IV bytes so only ciphertext reaches the decryptor.
                    ReDim Preserve myByte(myByte.Length - 17)

                    Using decryptor As ICryptoTransform = AES_FIPS.CreateDecryptor()
                        Dim decbytes = decryptor.TransformFinalBlock(myByte, 0, myByte.Length)
                        DecryptedBytes = System.Text.Encoding.Default.GetString(decbytes)
                    End Using

                    AES_FIPS.Dispose()
                    AES_FIPS = Nothing
                    myByte = Nothing
                    IV = Nothing
                    ' ************************************

                End If

            End If

            Return DecryptedBytes

        Catch ex As Exception
            ' Padding is invalid and cannot be removed. System.Security.Cryptography.CryptographicException
            If Not ex.Message.ToString.Contains("Padding is invalid") Then
                ' Report the error message
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, "An error has occurred trying to decrypt data. The error is : " & ex.Message.ToString, True)
            End If

        End Try

        Return DecryptedBytes

    End Function

    ''' <summary>
    ''' Encrypts text with Rijndael using a 256-bit key and block and the given Key and IV,
    ''' returning only the ciphertext. Null or empty arguments of any kind throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Shared Function encryptStringToBytes_AES(ByVal plainText As String, ByVal Key As Byte(), ByVal IV As Byte()) As Byte()
        If plainText Is Nothing OrElse plainText.Length <= 0 Then
            Throw New ArgumentNullException("plainText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If

        Dim encrypted As Byte()
        ' Create an RijndaelManaged object
        ' with the specified key and IV.

        Dim outputStream As MemoryStream = Nothing
        Dim cryptoStream As CryptoStream = Nothing
        Dim streamWriter As StreamWriter = Nothing
        Dim aesAlg As RijndaelManaged = Nothing
        Try
            aesAlg = New RijndaelManaged
            aesAlg.KeySize = 256
            aesAlg.BlockSize = 256
            aesAlg.Key = Key
            aesAlg.IV = IV

            ' Create an encryptor to perform the stream transform.
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for encryption.
            outputStream = New MemoryStream
            cryptoStream = New CryptoStream(outputStream, encryptor, CryptoStreamMode.Write)
            ' StreamWriter with no encoding argument writes UTF-8 without a byte-order mark.
            streamWriter = New StreamWriter(cryptoStream)

            ' Write all data to the stream.
            streamWriter.Write(plainText)
        Finally
            ' Clean things up.

            ' Close the streams.
            If streamWriter IsNot Nothing Then
                ' Closing the writer flushes it and closes the crypto stream, which writes the
                ' final padded block; without this the output would lack its last block.
                streamWriter.Close()
            End If

            If cryptoStream IsNot Nothing Then
                cryptoStream.Close()
            End If

            If outputStream IsNot Nothing Then
                outputStream.Close()

            End If

            ' Clear the RijndaelManaged object.
            If aesAlg IsNot Nothing Then
                ' Clear releases the algorithm and wipes its key material.
                aesAlg.Clear()
            End If

        End Try

        ' Read after the Finally so the final block is already written; MemoryStream.ToArray still
        ' works on a closed stream. Output length is a multiple of 32, e.g. 20 text bytes give 32.
        encrypted = outputStream.ToArray()

        ' Return the encrypted bytes from the memory stream.
        Return encrypted
    End Function

    ''' <summary>
    ''' Decrypts Rijndael ciphertext made by encryptStringToBytes_AES with the same Key and IV and
    ''' returns the text, throwing on empty arguments or bad padding.
    ''' </summary>
    Public Shared Function decryptStringFromBytes_AES(ByVal cipherText As Byte(), ByVal Key As Byte(), ByVal IV As Byte()) As String
        ' Check arguments.
        If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
            Throw New ArgumentNullException("cipherText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If

        ' Declare the stream used to decrypt to an in memory
        ' array of bytes and the RijndaelManaged object
        ' used to decrypt the data.
        Dim inputStream As MemoryStream = Nothing
        Dim cryptoStream As CryptoStream = Nothing
        Dim streamReader As StreamReader = Nothing
        Dim aesAlg As RijndaelManaged = Nothing

        ' Declare the string used to hold
        ' the decrypted text.
        Dim plainText As String = Nothing

        ' Create an RijndaelManaged object
        ' with the specified key and IV.
        Try
            aesAlg = New RijndaelManaged
            aesAlg.KeySize = 256
            aesAlg.BlockSize = 256
            aesAlg.Key = Key
            aesAlg.IV = IV

            ' Create a decrytor to perform the stream transform.
            Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for decryption.
            inputStream = New MemoryStream(cipherText)
            cryptoStream = New CryptoStream(inputStream, decryptor, CryptoStreamMode.Read)
            ' StreamReader defaults to UTF-8, matching the writer in encryptStringToBytes_AES.
            streamReader = New StreamReader(cryptoStream)

            ' Read the decrypted bytes from the decrypting stream
            ' and place them in a string.
            plainText = streamReader.ReadToEnd()
        Finally
            ' Clean things up.

            ' Close the streams.
            If streamReader IsNot Nothing Then
                streamReader.Close()
            End If

            If cryptoStream IsNot Nothing Then
                cryptoStream.Close()
            End If

            If inputStream IsNot Nothing Then
                inputStream.Close()
            End If

            ' Clear the RijndaelManaged object.
            If aesAlg IsNot Nothing Then
                aesAlg.Clear()
            End If

        End Try

        Return plainText

    End Function

    ''' <summary>
    ''' Reverses XOREncryption. It reads the data two hex digits at a time, XORs each value with the
    ''' key character at position (u Mod Len(CodeKey)) + 1 and appends the resulting character. An
    ''' empty key makes the Mod divide by zero.
    ''' </summary>
    Public Shared Function XORDecryption(ByVal CodeKey As String, ByVal DataIn As String) As String
        Dim tmpCodeKey As String = ""

        Dim u As Long
        Dim X As String
        Dim y As Integer
        Dim x1 As Integer

        ' Half the hex length is the number of characters encoded; the data should have an even
        ' length.
        Dim length As Long = Len(DataIn) / 2
        For u = 1 To length
            X = "&H" & Mid(DataIn, (2 * u) - 1, 2)
            ' Val parses the "&H" prefix as hexadecimal, so "23" becomes 35.
            y = Val(X)
            ' The same index formula as XOREncryption; with key "abc", characters 1 to 4 use key
            ' characters 2, 3, 1, 2, and both methods must keep this formula for round trips to
            ' work.
            x1 = Asc(Mid(CodeKey, u Mod Len(CodeKey) + 1, 1))
            tmpCodeKey = tmpCodeKey & Chr(y Xor x1)
        Next

        Return tmpCodeKey

    End Function

    ''' <summary>
    ''' XORs each character code with a key character and writes the result as two uppercase hex
    ''' digits. For example data "A" (65) with key "ab" uses 'b' (98) for u = 1, and 65 Xor 98 = 35
    ''' gives "23". XORDecryption turns "23" back into "A".
    ''' </summary>
    Public Shared Function XOREncryption(ByVal CodeKey As String, ByVal DataIn As String) As String
        Dim u As Long
        Dim z As String
        Dim x As Integer
        Dim x1 As Integer

        Dim tmpCodeKey As String = ""
        Dim length As Long = Len(DataIn)

        For u = 1 To length
            x = Asc(Mid(DataIn, u, 1))
            x1 = Asc(Mid(CodeKey, u Mod Len(CodeKey) + 1, 1))
            z = Hex(x Xor x1)
            ' Hex omits leading zeros, so single digits are padded to keep every character at
            ' exactly two digits for the decoder.
            If Len(z) = 1 Then
                z = "0" & z
            End If
            tmpCodeKey = tmpCodeKey & z
        Next

        Return tmpCodeKey
    End Function

    ''' <summary>
    ''' Encodes bytes in the Base32 alphabet, five bits per character, without '=' padding. For
    ''' example {&amp;HFF} gives "74", the first digit holding bits 7 to 3 and the second the last
    ''' three bits shifted up.
    ''' </summary>
    Friend Shared Function ToBase32String(bytes As Byte()) As String
        ' ********************************************************************************************
        ' This function is used to convert a ByteArray to a String for use with Google Authenticator
        ' ********************************************************************************************
        If (bytes Is Nothing) Then
            Return Nothing
        End If

        If (bytes.Length = 0) Then
            Return String.Empty
        End If

        ' Capacity is a size estimate only; a partial final group adds one more character.
        Dim sb As New System.Text.StringBuilder((bytes.Length * InByteSize) \ OutByteSize)
        Dim i As Integer = 0
        Dim index As Integer = 0
        Dim digit As Byte = CType(0, Byte)
        Dim bitCount As Integer = 0
        Dim currByte As Byte

        Do While (i < bytes.Length)
            ' Takes as many bits as remain in the current byte or are still needed for the current
            ' digit, whichever is fewer.
            Dim currentNumBitsToConvert As Integer = Math.Min(InByteSize - index, OutByteSize - bitCount)
            ' A Byte shift discards bits above bit 7, so stale high bits can remain; the And with
            ' &H1F before output removes them.
            digit = CType(digit << currentNumBitsToConvert, Byte)
            currByte = bytes(i)
            ' Shifts the current byte so its next unused bits land at the bottom of digit.
            digit = CType(digit Or (currByte >> (InByteSize - (index + currentNumBitsToConvert))), Byte)

            index += currentNumBitsToConvert

            If (index >= InByteSize) Then
                i += 1
                index = 0
            End If

            bitCount += currentNumBitsToConvert

            If (bitCount >= OutByteSize) Then
                ' Keeps only the five digit bits before the alphabet lookup.
                digit = CType(digit And &H1F, Byte)
                Call sb.Append(Base32Alphabet(CInt(digit)))
                bitCount = 0
            End If
        Loop

        ' Leftover bits are shifted up and zero-filled to a full digit, e.g. three bits 111 become
        ' 11100, which is 28, the character '4'.
        If (bitCount > 0) Then
            digit = CType(digit << (OutByteSize - bitCount), Byte)
            digit = CType(digit And &H1F, Byte)
            Call sb.Append(Base32Alphabet(CInt(digit)))
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Decodes unpadded Base32 in either case into floor(length * 5 / 8) bytes, dropping trailing
    ''' partial bits. For example "74" carries 10 bits and yields the single byte &amp;HFF.
    ''' </summary>
    Friend Shared Function FromBase32String(base32String As String) As Byte()
        ' ********************************************************************************************
        ' This function is used to convert a String to a ByteArray for use with Google Authenticator
        ' ********************************************************************************************
        If (base32String Is Nothing) Then
            Return Nothing
        End If

        If (base32String = String.Empty) Then
            Return New Byte(-1) {}
        End If

        Dim str As String = base32String.ToUpperInvariant()
        ' A single character carries only five bits, so it gives a zero-length array and the
        ' exception below.
        Dim bytes As Byte() = New Byte(((str.Length * OutByteSize) \ InByteSize) - 1) {}
        If (bytes.Length = 0) Then
            Throw New ArgumentException("Specified string is not valid Base32 format because it doesn't have enough data to construct a complete byte array")
        End If

        Dim i As Integer = 0
        Dim index As Integer = 0
        Dim offset As Integer = 0
        Dim digit As Integer = 0

        ' Decoding stops when the output is full, so characters beyond that are never checked; a
        ' '=' read before then throws as not in the alphabet.
        Do While (offset < bytes.Length)
            Dim nextDigit As Integer = Base32Alphabet.IndexOf(str.Chars(i))
            If (nextDigit < 0) Then
                Throw New ArgumentException(String.Format("Specified string is not valid Base32 format because character ""{0}"" does not exist in Base32 alphabet", base32String.Chars(i)))
            End If

            ' Takes as many bits as remain in the current digit or are still missing from the
            ' current byte, whichever is fewer.
            Dim nextNumBitsToConvert As Integer = Math.Min(OutByteSize - index, InByteSize - digit)
            ' The Byte shift drops bits above bit 7 while room is made for the incoming bits.
            bytes(offset) = CType(bytes(offset) << nextNumBitsToConvert, Byte)
            ' Moves the next unused bits of the digit to the bottom and merges them into the byte
            ' being built.
            bytes(offset) = CType(bytes(offset) Or CByte(nextDigit >> (OutByteSize - (index + nextNumBitsToConvert))), Byte)

            digit += nextNumBitsToConvert
            If (digit >= InByteSize) Then
                offset += 1
                digit = 0
            End If

            index += nextNumBitsToConvert
            If (index >= OutByteSize) Then
                i += 1
                index = 0
            End If
        Loop

        Return bytes
    End Function
End Class
End Namespace
