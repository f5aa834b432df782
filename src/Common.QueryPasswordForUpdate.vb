' Loads one password record for an update form, reading its list's column settings first and then
' the record itself, both from the database named by the PasswordstateConnectionString connection
' string. QueryPasswordForPasswordUpdate resolves the record's list through QueryPasswordListID
' and splits each of the ten generic field setting strings on semicolons. While copying the
' generic field columns onto a Password object, it uses elements 3 and 7 of those arrays. Dates
' are written as short dates in the culture from SystemSettings.CultureInfo, and the stored
' password is decrypted and reduced to a hash only when the caller asks for it. The settings query
' has to run before the record query, because each generic field branch reads the arrays the
' settings query fills.
Imports System.DirectoryServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.ServiceModel
Imports System.Threading.Thread
Imports System.Web.Hosting
Imports System.Web.Http.Results
Imports Newtonsoft.Json

Partial Public Class Common
    Inherits ApiController

#Region "Public API Methods"

    '   Query Methods
    Public Shared Function QueryPasswordForPasswordUpdate(ByVal PasswordID As Integer, ByVal ExcludePassword As Boolean, ByVal HashType As String) As IEnumerable(Of Password)
        ' Reused as the command text for both queries; each block restarts it with a plain
        ' assignment before appending, so no text from the settings query carries into the record
        ' query.
        Dim _SQL As String = ""

        ' Column settings are stored per list rather than per record, so the list ID has to be
        ' resolved first; it is the only value the settings query filters on.
        Dim _PasswordListID As Integer = QueryPasswordListID(PasswordID)

        Dim _lstPasswords As List(Of Password) = New List(Of Password)

        ' Genric Field Settings
        Dim _GenericField1_Settings() As String = {"", "", "", "", "", "", "", ""}

        ' Each settings array starts as eight empty strings so that indexes 3 and 7, read later,
        ' exist even when the list has no settings row; with these defaults index 3 never equals
        ' "6", so every generic field then takes the plain text branch.
        Dim _GenericField2_Settings() As String = {"", "", "", "", "", "", "", ""}

        Dim _GenericField3_Settings() As String = {"", "", "", "", "", "", "", ""}

        Dim _GenericField4_Settings() As String = {"", "", "", "", "", "", "", ""}

        Dim _GenericField5_Settings() As String = {"", "", "", "", "", "", "", ""}

        Dim _GenericField6_Settings() As String = {"", "", "", "", "", "", "", ""}

        Dim _GenericField7_Settings() As String = {"", "", "", "", "", "", "", ""}

        Dim _GenericField8_Settings() As String = {"", "", "", "", "", "", "", ""}

        Dim _GenericField9_Settings() As String = {"", "", "", "", "", "", "", ""}

        Dim _GenericField10_Settings() As String = {"", "", "", "", "", "", "", ""}

        ' The settings are read on their own connection, which this Using block closes before the
        ' record query opens a second one.
        Using _SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            _SqlConnection.Open()

            _SQL = "SELECT * "
            _SQL += "FROM [PasswordListColumnSettings] "
            _SQL += "WHERE (PasswordListID = @PasswordListID)"

            Dim _SqlCommand As SqlCommand = New SqlCommand(_SQL, _SqlConnection)

            _SqlCommand.Parameters.AddWithValue("@PasswordListID", _PasswordListID)

            Dim _SqlDataReader As SqlDataReader = _SqlCommand.ExecuteReader()

            ' With no settings row the defaults stay in place; if several rows matched, each Read
            ' would overwrite all ten arrays, so the last row returned wins.
            If _SqlDataReader.HasRows Then
                While _SqlDataReader.Read()
                    ' Splitting replaces the eight-element default with however many segments the
                    ' stored string holds, so a stored value needs at least eight
                    ' semicolon-separated parts for the later reads of index 7 to succeed; for
                    ' example "a;b;c;6;e;f;g;h" gives index 3 = "6" and index 7 = "h".
                    _GenericField1_Settings = _SqlDataReader("GenericField1_Settings").Split(New Char() {";"c})
                    _GenericField2_Settings = _SqlDataReader("GenericField2_Settings").Split(New Char() {";"c})
                    _GenericField3_Settings = _SqlDataReader("GenericField3_Settings").Split(New Char() {";"c})
                    _GenericField4_Settings = _SqlDataReader("GenericField4_Settings").Split(New Char() {";"c})
                    _GenericField5_Settings = _SqlDataReader("GenericField5_Settings").Split(New Char() {";"c})
                    _GenericField6_Settings = _SqlDataReader("GenericField6_Settings").Split(New Char() {";"c})
                    _GenericField7_Settings = _SqlDataReader("GenericField7_Settings").Split(New Char() {";"c})
                    _GenericField8_Settings = _SqlDataReader("GenericField8_Settings").Split(New Char() {";"c})
                    _GenericField9_Settings = _SqlDataReader("GenericField9_Settings").Split(New Char() {";"c})
                    _GenericField10_Settings = _SqlDataReader("GenericField10_Settings").Split(New Char() {";"c})
                End While
            End If
            ' The reader is released here, before End Using closes the connection it was reading
            ' from.
            _SqlDataReader.Dispose()
        End Using

        Using _SqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
            _SqlConnection.Open()

            ' Joining PasswordLists adds the list name column to each row, and the Deleted = 0
            ' filter makes a record flagged as deleted behave exactly like one that does not
            ' exist.
            _SQL = "SELECT Passwords.*, PasswordLists.PasswordList "
            _SQL += "FROM [Passwords] "
            _SQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            _SQL += "WHERE (Passwords.PasswordID = @PasswordID) AND (Passwords.Deleted = 0)"

            Dim _SqlCommand As SqlCommand = New SqlCommand(_SQL, _SqlConnection)

            _SqlCommand.Parameters.AddWithValue("@PasswordID", PasswordID)

            Dim _SqlDataReader As SqlDataReader = _SqlCommand.ExecuteReader()

            ' HasRows chooses between building results and reporting not found; an absent or
            ' deleted PasswordID yields no rows and takes the Else branch.
            If _SqlDataReader.HasRows Then
                While _SqlDataReader.Read()
                    ' Built from SystemSettings.CultureInfo for each row, this culture fixes the
                    ' short-date pattern used for every date below; under en-US, for example,
                    ' format "d" gives month/day/four-digit-year.
                    Dim _CultureInfo As New System.Globalization.CultureInfo(SystemSettings.CultureInfo)
                    Dim _Password As New Password
                    _Password.PasswordID = _SqlDataReader("PasswordID")
                    _Password.Title = _SqlDataReader("Title").ToString()
                    _Password.UserName = _SqlDataReader("UserName").ToString()
                    _Password.Description = _SqlDataReader("Description").ToString()

                    ' A DBNull column's ToString gives an empty string, so both null and empty
                    ' fields end up as "". The same pattern repeats for fields 2 to 10, each
                    ' reading its own settings array and passing its own field label.
                    If _SqlDataReader("GenericField1").ToString() <> "" Then
                        ' When element 3 of the settings is "6", the extracted value is turned
                        ' into a Date and re-rendered as a short date; any other value keeps the
                        ' extracted text unchanged. Both branches pass element 7 of the settings
                        ' and the field's label to ExtractGenericFieldValue.
                        If _GenericField1_Settings(3) = "6" Then
                            ' Assigning to a Date variable relies on VB's implicit conversion of
                            ' the returned value, which throws if the text cannot be read as a
                            ' date.
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField1").ToString(), "Generic Field 1", _GenericField1_Settings(7))
                            _Password.GenericField1 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField1 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField1").ToString(), "Generic Field 1", _GenericField1_Settings(7))
                        End If
                    Else
                        _Password.GenericField1 = ""
                    End If

                    If _SqlDataReader("GenericField2").ToString() <> "" Then
                        If _GenericField2_Settings(3) = "6" Then
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField2").ToString(), "Generic Field 2", _GenericField2_Settings(7))
                            _Password.GenericField2 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField2 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField2").ToString(), "Generic Field 2", _GenericField2_Settings(7))
                        End If
                    Else
                        _Password.GenericField2 = ""
                    End If

                    If _SqlDataReader("GenericField3").ToString() <> "" Then
                        If _GenericField3_Settings(3) = "6" Then
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField3").ToString(), "Generic Field 3", _GenericField3_Settings(7))
                            _Password.GenericField3 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField3 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField3").ToString(), "Generic Field 3", _GenericField3_Settings(7))
                        End If
                    Else
                        _Password.GenericField3 = ""
                    End If

                    If _SqlDataReader("GenericField4").ToString() <> "" Then
                        If _GenericField4_Settings(3) = "6" Then
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField4").ToString(), "Generic Field 4", _GenericField4_Settings(7))
                            _Password.GenericField4 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField4 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField4").ToString(), "Generic Field 4", _GenericField4_Settings(7))
                        End If
                    Else
                        _Password.GenericField4 = ""
                    End If

                    If _SqlDataReader("GenericField5").ToString() <> "" Then
                        If _GenericField5_Settings(3) = "6" Then
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField5").ToString(), "Generic Field 5", _GenericField5_Settings(7))
                            _Password.GenericField5 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField5 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField5").ToString(), "Generic Field 5", _GenericField5_Settings(7))
                        End If
                    Else
                        _Password.GenericField5 = ""
                    End If

                    If _SqlDataReader("GenericField6").ToString() <> "" Then
                        If _GenericField6_Settings(3) = "6" Then
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField6").ToString(), "Generic Field 6", _GenericField6_Settings(7))
                            _Password.GenericField6 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField6 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField6").ToString(), "Generic Field 6", _GenericField6_Settings(7))
                        End If
                    Else
                        _Password.GenericField6 = ""
                    End If

                    If _SqlDataReader("GenericField7").ToString() <> "" Then
                        If _GenericField7_Settings(3) = "6" Then
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField7").ToString(), "Generic Field 7", _GenericField7_Settings(7))
                            _Password.GenericField7 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField7 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField7").ToString(), "Generic Field 7", _GenericField7_Settings(7))
                        End If
                    Else
                        _Password.GenericField7 = ""
                    End If

                    If _SqlDataReader("GenericField8").ToString() <> "" Then
                        If _GenericField8_Settings(3) = "6" Then
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField8").ToString(), "Generic Field 8", _GenericField8_Settings(7))
                            _Password.GenericField8 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField8 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField8").ToString(), "Generic Field 8", _GenericField8_Settings(7))
                        End If
                    Else
                        _Password.GenericField8 = ""
                    End If

                    If _SqlDataReader("GenericField9").ToString() <> "" Then
                        If _GenericField9_Settings(3) = "6" Then
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField9").ToString(), "Generic Field 9", _GenericField9_Settings(7))
                            _Password.GenericField9 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField9 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField9").ToString(), "Generic Field 9", _GenericField9_Settings(7))
                        End If
                    Else
                        _Password.GenericField9 = ""
                    End If

                    If _SqlDataReader("GenericField10").ToString() <> "" Then
                        If _GenericField10_Settings(3) = "6" Then
                            Dim _ExpiryDate As Date = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField10").ToString(), "Generic Field 10", _GenericField10_Settings(7))
                            _Password.GenericField10 = _ExpiryDate.ToString("d", _CultureInfo)
                        Else
                            _Password.GenericField10 = ExtractGenericFieldValue(_SqlDataReader("PasswordID"), _SqlDataReader("GenericField10").ToString(), "Generic Field 10", _GenericField10_Settings(7))
                        End If
                    Else
                        _Password.GenericField10 = ""
                    End If

                    ' A null AccountTypeID reads as "" and becomes 0; otherwise the column's text
                    ' is assigned as is, leaving any conversion to the property's declared type.
                    If _SqlDataReader("AccountTypeID").ToString() = "" Then
                        _Password.AccountTypeID = 0
                    Else
                        _Password.AccountTypeID = (_SqlDataReader("AccountTypeID").ToString())
                    End If

                    _Password.Notes = _SqlDataReader("Notes").ToString()
                    _Password.URL = _SqlDataReader("URL").ToString()

                    ' Password is set only when ExcludePassword is False; otherwise it keeps its
                    ' default. The stored bytes go through CheckNullByte and AES_Decrypt, then
                    ' through ExtractPasswordValue. Only the ComputeHash result for the
                    ' caller's HashType is kept, so the decrypted value itself is not placed
                    ' on the Password object.
                    If ExcludePassword = False Then _Password.Password = Passwordstate.Crypto.ComputeHash(ExtractPasswordValue("Passwords", "PasswordID", _SqlDataReader("PasswordID"), "Password", Passwordstate.Crypto.AES_Decrypt(CheckNullByte(_SqlDataReader("Password")))), HashType)

                    ' ExpiryDate follows the same rule as the generic fields: null gives "", and
                    ' any other value is read as a Date and written in the culture's short-date
                    ' form.
                    If _SqlDataReader("ExpiryDate").ToString() <> "" Then
                        Dim _ExpiryDate As Date = _SqlDataReader("ExpiryDate")
                        _Password.ExpiryDate = _ExpiryDate.ToString("d", _CultureInfo)
                    Else
                        _Password.ExpiryDate = ""
                    End If

                    ' AllowExport is copied in its text form rather than as a typed value.
                    _Password.AllowExport = _SqlDataReader("AllowExport").ToString()

                    ' One Password object is added for each returned row.
                    _lstPasswords.Add(_Password)
                End While
            Else
                ' When no undeleted row matches, ShowHttpResponseMessage is called with 404 Not
                ' Found and a message naming the requested PasswordID.
                ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("PasswordID '{0}' either not found in database, or could possibly be stored in Recycle Bin.", PasswordID), True)
            End If
            ' The reader is disposed after either branch; the connection itself closes when the
            ' Using block ends.
            _SqlDataReader.Dispose()
        End Using

        ' The list holds one entry per matching undeleted row, and it is empty when nothing
        ' matched and ShowHttpResponseMessage returned control here.
        Return _lstPasswords
    End Function

#End Region

End Class
