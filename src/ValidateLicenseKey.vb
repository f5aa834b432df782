' Checks the stored license rows of type "Password Reset Portal" by recomputing each registration
' key from the row's own fields and comparing it with the stored key. bc runs the check and
' returns a numeric status, and FormatHexRegistrationKey produces the dash-grouped hex key. The
' bytes behind that key come from an HMAC-SHA512 when FIPSMode is on, or from a 256-bit-block
' Rijndael encryption otherwise. Both byte sources use fixed key material, so the same row fields
' always give the same key.
Imports System.Web
Imports System.Configuration
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.DirectoryServices
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Security.Principal

Imports PasswordstateAPI.Passwordstate.Crypto

Public Class ValidateLicenseKey


    ''' <summary>
    ''' Returns 0 when no license row exists, 1 when valid, 2 on a key mismatch, 3 when support has
    ''' expired and 4 when the key is missing. The status is not reset between rows, and the key and
    ''' date checks run only while it is still 0. After the first row decides the status, later rows
    ''' can change it only through the empty-key check, to 4.
    ''' </summary>
    Public Shared Function bc() As Integer

        Dim strLicenseNoExceeded As String = "0"
        ' The string "0" becomes the Integer 0 by implicit conversion; 0 means no row has been
        ' judged yet.
        Dim lReturnCode As Integer = strLicenseNoExceeded

        Using sqlConnection1 As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            sqlConnection1.Open()

            Dim strSQL As String
            strSQL = "SELECT * FROM [Licenses] "
            strSQL += "WHERE LicenseType = 'Password Reset Portal' "
            Dim sCommand1 As New OleDbCommand(strSQL, sqlConnection1)

            Dim dr1 As OleDbDataReader
            dr1 = sCommand1.ExecuteReader()
            If dr1.HasRows Then
                While dr1.Read()
                    'RegistrationKey type doesn't exist
                    If dr1("RegistrationKey").ToString = "" Then
                        lReturnCode = 4 'strLicenseIsInvalid
                    End If

                    'Validate RegistrationKey
                    If (lReturnCode = 0) Then
                        ' The expected key is built from LicenseType, RegistrationName, NoLicenses
                        ' and SupportExpires joined by "¿". Changing any of these in the table
                        ' without issuing a new key therefore yields status 2.
                        If (FormatHexRegistrationKey(dr1("LicenseType") & "¿" & dr1("RegistrationName") & "¿" & dr1("NoLicenses") & "¿" & dr1("SupportExpires")) <> dr1("RegistrationKey")) Then
                            lReturnCode = 2  'strLicenseIsInValid"
                        End If
                    End If

                    If lReturnCode = 0 Then
                        ' DateDiff counts days from today to SupportExpires. An expiry of today
                        ' gives 0 and still counts as valid, while yesterday gives -1 and returns
                        ' 3.
                        If DateDiff("d", System.DateTime.Now.Date, dr1("SupportExpires")) < 0 Then
                            lReturnCode = 3
                        Else
                            lReturnCode = 1 ' Valid
                        End If
                    End If
                End While
            End If
            dr1.Dispose()
            sCommand1.Dispose()
        End Using

        Return lReturnCode

    End Function

    ''' <summary>
    ''' Formats the key bytes as uppercase hex, split into dash-separated groups of four counted
    ''' from the right.
    ''' </summary>
    Public Shared Function FormatHexRegistrationKey(ByVal strRegistrationDetails As String) As String

        Dim retval As String

        Dim ba As Byte()
        If SystemSettings.FIPSMode Then
            ba = GenerateHMACHash_RekKey(strRegistrationDetails)
        Else
            ba = EncryptRegKey(strRegistrationDetails)
        End If

        Dim hex As StringBuilder = New StringBuilder(ba.Length * 2)
        For Each b As Byte In ba
            hex.AppendFormat("{0:x2}", b)
        Next
        Dim currentString As String = hex.ToString().ToUpper()

        Dim i As Integer
        ' Worked example: "ABCDEF" (3 bytes) gets a dash at 6 and then at 2, giving "AB-CDEF-",
        ' and the trim below removes the final dash to leave "AB-CDEF". A 64-byte HMAC gives 128
        ' hex digits and so 32 groups.
        For i = currentString.Length To 1 Step -4
            currentString = currentString.Insert(i, "-")
        Next

        currentString = Left(currentString, currentString.Length - 1)

        retval = currentString

        Return retval

    End Function

    ''' <summary>
    ''' The message is turned into bytes with the system default ANSI code page, so the bytes for
    ''' "¿" depend on that code page. The call goes to the Crypto module's ComputeHmacsha512, not
    ''' the one in this class.
    ''' </summary>
    Public Shared Function GenerateHMACHash_RekKey(Message As String) As Byte()

        Dim mykey As Byte() = Encoding.ASCII.GetBytes("KEY_PLACEHOLDER_0123456789ABCDEF")
        Return Passwordstate.Crypto.ComputeHmacsha512(Encoding.Default.GetBytes(Message), mykey)

    End Function

    ''' <summary>
    ''' Returns the 64-byte HMAC-SHA512 of the input under the given key; the Using disposes the
    ''' hasher after the hash is taken.
    ''' </summary>
    Public Shared Function ComputeHmacsha512(toBeHashed() As Byte, key As Byte()) As Byte()
        Using hash = New HMACSHA512(key)
            Return hash.ComputeHash(toBeHashed)
        End Using
    End Function

    ''' <summary>
    ''' Encrypts the registration text with a fixed 32-byte key and IV through the Crypto module's
    ''' encryptStringToBytes_AES. The RijndaelManaged object here only holds that key and IV with
    ''' 256-bit sizes. On any error it logs, stores the message and stack trace in the session, and
    ''' returns an empty array.
    ''' </summary>
    Public Shared Function EncryptRegKey(ByVal myString As String) As Byte()

        Dim myEmptyArray As Byte() = {}
        Dim myReturn As Byte() = myEmptyArray
        Dim myIV As Byte()
        Dim myKey As Byte()
        Try
            myIV = Encoding.ASCII.GetBytes("IV_PLACEHOLDER__0123456789ABCDEF")
            myKey = Encoding.ASCII.GetBytes("KEY_PLACEHOLDER_0123456789ABCDEF")

            Dim myAes As New RijndaelManaged
            myAes.KeySize = 256
            myAes.BlockSize = 256

            myAes.Key = myKey
            myAes.IV = myIV

            Dim encrypted As Byte()
            encrypted = Passwordstate.Crypto.encryptStringToBytes_AES(myString, myAes.Key, myAes.IV)

            myReturn = encrypted

        Catch ex As Exception

            System.Web.HttpContext.Current.Session("ErrorCode") = ex.Message.ToString
            System.Web.HttpContext.Current.Session("stacktrace") = ex.StackTrace.ToString
            Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message.ToString & ", StackTrace = " & ex.StackTrace.ToString, "Error")

        End Try

        Return myReturn

    End Function

    ''' <summary>
    ''' Encrypts the text as UTF-8 with Rijndael using a 256-bit block and the class defaults of CBC
    ''' mode and PKCS7 padding. A Nothing or empty argument throws ArgumentNullException.
    ''' </summary>
    Public Shared Function encryptStringToBytes_AES(ByVal plainText As String, ByVal Key() As Byte, ByVal IV() As Byte) As Byte()
        ' Check arguments.
        If plainText Is Nothing OrElse plainText.Length <= 0 Then
            Throw New ArgumentNullException("plainText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If
        ' Create an RijndaelManaged object 
        ' with the specified key and IV. 
        Dim streamWriter As StreamWriter = Nothing
        Dim cryptoStream As CryptoStream = Nothing
        Dim ms As MemoryStream = Nothing
        Dim rijAlg As RijndaelManaged = Nothing
        Try
            rijAlg = New RijndaelManaged
            ' A BlockSize of 256 means 32-byte blocks, so the IV must be 32 bytes. The output is
            ' the padded text: 10 UTF-8 bytes give 32 bytes, and exactly 32 give 64.
            rijAlg.KeySize = 256
            rijAlg.BlockSize = 256
            rijAlg.Key = Key
            rijAlg.IV = IV

            ' Create an encryptor to perform the stream transform.
            Dim encryptor As ICryptoTransform = rijAlg.CreateEncryptor(rijAlg.Key, rijAlg.IV)

            ' Create the streams used for encryption.
            ms = New MemoryStream()
            cryptoStream = New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
            streamWriter = New StreamWriter(cryptoStream)

            'Write all data to the stream.
            streamWriter.Write(plainText)
        Finally
            ' Clean things up.

            ' Close the streams.
            If streamWriter IsNot Nothing Then
                ' Closing the writer first flushes it into the CryptoStream and closes that too,
                ' which writes the final padded block. The ToArray call below depends on this, and
                ' MemoryStream.ToArray still works after the stream is closed.
                streamWriter.Close()
            End If
            If cryptoStream IsNot Nothing Then
                cryptoStream.Close()
            End If
            If ms IsNot Nothing Then
                ms.Close()
            End If

            ' Clear the RijndaelManaged object.
            If rijAlg IsNot Nothing Then
                rijAlg.Clear()
            End If
        End Try

        ' Return the encrypted bytes from the memory stream.
        Return ms.ToArray()

    End Function

End Class
