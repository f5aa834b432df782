' Exposes an HTTP API for global address book contacts, with actions to search, create, update and
' delete rows of the AddressBook table. Every action first runs the same chain of gate checks:
' anonymous API switch, maintenance mode, allowed IP ranges, query-string key policy, then the
' self-destruct/address book API key. The write actions also refuse to run on a passive node.
' Contact fields are stored encrypted, so writes pass values through Crypto.AES_Encrypt, reads
' pass them through Crypto.AES_Decrypt, and any matching on names, email or company happens in
' memory after decryption. After an insert or update the row is read back through
' QueryAddressBookID and returned, while Delete finds its target row through
' QueryAddressBookByIDOrEmaiilAddress before calling the common delete routine.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports PasswordstateAPI.Passwordstate

''' <summary>
''' Web API controller whose four public actions serve GET, POST, PUT and DELETE; the two Shared
''' query functions need no controller instance and are reused by the actions to read rows back or
''' resolve a delete target.
''' </summary>
Public Class AddressBookController
    Inherits System.Web.Http.ApiController

    ' GET api/<controller>
    Public Function GetAddressBookEntries(Optional AddressBookID As String = "", Optional ByVal FirstName As String = "", Optional ByVal Surname As String = "", Optional EmailAddress As String = "", Optional Company As String = "", Optional APIKey As String = "") As IEnumerable(Of AddressBook)
        ' Returns global contacts. The SQL can narrow them by ID, and case-insensitive substring
        ' filters on first name, surname, email and company are applied after decryption. Every
        ' filter that is given must match, and the result is sorted by first name, then surname.
        Dim sql As String = ""
        Dim myAddressBookRecords As New List(Of AddressBook)

        ' Gate order for this action is anonymous API switch, maintenance mode, IP range,
        ' query-string key policy, then key presence and value; each failing check reports its own
        ' status code and message.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.ValidIPAddress = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
        End If

        ' When the policy is on, any non-empty APIKey query value is rejected even if it is
        ' correct; the key then has to arrive in the APIKey header.
        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        Dim ProvidedAPIKey As String = ""
        ' A key in the query string takes precedence over the header; the header is consulted only
        ' when the query value is empty.
        If APIKey <> "" Then
            ProvidedAPIKey = APIKey
        Else
            If Not Request.Headers.Contains("APIKey") Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Self Destruct/Address Book API Key. Please check if the API Key value has been specified, and is correct.", True)
            End If
            ' If the APIKey header is sent more than once, only its first value is compared.
            ProvidedAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
        End If

        ' The supplied key is compared as a string against the ToString() form of the configured
        ' key.
        If SystemSettings.SelfDestructAPIKey.ToString() <> ProvidedAPIKey Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Self Destruct/Address Book API Key. Please check if the API Key value is correct.", True)
        End If

        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            con.Open()
            Dim cmd As New SqlCommand

            sql = "SELECT AddressBook.* "
            sql += "FROM [AddressBook] "
            ' Only rows flagged GlobalContact = 1 are visible to this search. The ID is the only
            ' term filtered in SQL, because the name, email and company columns hold ciphertext
            ' and can only be matched after decryption below.
            sql += "WHERE (AddressBook.GlobalContact = 1) "
            If AddressBookID <> "" Then
                sql += "AND (AddressBook.AddressBookID = @AddressBookID) "
            End If

            cmd = New SqlCommand(sql, con)
            ' The parameter is added under the same condition that appended its clause, so the
            ' @AddressBookID placeholder and its value are always paired.
            If AddressBookID <> "" Then
                cmd.Parameters.AddWithValue("@AddressBookID", AddressBookID)
            End If

            Dim rdr As SqlDataReader = cmd.ExecuteReader()

            If rdr.HasRows Then
                While rdr.Read()
                    Dim DecryptedFirstName As String = ""
                    Dim DecryptedSurname As String = ""
                    Dim DecryptedEmailAddress As String = ""
                    Dim DecryptedCompany As String = ""
                    ' IsMatch starts True and any failing filter turns it False, so the four
                    ' filters combine as AND; a filter left empty never fails.
                    Dim IsMatch As Boolean = True

                    ' Lowercased copies used only for matching; the returned record is decrypted
                    ' again below so it keeps the stored letter case.
                    DecryptedFirstName = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("FirstName"))).ToLower()
                    DecryptedSurname = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Surname"))).ToLower()
                    DecryptedEmailAddress = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("EmailAddress"))).ToLower()
                    DecryptedCompany = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Company"))).ToLower()

                    ' Example: FirstName "JO" becomes "jo". A stored "John" decrypts and lowers to
                    ' "john", which contains "jo", so the row stays. "Maria" does not contain it,
                    ' so the row is skipped.
                    If FirstName.ToLower <> "" And DecryptedFirstName.Contains(FirstName.ToLower) = False Then
                        IsMatch = False
                    End If

                    If Surname.ToLower <> "" And DecryptedSurname.Contains(Surname.ToLower) = False Then
                        IsMatch = False
                    End If

                    If EmailAddress.ToLower <> "" And DecryptedEmailAddress.Contains(EmailAddress.ToLower) = False Then
                        IsMatch = False
                    End If

                    If Company.ToLower <> "" And DecryptedCompany.Contains(Company.ToLower) = False Then
                        IsMatch = False
                    End If

                    If IsMatch = True Then
                        Dim myAddressBook As New AddressBook
                        myAddressBook.AddressBookID = rdr("AddressBookID").ToString()
                        ' Decrypted again without ToLower so the caller sees the original casing;
                        ' sorting at the end also uses these values.
                        myAddressBook.FirstName = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("FirstName")))
                        myAddressBook.Surname = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Surname")))
                        myAddressBook.EmailAddress = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("EmailAddress")))
                        myAddressBook.Company = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Company")))
                        myAddressBook.BusinessPhone = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("BusinessPhone")))
                        myAddressBook.PersonalPhone = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("PersonalPhone")))
                        myAddressBook.Street = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Street")))
                        myAddressBook.City = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("City")))
                        myAddressBook.State = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("State")))
                        myAddressBook.Zipcode = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Zipcode")))
                        myAddressBook.Country = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Country")))
                        myAddressBook.Notes = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Notes")))
                        myAddressBook.PassPhrase = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("PassPhrase")))
                        ' GlobalContact is returned as the text form of the column value, not as a
                        ' Boolean.
                        myAddressBook.GlobalContact = rdr("GlobalContact").ToString()
                        myAddressBookRecords.Add(myAddressBook)
                    End If
                End While
            Else
                ' This branch covers only a query with zero SQL rows. If rows exist but none pass
                ' the in-memory filters, the loop adds nothing and an empty list is returned
                ' instead.
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, "You search for Address Book records return zero results.", False)
            End If
            ' Reader and command are released inside the Using block, before the connection itself
            ' is disposed.
            rdr.Close()
            cmd.Dispose()

        End Using

        ' Sorting uses the decrypted first name, with surname breaking ties; the list is built
        ' fully before being returned.
        Return myAddressBookRecords.OrderBy(Function(o) o.FirstName).ThenBy(Function(o) o.Surname).ToList()

    End Function

    ' POST api/<controller>
    Public Function Post(ByVal MyAddressBook As AddressBookPost, Optional APIKey As String = "") As System.Net.Http.HttpResponseMessage

        ' Creates a global contact from the posted body and returns 201 with the stored row read
        ' back from the database. FirstName and EmailAddress must be present; every other field is
        ' optional.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        ' On a passive node all further checks and the insert are skipped: the request is refused
        ' with 403 and the action returns Nothing. The same split appears in Put and Delete.
        If Common.PassiveNode = False Then

            If SystemSettings.ValidIPAddress = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
            End If

            Dim ProvidedAPIKey As String = ""
            ' Unlike GET and DELETE, the key fallback here is the APIKey property of the posted
            ' body, not a request header.
            If APIKey <> "" Then
                ProvidedAPIKey = APIKey
            Else
                If MyAddressBook.APIKey = "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Self Destruct/Address Book API Key. Please check if the API Key value has been specified, and is correct.", True)
                End If
                ProvidedAPIKey = MyAddressBook.APIKey
            End If

            If SystemSettings.SelfDestructAPIKey.ToString() <> ProvidedAPIKey Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Self Destruct/Address Book API Key. Please check if the API Key value is correct.", True)
            End If

            ' IsNothing detects only a field that is absent from the body.
            If IsNothing(MyAddressBook.FirstName) = True Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, "The FirstName field is mandatory and must have a value specified.", True)
            End If

            If IsNothing(MyAddressBook.EmailAddress) = True Then
                Common.ShowHttpResponseMessage(HttpStatusCode.BadRequest, "The EmailAddress field is mandatory and must have a value specified.", True)
            End If

            ' OleDb connection string is built by prefixing a provider clause to the same
            ' configured connection string that the SqlClient reads use. The connection is opened
            ' only inside the Try block below.
            Dim con As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' Starts at zero and is overwritten by the identity value the insert returns.
            Dim NewAddressBookID As New Integer

            ' NOCOUNT ON keeps the INSERT from emitting a row-count message, so ExecuteScalar
            ' reads the first column of SELECT @@IDENTITY, the identity value last generated in
            ' this session.
            Dim sqlInsert As String = "SET NOCOUNT ON "
            sqlInsert += "INSERT INTO [AddressBook] (FirstName, Surname, EmailAddress, Company, BusinessPhone, PersonalPhone, Street, City, State, Zipcode, Country, Notes, Passphrase, GlobalContact, UserID) "
            ' OleDb binds "?" markers by position, not by name. The AddWithValue calls below must
            ' therefore follow the exact column order listed above, fifteen values for fifteen
            ' columns.
            sqlInsert += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
            sqlInsert += "SELECT @@IDENTITY "
            sqlInsert += "SET NOCOUNT OFF"

            Dim cmd = New OleDbCommand(sqlInsert, con)

            ' FirstName and EmailAddress are always encrypted and bound, since the checks above
            ' guarantee they are present.
            cmd.Parameters.AddWithValue("FirstName", Crypto.AES_Encrypt(MyAddressBook.FirstName))

            ' Optional fields: an empty value is stored as DBNull instead of ciphertext. Because
            ' VB treats Nothing as equal to "" in this comparison, an omitted field also ends up
            ' as DBNull.
            If MyAddressBook.Surname <> "" Then
                cmd.Parameters.AddWithValue("Surname", Crypto.AES_Encrypt(MyAddressBook.Surname))
            Else
                cmd.Parameters.AddWithValue("Surname", DBNull.Value)
            End If

            cmd.Parameters.AddWithValue("EmailAddress", Crypto.AES_Encrypt(MyAddressBook.EmailAddress))

            If MyAddressBook.Company <> "" Then
                cmd.Parameters.AddWithValue("Company", Crypto.AES_Encrypt(MyAddressBook.Company))
            Else
                cmd.Parameters.AddWithValue("Company", DBNull.Value)
            End If

            If MyAddressBook.BusinessPhone <> "" Then
                cmd.Parameters.AddWithValue("BusinessPhone", Crypto.AES_Encrypt(MyAddressBook.BusinessPhone))
            Else
                cmd.Parameters.AddWithValue("BusinessPhone", DBNull.Value)
            End If

            If MyAddressBook.PersonalPhone <> "" Then
                cmd.Parameters.AddWithValue("PersonalPhone", Crypto.AES_Encrypt(MyAddressBook.PersonalPhone))
            Else
                cmd.Parameters.AddWithValue("PersonalPhone", DBNull.Value)
            End If

            If MyAddressBook.Street <> "" Then
                cmd.Parameters.AddWithValue("Street", Crypto.AES_Encrypt(MyAddressBook.Street))
            Else
                cmd.Parameters.AddWithValue("Street", DBNull.Value)
            End If

            If MyAddressBook.City <> "" Then
                cmd.Parameters.AddWithValue("City", Crypto.AES_Encrypt(MyAddressBook.City))
            Else
                cmd.Parameters.AddWithValue("City", DBNull.Value)
            End If

            If MyAddressBook.State <> "" Then
                cmd.Parameters.AddWithValue("State", Crypto.AES_Encrypt(MyAddressBook.State))
            Else
                cmd.Parameters.AddWithValue("State", DBNull.Value)
            End If

            If MyAddressBook.Zipcode <> "" Then
                cmd.Parameters.AddWithValue("Zipcode", Crypto.AES_Encrypt(MyAddressBook.Zipcode))
            Else
                cmd.Parameters.AddWithValue("Zipcode", DBNull.Value)
            End If

            If MyAddressBook.Country <> "" Then
                cmd.Parameters.AddWithValue("Country", Crypto.AES_Encrypt(MyAddressBook.Country))
            Else
                cmd.Parameters.AddWithValue("Country", DBNull.Value)
            End If

            If MyAddressBook.Notes <> "" Then
                cmd.Parameters.AddWithValue("Notes", Crypto.AES_Encrypt(MyAddressBook.Notes))
            Else
                cmd.Parameters.AddWithValue("Notes", DBNull.Value)
            End If

            If MyAddressBook.Passphrase <> "" Then
                cmd.Parameters.AddWithValue("Passphrase", Crypto.AES_Encrypt(MyAddressBook.Passphrase))
            Else
                cmd.Parameters.AddWithValue("Passphrase", DBNull.Value)
            End If

            ' GlobalContact = True is what makes the new row visible to the GET, PUT and DELETE
            ' filters; UserID is bound as an empty string.
            cmd.Parameters.AddWithValue("GlobalContact", True)
            cmd.Parameters.AddWithValue("UserID", "")

            ' Want to get back the recently inserted identity value
            Try
                con.Open()
                ' @@IDENTITY arrives as a numeric value; CLng converts it and the assignment
                ' narrows it to Integer, so an identity above 2,147,483,647 would raise an
                ' overflow here.
                NewAddressBookID = CLng(cmd.ExecuteScalar())
            Finally
                ' Finally closes and disposes the connection and command even when ExecuteScalar
                ' throws; the exception still propagates to the caller.
                con.Close()
                cmd.Dispose()
                con.Dispose()
            End Try

            ' And want to query the recently inserted Address Book entry from the database and return back to the caller for verification purposes
            Dim mySavedAddressBookEntry As New List(Of AddressBook)
            ' Reads the new row back by its identity; the response uses the first and only element
            ' of the returned list.
            mySavedAddressBookEntry = QueryAddressBookID(NewAddressBookID)

            ' Returning the recently added new Address Book ID as a HTTP Response Message to the caller
            Return Request.CreateResponse(HttpStatusCode.Created, mySavedAddressBookEntry(0))

        Else
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Updates or additions to data are not allowed on the High Availability instance of Passwordstate.", True)
            Return Nothing
        End If
    End Function

    ' PUT api/<controller>/5'
    Public Function Put(ByVal MyAddressBook As AddressBookPut, Optional APIKey As String = "") As System.Net.Http.HttpResponseMessage

        ' Partially updates one global contact and returns 201 with the row read back. Only
        ' non-empty fields change; empty or omitted fields keep their stored value, so this action
        ' cannot clear a field.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        If Common.PassiveNode = False Then

            If SystemSettings.ValidIPAddress = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
            End If

            Dim ProvidedAPIKey As String = ""
            ' As in Post, a missing query-string key falls back to the APIKey property of the
            ' request body.
            If APIKey <> "" Then
                ProvidedAPIKey = APIKey
            Else
                If MyAddressBook.APIKey = "" Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Self Destruct/Address Book API Key. Please check if the API Key value has been specified, and is correct.", True)
                End If
                ProvidedAPIKey = MyAddressBook.APIKey
            End If

            If SystemSettings.SelfDestructAPIKey.ToString() <> ProvidedAPIKey Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Self Destruct/Address Book API Key. Please check if the API Key value is correct.", True)
            End If

            If SystemSettings.SelfDestructAPIKey.ToString() <> ProvidedAPIKey Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Self Destruct/Address Book API Key. Please check if the API Key value is correct.", True)
            End If

            Dim sql As String = ""
            Dim FieldSpecified As Boolean = False
            Using con As New OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

                ' SET clause is assembled from the non-empty fields only, each contributing "Name
                ' = ?, " in a fixed order.
                sql = "UPDATE [AddressBook] SET "
                If MyAddressBook.FirstName <> "" Then
                    sql += "FirstName = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.Surname <> "" Then
                    sql += "Surname = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.EmailAddress <> "" Then
                    sql += "EmailAddress = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.Company <> "" Then
                    sql += "Company = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.BusinessPhone <> "" Then
                    sql += "BusinessPhone = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.PersonalPhone <> "" Then
                    sql += "PersonalPhone = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.Street <> "" Then
                    sql += "Street = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.City <> "" Then
                    sql += "City = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.State <> "" Then
                    sql += "State = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.Zipcode <> "" Then
                    sql += "Zipcode = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.Country <> "" Then
                    sql += "Country = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.Notes <> "" Then
                    sql += "Notes = ?, "
                    FieldSpecified = True
                End If

                If MyAddressBook.Passphrase <> "" Then
                    sql += "Passphrase = ?, "
                    FieldSpecified = True
                End If

                ' Drops the trailing ", " left by the last appended field. Example: with only City
                ' and Notes given, the text becomes "UPDATE [AddressBook] SET City = ?, Notes = ?"
                ' before the WHERE clause is added.
                sql = sql.Substring(0, sql.Length - 2)
                sql += " WHERE (AddressBookID = ?) AND (GlobalContact = 1)"

                ' Rejects a request in which no field carried a value.
                If FieldSpecified = False Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "You must specify at least one field when updating an Address Book record", True)
                End If

                Dim cmd = New OleDbCommand(sql, con)

                ' Parameters are added under the same conditions and in the same order as the SET
                ' fragments above. OleDb binds them by position, so reordering one list without
                ' the other would write values into the wrong columns.
                If MyAddressBook.FirstName <> "" Then
                    cmd.Parameters.AddWithValue("FirstName", Crypto.AES_Encrypt(MyAddressBook.FirstName))
                End If

                If MyAddressBook.Surname <> "" Then
                    cmd.Parameters.AddWithValue("Surname", Crypto.AES_Encrypt(MyAddressBook.Surname))
                End If

                If MyAddressBook.EmailAddress <> "" Then
                    cmd.Parameters.AddWithValue("EmailAddress", Crypto.AES_Encrypt(MyAddressBook.EmailAddress))
                End If

                If MyAddressBook.Company <> "" Then
                    cmd.Parameters.AddWithValue("Company", Crypto.AES_Encrypt(MyAddressBook.Company))
                End If

                If MyAddressBook.BusinessPhone <> "" Then
                    cmd.Parameters.AddWithValue("BusinessPhone", Crypto.AES_Encrypt(MyAddressBook.BusinessPhone))
                End If

                If MyAddressBook.PersonalPhone <> "" Then
                    cmd.Parameters.AddWithValue("PersonalPhone", Crypto.AES_Encrypt(MyAddressBook.PersonalPhone))
                End If

                If MyAddressBook.Street <> "" Then
                    cmd.Parameters.AddWithValue("Street", Crypto.AES_Encrypt(MyAddressBook.Street))
                End If

                If MyAddressBook.City <> "" Then
                    cmd.Parameters.AddWithValue("City", Crypto.AES_Encrypt(MyAddressBook.City))
                End If

                If MyAddressBook.State <> "" Then
                    cmd.Parameters.AddWithValue("State", Crypto.AES_Encrypt(MyAddressBook.State))
                End If

                If MyAddressBook.Zipcode <> "" Then
                    cmd.Parameters.AddWithValue("Zipcode", Crypto.AES_Encrypt(MyAddressBook.Zipcode))
                End If

                If MyAddressBook.Country <> "" Then
                    cmd.Parameters.AddWithValue("Country", Crypto.AES_Encrypt(MyAddressBook.Country))
                End If

                If MyAddressBook.Notes <> "" Then
                    cmd.Parameters.AddWithValue("Notes", Crypto.AES_Encrypt(MyAddressBook.Notes))
                End If

                If MyAddressBook.Passphrase <> "" Then
                    cmd.Parameters.AddWithValue("Passphrase", Crypto.AES_Encrypt(MyAddressBook.Passphrase))
                End If

                ' ID is bound last because its "?" is the last marker in the statement, inside the
                ' WHERE clause.
                cmd.Parameters.AddWithValue("AddressBookID", MyAddressBook.AddressBookID)

                con.Open()
                ' Zero rows updated means either no row has this ID or the row is not a global
                ' contact, since the WHERE clause requires both.
                Dim RowsUpdated As Integer = cmd.ExecuteNonQuery()
                con.Close()

                If RowsUpdated = 0 Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("AddressBookID '{0}' Not Found in the Database.", MyAddressBook.AddressBookID), True)
                End If

            End Using

            ' And want to query the recently updated Address Book entry from the database and return back to the caller for verification purposes
            Dim mySavedAddressBookEntry As New List(Of AddressBook)
            ' CInt converts the string ID for the read-back; a value that is not an integer raises
            ' a conversion error here. QueryAddressBookID does not filter on GlobalContact, but
            ' the update above already required it.
            mySavedAddressBookEntry = QueryAddressBookID(CInt(MyAddressBook.AddressBookID))

            ' Returning the recently updated Address Book entry as a HTTP Response Message to the caller
            Return Request.CreateResponse(HttpStatusCode.Created, mySavedAddressBookEntry(0))

        Else
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Updates or additions to data are not allowed on the High Availability instance of Passwordstate.", True)
            Return Nothing
        End If

    End Function

    ' DELETE api/<controller>/5'
    Public Function Delete(Optional AddressBookID As String = "", Optional EmailAddress As String = "", Optional APIKey As String = "") As System.Net.Http.HttpResponseMessage

        ' Deletes one global contact chosen by ID or by email address and answers 204 with no
        ' body. The key may come from the query string or from the APIKey header, never from a
        ' body.
        If SystemSettings.AnonAPIAllowed = False Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Making calls to the Anonymous API is not allowed. Please refer to your Passwordstate Security Administrators for more information.", True)
        End If

        Common.CheckMaintenanceMode()

        If SystemSettings.PreventAPIKeyQS = True And APIKey <> "" Then
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "API Keys are not allowed to be used in QueryStrings. Please include in the Header Request instead.", True)
        End If

        If Common.PassiveNode = False Then

            If SystemSettings.ValidIPAddress = False Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "IP Address was not authorized to access the API (Allowed IP Ranges feature).", True)
            End If

            Dim ProvidedAPIKey As String = ""
            If APIKey <> "" Then
                ProvidedAPIKey = APIKey
            Else
                If Not Request.Headers.Contains("APIKey") Then
                    Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Self Destruct/Address Book API Key. Please check if the API Key value has been specified, and is correct.", True)
                End If
                ProvidedAPIKey = Request.Headers.GetValues("APIKey").FirstOrDefault()
            End If

            If SystemSettings.SelfDestructAPIKey.ToString() <> ProvidedAPIKey Then
                Common.ShowHttpResponseMessage(HttpStatusCode.Unauthorized, "An error has occurred trying to validate the Self Destruct/Address Book API Key. Please check if the API Key value is correct.", True)
            End If

            ' Now we validate that an Address Book ID or email address has been entered
            If AddressBookID = "" And EmailAddress = "" Then
                ' At least one of the two selectors must be non-empty before the lookup runs.
                Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "You must specify either the AddressBookID or EmailAddress field value when deleting an enntry from the Address Book.", True)
            End If

            ' Lookup returns the ID of the target row, or an empty string when no global contact
            ' matches the given ID and/or email.
            Dim myAddressableBookID As String = QueryAddressBookByIDOrEmaiilAddress(AddressBookID, EmailAddress)
            If myAddressableBookID <> "" Then
                ' Delete is handed the table name, its key column and the resolved ID.
                Common.CommonDeleteRoutine("AddressBook", "AddressBookID", myAddressableBookID)
            Else
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, "Address Book entry not found in database.", False)
            End If

            ' 204 carries no content.
            Return New HttpResponseMessage(HttpStatusCode.NoContent)

        Else
            Common.ShowHttpResponseMessage(HttpStatusCode.Forbidden, "Updates or additions to data are not allowed on the High Availability instance of Passwordstate.", True)
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Loads the row with the given ID, with no GlobalContact filter, and decrypts every encrypted
    ''' column into an AddressBook. The result is a list because it reads through a loop; callers
    ''' take element 0.
    ''' </summary>
    Public Shared Function QueryAddressBookID(ByVal id As Integer) As IEnumerable(Of AddressBook)

        Dim sql As String = ""
        Dim myAddressBookID As New List(Of AddressBook)

        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            con.Open()

            sql = "SELECT * "
            sql += "FROM [AddressBook] "
            sql += "WHERE (AddressBookID = @AddressBookID)"
            Dim cmd As New SqlCommand(sql, con)

            cmd.Parameters.AddWithValue("@AddressBookID", id)
            Dim rdr As SqlDataReader = cmd.ExecuteReader()

            If rdr.HasRows Then
                While rdr.Read()

                    Dim myAddressBook As New AddressBook
                    myAddressBook.AddressBookID = rdr("AddressBookID").ToString()
                    myAddressBook.FirstName = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("FirstName")))
                    myAddressBook.Surname = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Surname")))
                    myAddressBook.EmailAddress = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("EmailAddress")))
                    myAddressBook.Company = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Company")))
                    myAddressBook.BusinessPhone = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("BusinessPhone")))
                    myAddressBook.PersonalPhone = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("PersonalPhone")))
                    myAddressBook.Street = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Street")))
                    myAddressBook.City = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("City")))
                    myAddressBook.State = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("State")))
                    myAddressBook.Zipcode = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Zipcode")))
                    myAddressBook.Country = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Country")))
                    myAddressBook.Notes = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("Notes")))
                    myAddressBook.PassPhrase = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("PassPhrase")))
                    myAddressBook.GlobalContact = rdr("GlobalContact").ToString()
                    myAddressBookID.Add(myAddressBook)

                End While
            Else
                ' Reached when no row has this ID; the message echoes the requested ID.
                Common.ShowHttpResponseMessage(HttpStatusCode.NotFound, String.Format("AddressBookID '{0}' Not Found in the Database.", id), True)
            End If
            ' Reader is disposed before the Using block closes the connection.
            rdr.Dispose()

        End Using

        Return myAddressBookID

    End Function

    ''' <summary>
    ''' Resolves a delete target to an AddressBookID string. An ID narrows the SQL to that global
    ''' contact; an email alone scans all global contacts and compares decrypted addresses. An empty
    ''' string is returned when nothing matches.
    ''' </summary>
    Public Shared Function QueryAddressBookByIDOrEmaiilAddress(Optional AddressBookID As String = "", Optional ByVal EmailAddress As String = "") As String
        Dim sql As String = ""
        Dim myAddressBookID As String = ""

        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            con.Open()
            sql = "SELECT AddressBookID, EmailAddress "
            sql += "FROM [AddressBook] "
            ' When an ID is given the email is not used in SQL; it can still narrow the result in
            ' the loop below.
            If AddressBookID <> "" Then
                sql += "WHERE (AddressBookID = @AddressBookID) AND (GlobalContact = 1)"
            ElseIf EmailAddress <> "" Then
                sql += "WHERE (GlobalContact = 1)"
            End If

            Dim cmd As New SqlCommand(sql, con)

            If AddressBookID <> "" Then
                cmd.Parameters.AddWithValue("@AddressBookID", AddressBookID)
            End If

            Dim rdr As SqlDataReader = cmd.ExecuteReader()

            If rdr.HasRows Then
                While rdr.Read()

                    If EmailAddress <> "" Then
                        If EmailAddress.ToLower() = Crypto.AES_Decrypt(Common.CheckNullByte(rdr("EmailAddress"))).ToString().ToLower() Then
                            ' The loop keeps reading after a match, so if several global contacts
                            ' share the address, the last matching row read is the one chosen.
                            myAddressBookID = rdr("AddressBookID").ToString()
                        End If
                    Else
                        ' With no email given, every row returned by the ID query is accepted,
                        ' which is at most the row with that ID.
                        myAddressBookID = rdr("AddressBookID").ToString()
                    End If

                End While
            End If

            rdr.Dispose()

        End Using

        ' An empty result is what Delete treats as "not found".
        Return myAddressBookID

    End Function

End Class
