' Reads the column display settings of one password list from SQL Server and returns them as
' PasswordListColumnSettings objects. The shared function opens its own connection and runs a
' parameterised SELECT keyed by the list ID. For every row, it splits each semicolon-delimited
' settings column into positional parts and converts them to Booleans or strings on the object.
' When the query returns no rows, one object filled with hard-coded defaults is returned instead,
' so a call that completes returns a list with at least one entry. No state is kept between calls;
' the connection and reader exist only for the duration of one call.
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices.Protocols
Imports System.Net.Mail
Imports System.Web.Http
Imports System.Data.SQLite
Imports System.Web.Mvc
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Web
Imports Moserware.SecretSplitter



Partial Public Class Common
    Inherits System.Web.Http.ApiController


#Region "Get Lists"

    ''' <summary>
    ''' Builds one settings object per matching row, or a single default object when there are none.
    ''' Any parsing failure in a row (too few segments, non-Boolean text, NULL column) throws and
    ''' aborts the whole call rather than skipping that row.
    ''' </summary>
    Public Shared Function QueryPasswordListColumnSettings(PasswordListID As Integer) As IEnumerable(Of PasswordListColumnSettings)

        ' Reused only to hold the SQL text passed to the command below.
        Dim Output As String = ""
        ' Collects the results; more than one row for the same list ID yields more than one entry,
        ' in the order the reader returns them.
        Dim settings As New List(Of PasswordListColumnSettings)()
        ' The Using block closes and disposes the connection when the method leaves it, including
        ' when an exception is thrown from the parsing code below.
        Using DBConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            DBConnection.Open()

            ' SELECT * means the settings columns are read by name below, so column order in the
            ' table does not matter, but every named column must exist or the indexer throws.
            Output = "SELECT * FROM [PasswordListColumnSettings] WHERE PasswordListID = @PasswordListID"

            Dim sqlCommand As New SqlCommand(Output, DBConnection)
            ' The list ID is sent as a parameter rather than concatenated into the SQL text, so
            ' its value cannot alter the statement.
            sqlCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)
            Dim reader As SqlDataReader = sqlCommand.ExecuteReader()

            ' HasRows decides between parsing stored settings and falling back to defaults; it is
            ' checked once, before any Read call.
            If reader.HasRows Then

                While (reader.Read())

                    ' A fresh object per row, so entries in the returned list never share state.
                    Dim pwo As New PasswordListColumnSettings()

                    ' Each settings column is one string of positional values separated by
                    ' semicolons. For example, "True;False" splits into {"True", "False"}, where
                    ' index 0 feeds the _Visible property and index 1 feeds _Required. The indexer
                    ' returns Object, so Split is late-bound; a NULL column arrives as DBNull,
                    ' which has no Split member, and the call fails.
                    Dim array As String() = reader("UserName_Settings").Split(New Char() {";"c})
                    Dim array1 As String() = reader("Description_Settings").Split(New Char() {";"c})
                    Dim array2 As String() = reader("AccountType_Settings").Split(New Char() {";"c})
                    Dim array3 As String() = reader("URL_Settings").Split(New Char() {";"c})
                    Dim array4 As String() = reader("Password_Settings").Split(New Char() {";"c})
                    Dim array5 As String() = reader("PasswordStrength_Settings").Split(New Char() {";"c})
                    Dim array6 As String() = reader("ExpiryDate_Settings").Split(New Char() {";"c})
                    Dim array7 As String() = reader("Notes_Settings").Split(New Char() {";"c})

                    ' Generic field strings carry more positions than the standard ones. Index 0
                    ' is visible, 1 is required, 2 is the label, 3 is the field type, 5 is the
                    ' password generator ID, and 7 is the encrypted flag; indexes 4 and 6 are
                    ' split out but never read here. A generic string therefore needs at least
                    ' eight segments (seven semicolons) or reading index 7 throws
                    ' IndexOutOfRangeException.
                    Dim array8 As String() = reader("GenericField1_Settings").Split(New Char() {";"c})
                    Dim array9 As String() = reader("GenericField2_Settings").Split(New Char() {";"c})
                    Dim array10 As String() = reader("GenericField3_Settings").Split(New Char() {";"c})
                    Dim array11 As String() = reader("GenericField4_Settings").Split(New Char() {";"c})
                    Dim array12 As String() = reader("GenericField5_Settings").Split(New Char() {";"c})
                    Dim array13 As String() = reader("GenericField6_Settings").Split(New Char() {";"c})
                    Dim array14 As String() = reader("GenericField7_Settings").Split(New Char() {";"c})
                    Dim array15 As String() = reader("GenericField8_Settings").Split(New Char() {";"c})
                    Dim array16 As String() = reader("GenericField9_Settings").Split(New Char() {";"c})
                    Dim array17 As String() = reader("GenericField10_Settings").Split(New Char() {";"c})

                    ' ColumnSettingsID is assigned through implicit late-bound conversion from the
                    ' reader's Object value to the property's type.
                    pwo.CustomisationID = reader("ColumnSettingsID")
                    ' CBool on a string accepts "True"/"False" in any letter case and numeric text
                    ' ("0" gives False, "1" gives True). Any other text raises
                    ' InvalidCastException. Reading index 1 on the next line needs at least one
                    ' semicolon in the stored value.
                    pwo.UserName_Visible = CBool(DirectCast(array(0), String))
                    pwo.UserName_Required = CBool(DirectCast(array(1), String))
                    pwo.Description_Visible = CBool(DirectCast(array1(0), String))
                    pwo.Description_Required = CBool(DirectCast(array1(1), String))

                    'Generic Fields
                    pwo.GenericField1_Visible = CBool(DirectCast(array8(0), String))
                    pwo.GenericField1_Required = CBool(DirectCast(array8(1), String))
                    ' Label and field type are copied as text with no validation, so an empty
                    ' segment such as the one between ";;" becomes an empty label.
                    pwo.GenericField1_Label = Convert.ToString(DirectCast(array8(2), String))
                    pwo.GenericField1_FieldType = Convert.ToString(DirectCast(array8(3), String))
                    ' Index 5 is read while index 4 is passed over. With
                    ' "True;False;PIN;2;x;7;y;True", this line gets "7" and the next line gets
                    ' True.
                    pwo.GenericField1_PasswordGeneratorID = Convert.ToString(DirectCast(array8(5), String))
                    ' Index 7 is the last position read, so it sets the minimum segment count for
                    ' every generic field string.
                    pwo.GenericField1_EncryptedField = CBool(DirectCast(array8(7), String))

                    ' Fields 2 through 10 repeat the same positional layout as field 1, each from
                    ' its own column, so a change to the layout has to be made in all ten blocks.
                    pwo.GenericField2_Visible = CBool(DirectCast(array9(0), String))
                    pwo.GenericField2_Required = CBool(DirectCast(array9(1), String))
                    pwo.GenericField2_Label = Convert.ToString(DirectCast(array9(2), String))
                    pwo.GenericField2_FieldType = Convert.ToString(DirectCast(array9(3), String))
                    pwo.GenericField2_PasswordGeneratorID = Convert.ToString(DirectCast(array9(5), String))
                    pwo.GenericField2_EncryptedField = CBool(DirectCast(array9(7), String))

                    pwo.GenericField3_Visible = CBool(DirectCast(array10(0), String))
                    pwo.GenericField3_Required = CBool(DirectCast(array10(1), String))
                    pwo.GenericField3_Label = Convert.ToString(DirectCast(array10(2), String))
                    pwo.GenericField3_FieldType = Convert.ToString(DirectCast(array10(3), String))
                    pwo.GenericField3_PasswordGeneratorID = Convert.ToString(DirectCast(array10(5), String))
                    pwo.GenericField3_EncryptedField = CBool(DirectCast(array10(7), String))

                    pwo.GenericField4_Visible = CBool(DirectCast(array11(0), String))
                    pwo.GenericField4_Required = CBool(DirectCast(array11(1), String))
                    pwo.GenericField4_Label = Convert.ToString(DirectCast(array11(2), String))
                    pwo.GenericField4_FieldType = Convert.ToString(DirectCast(array11(3), String))
                    pwo.GenericField4_PasswordGeneratorID = Convert.ToString(DirectCast(array11(5), String))
                    pwo.GenericField4_EncryptedField = CBool(DirectCast(array11(7), String))

                    pwo.GenericField5_Visible = CBool(DirectCast(array12(0), String))
                    pwo.GenericField5_Required = CBool(DirectCast(array12(1), String))
                    pwo.GenericField5_Label = Convert.ToString(DirectCast(array12(2), String))
                    pwo.GenericField5_FieldType = Convert.ToString(DirectCast(array12(3), String))
                    pwo.GenericField5_PasswordGeneratorID = Convert.ToString(DirectCast(array12(5), String))
                    pwo.GenericField5_EncryptedField = CBool(DirectCast(array12(7), String))

                    pwo.GenericField6_Visible = CBool(DirectCast(array13(0), String))
                    pwo.GenericField6_Required = CBool(DirectCast(array13(1), String))
                    pwo.GenericField6_Label = Convert.ToString(DirectCast(array13(2), String))
                    pwo.GenericField6_FieldType = Convert.ToString(DirectCast(array13(3), String))
                    pwo.GenericField6_PasswordGeneratorID = Convert.ToString(DirectCast(array13(5), String))
                    pwo.GenericField6_EncryptedField = CBool(DirectCast(array13(7), String))

                    pwo.GenericField7_Visible = CBool(DirectCast(array14(0), String))
                    pwo.GenericField7_Required = CBool(DirectCast(array14(1), String))
                    pwo.GenericField7_Label = Convert.ToString(DirectCast(array14(2), String))
                    pwo.GenericField7_FieldType = Convert.ToString(DirectCast(array14(3), String))
                    pwo.GenericField7_PasswordGeneratorID = Convert.ToString(DirectCast(array14(5), String))
                    pwo.GenericField7_EncryptedField = CBool(DirectCast(array14(7), String))

                    pwo.GenericField8_Visible = CBool(DirectCast(array15(0), String))
                    pwo.GenericField8_Required = CBool(DirectCast(array15(1), String))
                    pwo.GenericField8_Label = Convert.ToString(DirectCast(array15(2), String))
                    pwo.GenericField8_FieldType = Convert.ToString(DirectCast(array15(3), String))
                    pwo.GenericField8_PasswordGeneratorID = Convert.ToString(DirectCast(array15(5), String))
                    pwo.GenericField8_EncryptedField = CBool(DirectCast(array15(7), String))

                    pwo.GenericField9_Visible = CBool(DirectCast(array16(0), String))
                    pwo.GenericField9_Required = CBool(DirectCast(array16(1), String))
                    pwo.GenericField9_Label = Convert.ToString(DirectCast(array16(2), String))
                    pwo.GenericField9_FieldType = Convert.ToString(DirectCast(array16(3), String))
                    pwo.GenericField9_PasswordGeneratorID = Convert.ToString(DirectCast(array16(5), String))
                    pwo.GenericField9_EncryptedField = CBool(DirectCast(array16(7), String))

                    pwo.GenericField10_Visible = CBool(DirectCast(array17(0), String))
                    pwo.GenericField10_Required = CBool(DirectCast(array17(1), String))
                    pwo.GenericField10_Label = Convert.ToString(DirectCast(array17(2), String))
                    pwo.GenericField10_FieldType = Convert.ToString(DirectCast(array17(3), String))
                    pwo.GenericField10_PasswordGeneratorID = Convert.ToString(DirectCast(array17(5), String))
                    pwo.GenericField10_EncryptedField = CBool(DirectCast(array17(7), String))

                    ' The standard columns are parsed after the generic ones; since each reads its
                    ' own array, the order of these assignments has no effect on the result.
                    pwo.AccountType_Visible = CBool(DirectCast(array2(0), String))
                    pwo.AccountType_Required = CBool(DirectCast(array2(1), String))
                    pwo.URL_Visible = CBool(DirectCast(array3(0), String))
                    pwo.URL_Required = CBool(DirectCast(array3(1), String))
                    pwo.Password_Visible = CBool(DirectCast(array4(0), String))
                    pwo.Password_Required = CBool(DirectCast(array4(1), String))
                    ' Only index 0 is read for password strength, so its settings string needs
                    ' just one segment and no Required flag is set from it.
                    pwo.PasswordStrength_Visible = CBool(DirectCast(array5(0), String))
                    pwo.ExpiryDate_Visible = CBool(DirectCast(array6(0), String))
                    pwo.ExpiryDate_Required = CBool(DirectCast(array6(1), String))
                    pwo.Notes_Visible = CBool(DirectCast(array7(0), String))
                    pwo.Notes_Required = CBool(DirectCast(array7(1), String))
                    ' PasswordListID comes from the row itself here, while the default branch
                    ' copies it from the argument; both match because the query filters on it.
                    pwo.PasswordListID = reader("PasswordListID")

                    ' The object is added only after every property is parsed, so a row that fails
                    ' midway never reaches the list.
                    settings.Add(pwo)

                End While

            Else

                ' Fallback for a list with no stored column settings; exactly one default object
                ' is returned.
                Dim pwo As New PasswordListColumnSettings()

                'If the Column Customisations have not yet been set for this Password List (most likely these Password Lists will be some that have been migrated from 6.4 or prior), then return default settings for this Password List
                pwo.CustomisationID = Convert.ToInt32("0")
                ' A CustomisationID of 0 marks these defaults as not coming from a stored row.
                ' With these defaults, username, description, password, password strength, expiry
                ' date and notes are visible, and nothing is required.
                pwo.UserName_Visible = Convert.ToBoolean("True")
                pwo.UserName_Required = Convert.ToBoolean("False")
                pwo.Description_Visible = Convert.ToBoolean("True")
                pwo.Description_Required = Convert.ToBoolean("False")

                'Generic Fields
                pwo.GenericField1_Visible = Convert.ToBoolean("False")
                pwo.GenericField1_Required = Convert.ToBoolean("False")
                ' Every generic field defaults to hidden, not required and not encrypted, with an
                ' empty label and empty generator ID.
                pwo.GenericField1_Label = Convert.ToString("")
                ' The default field type string is "1" for all ten generic fields.
                pwo.GenericField1_FieldType = Convert.ToString("1")
                pwo.GenericField1_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField1_EncryptedField = Convert.ToBoolean("False")

                pwo.GenericField2_Visible = Convert.ToBoolean("False")
                pwo.GenericField2_Required = Convert.ToBoolean("False")
                pwo.GenericField2_Label = Convert.ToString("")
                pwo.GenericField2_FieldType = Convert.ToString("1")
                pwo.GenericField2_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField2_EncryptedField = Convert.ToBoolean("False")

                pwo.GenericField3_Visible = Convert.ToBoolean("False")
                pwo.GenericField3_Required = Convert.ToBoolean("False")
                pwo.GenericField3_Label = Convert.ToString("")
                pwo.GenericField3_FieldType = Convert.ToString("1")
                pwo.GenericField3_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField3_EncryptedField = Convert.ToBoolean("False")

                pwo.GenericField4_Visible = Convert.ToBoolean("False")
                pwo.GenericField4_Required = Convert.ToBoolean("False")
                pwo.GenericField4_Label = Convert.ToString("")
                pwo.GenericField4_FieldType = Convert.ToString("1")
                pwo.GenericField4_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField4_EncryptedField = Convert.ToBoolean("False")

                pwo.GenericField5_Visible = Convert.ToBoolean("False")
                pwo.GenericField5_Required = Convert.ToBoolean("False")
                pwo.GenericField5_Label = Convert.ToString("")
                pwo.GenericField5_FieldType = Convert.ToString("1")
                pwo.GenericField5_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField5_EncryptedField = Convert.ToBoolean("False")

                pwo.GenericField6_Visible = Convert.ToBoolean("False")
                pwo.GenericField6_Required = Convert.ToBoolean("False")
                pwo.GenericField6_Label = Convert.ToString("")
                pwo.GenericField6_FieldType = Convert.ToString("1")
                pwo.GenericField6_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField6_EncryptedField = Convert.ToBoolean("False")

                pwo.GenericField7_Visible = Convert.ToBoolean("False")
                pwo.GenericField7_Required = Convert.ToBoolean("False")
                pwo.GenericField7_Label = Convert.ToString("")
                pwo.GenericField7_FieldType = Convert.ToString("1")
                pwo.GenericField7_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField7_EncryptedField = Convert.ToBoolean("False")

                pwo.GenericField8_Visible = Convert.ToBoolean("False")
                pwo.GenericField8_Required = Convert.ToBoolean("False")
                pwo.GenericField8_Label = Convert.ToString("")
                pwo.GenericField8_FieldType = Convert.ToString("1")
                pwo.GenericField8_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField8_EncryptedField = Convert.ToBoolean("False")

                pwo.GenericField9_Visible = Convert.ToBoolean("False")
                pwo.GenericField9_Required = Convert.ToBoolean("False")
                pwo.GenericField9_Label = Convert.ToString("")
                pwo.GenericField9_FieldType = Convert.ToString("1")
                pwo.GenericField9_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField9_EncryptedField = Convert.ToBoolean("False")

                pwo.GenericField10_Visible = Convert.ToBoolean("False")
                pwo.GenericField10_Required = Convert.ToBoolean("False")
                pwo.GenericField10_Label = Convert.ToString("")
                pwo.GenericField10_FieldType = Convert.ToString("1")
                pwo.GenericField10_PasswordGeneratorID = Convert.ToString("")
                pwo.GenericField10_EncryptedField = Convert.ToBoolean("False")


                ' Account type and URL default to hidden, unlike the username and description
                ' columns above.
                pwo.AccountType_Visible = Convert.ToBoolean("False")
                pwo.AccountType_Required = Convert.ToBoolean("False")
                pwo.URL_Visible = Convert.ToBoolean("False")
                pwo.URL_Required = Convert.ToBoolean("False")
                ' The password column defaults to visible but not required.
                pwo.Password_Visible = Convert.ToBoolean("True")
                pwo.Password_Required = Convert.ToBoolean("False")
                pwo.PasswordStrength_Visible = Convert.ToBoolean("True")
                pwo.ExpiryDate_Visible = Convert.ToBoolean("True")
                pwo.ExpiryDate_Required = Convert.ToBoolean("False")
                pwo.Notes_Visible = Convert.ToBoolean("True")
                pwo.Notes_Required = Convert.ToBoolean("False")
                ' Taken from the argument, because there is no row to read it from.
                pwo.PasswordListID = PasswordListID

                ' The list returned in this branch always has exactly one element.
                settings.Add(pwo)

            End If

            ' The reader is disposed explicitly before the connection is disposed at End Using; it
            ' is not covered by its own Using block.
            reader.Dispose()

        End Using

        ' The list is returned after the connection is closed, so callers get fully built objects
        ' with no open database resources attached.
        Return settings

    End Function

#End Region


End Class
