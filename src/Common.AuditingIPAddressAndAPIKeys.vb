' Shared helpers on the Common API controller that write audit rows, work out the caller's IP
' address, validate API keys and turn code page identifiers into display names. Both audit writers
' call GetIPAddress. It uses the request's remote address, and switches to the first
' X-Forwarded-For entry only when IpAddressXForwarded finds that remote address in the configured
' XForwardedAddresses list. The key checks read encrypted keys from the database, turn the column
' values into byte arrays with CheckNullByte, and decrypt them with
' Passwordstate.Crypto.AES_Decrypt; they return 1 for authorised and 0 for unauthorised.
' ValidateAPIKey also writes the shared SystemSettings.SystemWideAPIKeyInUse flag, and the IP
' helpers read HttpContext.Current, so they must run inside a web request.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Http

Partial Public Class Common
    Inherits ApiController


#Region "AddAuditing / AddAuditingForAgent / AddHostAuditing"

    ''' <summary>
    ''' Writes one row to the Auditing table, including the SiteID column, with the caller's IP
    ''' address and the current date and time. Exceptions from opening the connection or running the
    ''' insert are not caught here, so they reach the caller after the Finally block has disposed
    ''' the command and connection.
    ''' </summary>
    Public Shared Sub AddAuditingForAgent(ByVal strActivity As String, ByVal strDescription As String, ByVal intPasswordListID As Integer, ByVal intPasswordID As Integer, ByVal Platform As Integer, ByVal HostID As String, ByVal UserID As String, ByVal FirstName As String, ByVal Surname As String, ByVal SiteID As String)

        Dim objAuditDate As System.Object = GetCurrentDateTime()

        Dim intPasswordListIDObj As System.Object = Nothing

        Dim intPasswordIDObj As System.Object = Nothing

        Dim strIPAddress As String = GetIPAddress()

        Dim strSQL As String

        ' The connection is only created here; it is opened inside the Try block below so that the
        ' Finally block can always dispose it.
        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

        Dim cmd1 As SqlCommand

        ' The column list and the VALUES placeholders must stay in the same order, and each
        ' placeholder needs a matching AddWithValue call below, or SQL Server rejects the insert.
        strSQL = "INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform, HostID, SiteID) "
        strSQL += "VALUES (@AuditDate, @UserID, @FirstName, @Surname, @Activity, @Description, @IPAddress, @PasswordListID, @PasswordID, @Platform, @HostID, @SiteID) "

        cmd1 = New SqlCommand(strSQL, sqlConnection1)
        cmd1.Parameters.AddWithValue("AuditDate", objAuditDate)
        cmd1.Parameters.AddWithValue("UserID", UserID)
        cmd1.Parameters.AddWithValue("FirstName", FirstName)
        cmd1.Parameters.AddWithValue("Surname", Surname)
        ' Activity is cut to its first 50 characters and Description to its first 1000, so longer
        ' text is shortened rather than sent whole in the insert.
        cmd1.Parameters.AddWithValue("Activity", Left(strActivity, 50))
        cmd1.Parameters.AddWithValue("Description", Left(strDescription, 1000))
        cmd1.Parameters.AddWithValue("IPAddress", strIPAddress)

        ' A zero password list ID or password ID is stored as NULL rather than 0. For example,
        ' intPasswordListID = 0 with intPasswordID = 42 inserts NULL and 42.
        If intPasswordListID <> 0 Then
            intPasswordListIDObj = intPasswordListID
        Else
            intPasswordListIDObj = DBNull.Value
        End If

        If intPasswordID <> 0 Then
            intPasswordIDObj = intPasswordID
        Else
            intPasswordIDObj = DBNull.Value
        End If

        cmd1.Parameters.AddWithValue("PasswordListID", intPasswordListIDObj)
        cmd1.Parameters.AddWithValue("PasswordID", intPasswordIDObj)

        cmd1.Parameters.AddWithValue("Platform", Platform)

        ' Both an empty string and "0" mean no host, and either one stores NULL in HostID; any
        ' other value is inserted as given.
        If HostID = "" Or HostID = "0" Then
            cmd1.Parameters.AddWithValue("HostID", DBNull.Value)
        Else
            cmd1.Parameters.AddWithValue("HostID", HostID)
        End If

        cmd1.Parameters.AddWithValue("SiteID", SiteID)

        ' Close runs only when the insert succeeds; the Dispose calls in Finally release the
        ' connection on both the success path and the failure path.
        Try
            sqlConnection1.Open()
            cmd1.ExecuteNonQuery()
            sqlConnection1.Close()
        Finally
            cmd1.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Host variant of the audit insert: it has no SiteID column, and its HostID argument comes
    ''' before Platform, the reverse of AddAuditingForAgent's order. Callers that switch between the
    ''' two must reorder those arguments.
    ''' </summary>
    Public Shared Sub AddHostAuditing(ByVal strActivity As String, ByVal strDescription As String, ByVal intPasswordListID As Integer, ByVal intPasswordID As Integer, ByVal HostID As String, ByVal Platform As Integer, ByVal UserID As String, ByVal FirstName As String, ByVal Surname As String)

        Dim intPasswordListIDObj As System.Object = Nothing
        Dim intPasswordIDObj As System.Object = Nothing

        Dim strIPAddress As String = ""
        strIPAddress = GetIPAddress()

        Dim strSQL As String
        Dim sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
        Dim cmd1 As SqlCommand

        strSQL = "INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform, HostID) "
        strSQL += "VALUES (@AuditDate, @UserID, @FirstName, @Surname, @Activity, @Description, @IPAddress, @PasswordListID, @PasswordID, @Platform, @HostID) "

        cmd1 = New SqlCommand(strSQL, sqlConnection1)
        ' The audit date is read while the parameters are built, just before the insert runs.
        cmd1.Parameters.AddWithValue("AuditDate", GetCurrentDateTime())
        cmd1.Parameters.AddWithValue("UserID", UserID)
        cmd1.Parameters.AddWithValue("FirstName", FirstName)
        cmd1.Parameters.AddWithValue("Surname", Surname)
        cmd1.Parameters.AddWithValue("Activity", Left(strActivity, 50))
        cmd1.Parameters.AddWithValue("Description", Left(strDescription, 1000))
        cmd1.Parameters.AddWithValue("IPAddress", strIPAddress)

        If intPasswordListID <> 0 Then
            intPasswordListIDObj = intPasswordListID
        Else
            intPasswordListIDObj = DBNull.Value
        End If

        If intPasswordID <> 0 Then
            intPasswordIDObj = intPasswordID
        Else
            intPasswordIDObj = DBNull.Value
        End If

        cmd1.Parameters.AddWithValue("PasswordListID", intPasswordListIDObj)
        cmd1.Parameters.AddWithValue("PasswordID", intPasswordIDObj)

        cmd1.Parameters.AddWithValue("Platform", Platform)

        ' Only an empty HostID becomes NULL here; "0" is stored as the string "0", unlike in
        ' AddAuditingForAgent.
        If HostID = "" Then
            cmd1.Parameters.AddWithValue("HostID", DBNull.Value)
        Else
            cmd1.Parameters.AddWithValue("HostID", HostID)
        End If

        Try
            sqlConnection1.Open()
            cmd1.ExecuteNonQuery()
            sqlConnection1.Close()
        Finally
            cmd1.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Sub

#End Region


#Region "Patch Panel Operations"

    ''' <summary>
    ''' Removes one trailing occurrence of value from source and returns source unchanged when it
    ''' does not end with value. For example, TrimStringEnd("a,b,", ",") gives "a,b", and
    ''' TrimStringEnd("a,,", ",") gives "a,".
    ''' </summary>
    Public Shared Function TrimStringEnd(ByVal source As String, ByVal value As String) As String
        If source.EndsWith(value) = False Then
            Return source
        End If
        ' LastIndexOf finds the suffix confirmed by EndsWith, and Remove drops everything from
        ' that index to the end of the string.
        Return source.Remove(source.LastIndexOf(value))
    End Function
#End Region


#Region "Common Code"

    ''' <summary>
    ''' Returns the client IP address used for auditing. The X-Forwarded-For header is used only
    ''' when XForwardedAddresses is set and the direct remote address is one of the listed
    ''' forwarders; in every other case the remote address is returned. HttpContext.Current must be
    ''' set, so calls made outside a request fail.
    ''' </summary>
    Public Shared Function GetIPAddress() As String

        Dim ipAddress As String
        Dim ipAddressRemoteAddr As String

        '// When setting up a website to run through a load balancer pool (or Azure front end), then the remote IP address of the connecting client will appear as the address on the router
        '// To get around this, a header X-FORWARDED-FOR is inserted into the HTTP request, and it will contain the true IP address of the connecting client

        ipAddressRemoteAddr = HttpContext.Current.Request.UserHostAddress

        ' An empty XForwardedAddresses setting turns off every use of the forwarded header.
        If SystemSettings.XForwardedAddresses.ToString = "" Then

            '// Host is either not behind a load balancer, or it is behind one and we do NOT want to trust the client provided IP
            ipAddress = ipAddressRemoteAddr

        Else

            '// Is this Host behind a load balancer pool (or Azure front end) and should trusted traffic from them be used ?
            If IpAddressXForwarded(ipAddressRemoteAddr) = True Then

                '// Host is behind a load balancer pool (Azure Front End) and we DO want to trust the client provided IP address
                '// Read in the user IP address from the trusted source
                Dim ipAddressXForward As String
                ' ServerVariables exposes the X-Forwarded-For request header under the name
                ' HTTP_X_FORWARDED_FOR.
                ipAddressXForward = HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")

                ' A trusted forwarder that sent no header, or an empty one, falls back to its own
                ' remote address.
                If String.IsNullOrEmpty(ipAddressXForward) Then
                    ipAddress = ipAddressRemoteAddr
                Else
                    ipAddress = ipAddressXForward.Split(","c)(0)
                End If

            Else
                '// ipAddress is not in the client list of trusted addresses, so use the remote address
                ipAddress = ipAddressRemoteAddr
            End If
        End If

        Return ipAddress
    End Function

    Public Shared Function ReturnBaseURL(ByVal URL As String) As String

        Dim strBaseURL As String
        Dim x As Integer

        strBaseURL = ""

        '// Loops through the URL to get the 3rd instance of / in the URL
        '// Url format is like: http://servername or http://servername.domain etc...

        x = GetNthIndex(URL, "/"c, 3)

        If x = -1 Then
            '// The 3rd instance of / does not exist in the URL, so this URL must end in the server name itself, i.e. http://servername or http://servername.domain
            strBaseURL = URL
        Else
            strBaseURL = Left(URL, x)
        End If

        Return strBaseURL

    End Function

    ''' <summary>
    ''' Returns the zero-based index of the n-th occurrence of character t in s, or -1 when s has
    ''' fewer than n occurrences. The count is raised before it is compared, so n of 0 or less
    ''' always gives -1.
    ''' </summary>
    Public Shared Function GetNthIndex(s As String, t As Char, n As Integer) As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To s.Length - 1
            If s(i) = t Then
                count += 1
                ' The scan stops at the first index where the running count reaches n, so later
                ' occurrences are never examined.
                If count = n Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function


#End Region


#Region "IP Range Code"

    ''' <summary>
    ''' The agent and remote site path uses the same forwarded-address rules as GetIPAddress.
    ''' </summary>
    Public Shared Function GetIPAddressRemoteSiteLocationAgent() As String
        '// The X-FORWARDED-FOR header is only honoured when the connection comes from a configured load balancer / front end address
        Return GetIPAddress()
    End Function

    ''' <summary>
    ''' Returns True when ipAddress falls inside any entry of the comma-separated
    ''' XForwardedAddresses setting, after the IPv6 and IPv4 loopback addresses have been added to
    ''' that list. An entry can be a single IPv4 address, a start-end range, or a wildcard pattern.
    ''' ipAddress must parse with IPAddress.Parse, or a FormatException is thrown.
    ''' </summary>
    Public Shared Function IpAddressXForwarded(ipAddress As String) As Boolean
        Dim IpList As String = ""
        Dim ReturnValue As Boolean = False
        Dim strStartAddress As String = ""
        Dim strEndAddress As String = ""

        IpList = SystemSettings.XForwardedAddresses

        ' An empty setting means no forwarders are trusted, so the method returns False before any
        ' parsing.
        If IpList = "" Then
            Return ReturnValue
        End If

        '// Add IPv4 and IPv6 localhost IP addresses to the start of the list
        IpList = Convert.ToString("::1,127.0.0.1," & IpList)

        ' Only the whole list is trimmed, not each entry, so entries are matched exactly as they
        ' appear between the commas.
        For Each item As Object In IpList.Trim().Split(","c)
            Dim found As Boolean = False
            ' The two loopback entries added above always come first, so requests from the server
            ' itself match whenever the setting is non-empty.
            If item = "::1" Then
                strStartAddress = "::1"
                strEndAddress = "::1"
            ElseIf item = "127.0.0.1" Then
                strStartAddress = "127.0.0.1"
                strEndAddress = "127.0.0.1"
            ElseIf item.EndsWith("*") Then

                If item.EndsWith("*.*.*") Then
                    strStartAddress = Left(item, item.Length - 5) & "0.0.1"
                    strEndAddress = Left(item, item.Length - 5) & "255.255.255"
                ElseIf item.EndsWith("*.*") Then
                    strStartAddress = Left(item, item.Length - 3) & "0.1"
                    strEndAddress = Left(item, item.Length - 3) & "255.255"
                Else
                    strStartAddress = Left(item, item.Length - 1) & "1"
                    strEndAddress = Left(item, item.Length - 1) & "255"
                End If

            ElseIf item.IndexOf("-") <> -1 Then
                Dim Addresses As String() = item.Trim().Split("-"c)
                strStartAddress = Addresses(0)
                strEndAddress = Addresses(1)
            Else
                Dim regexIpv4Address As New Regex("^(([01]?\d\d?|2[0-4]\d|25[0-5])\.){3}([01]?\d\d?|25[0-5]|2[0-4]\d)$")
                If regexIpv4Address.IsMatch(item) Then
                    strStartAddress = item
                    strEndAddress = item
                End If
            End If

            '// strStartAddress and strEndAddress now contain the range for the current entry of SystemSetting XForwardedAddresses
            '// Let's check if the IP address sent in from the agent / client (ipAddress value) is present in this range now.

            If strStartAddress = "" Or strEndAddress = "" Then
                ReturnValue = False
            Else
                ' IPAddress.Parse throws a FormatException for any start or end text it cannot
                ' parse, and the exception propagates out of this method. IPAddressRange is then
                ' asked whether the client address lies within those bounds.
                Dim TestRange As New IPAddressRange(System.Net.IPAddress.Parse(strStartAddress), System.Net.IPAddress.Parse(strEndAddress))

                found = TestRange.IsInRange(System.Net.IPAddress.Parse(ipAddress))
            End If

            ' A match sets the result but does not end the loop, so every entry is still parsed
            ' after the first hit.
            If found Then
                ReturnValue = True
            End If
        Next

        Return ReturnValue

    End Function

#End Region


#Region "Code Page"

    ''' <summary>
    ''' Maps a code page identifier to its display text. An empty value and "0" each have a fixed
    ''' message. Any other value is looked up in the table below, and an identifier that is not in
    ''' the table returns an empty string.
    ''' </summary>
    Public Shared Function GetCodePageName(ByVal CodePage As String) As String

        Dim strCodePageName As String
        Dim CodePages As List(Of CodePage)

        strCodePageName = ""

        If CodePage = "" Then
            strCodePageName = "Using Passwordstate Default Code Page"
        Else
            If CodePage = "0" Then
                strCodePageName = "Using Web Server Default Code Page"
            Else
                ' The table is rebuilt on every call that reaches this branch; each entry pairs an
                ' identifier with the text shown for it.
                CodePages = New List(Of CodePage)

                CodePages.Add(New CodePage("IBM864", "Arabic (864)"))
                CodePages.Add(New CodePage("ASMO-708", "Arabic (ASMO 708)"))
                CodePages.Add(New CodePage("DOS-720", "Arabic (DOS)"))
                CodePages.Add(New CodePage("iso-8859-6", "Arabic (ISO)"))
                CodePages.Add(New CodePage("x-mac-arabic", "Arabic (Mac)"))
                CodePages.Add(New CodePage("windows-1256", "Arabic (Windows)"))
                CodePages.Add(New CodePage("ibm775", "Baltic (DOS)"))
                CodePages.Add(New CodePage("iso-8859-4", "Baltic (ISO)"))
                CodePages.Add(New CodePage("windows-1257", "Baltic (Windows)"))
                CodePages.Add(New CodePage("ibm852", "Central European (DOS)"))
                CodePages.Add(New CodePage("iso-8859-2", "Central European (ISO)"))
                CodePages.Add(New CodePage("x-mac-ce", "Central European (Mac)"))
                CodePages.Add(New CodePage("windows-1250", "Central European (Windows)"))
                CodePages.Add(New CodePage("EUC-CN", "Chinese Simplified (EUC)"))
                CodePages.Add(New CodePage("GB18030", "Chinese Simplified (GB18030)"))
                CodePages.Add(New CodePage("gb2312", "Chinese Simplified (GB2312)"))
                CodePages.Add(New CodePage("x-cp20936", "Chinese Simplified (GB2312-80)"))
                CodePages.Add(New CodePage("hz-gb-2312", "Chinese Simplified (HZ)"))
                CodePages.Add(New CodePage("x-cp50227", "Chinese Simplified (ISO-2022)"))
                CodePages.Add(New CodePage("x-mac-chinesesimp", "Chinese Simplified (Mac)"))
                CodePages.Add(New CodePage("big5", "Chinese Traditional (Big5)"))
                CodePages.Add(New CodePage("x-Chinese-CNS", "Chinese Traditional (CNS)"))
                CodePages.Add(New CodePage("x-Chinese-Eten", "Chinese Traditional (Eten)"))
                CodePages.Add(New CodePage("x-mac-chinesetrad", "Chinese Traditional (Mac)"))
                CodePages.Add(New CodePage("x-mac-croatian", "Croatian (Mac)"))
                CodePages.Add(New CodePage("cp866", "Cyrillic (DOS)"))
                CodePages.Add(New CodePage("iso-8859-5", "Cyrillic (ISO)"))
                CodePages.Add(New CodePage("koi8-r", "Cyrillic (KOI8-R)"))
                CodePages.Add(New CodePage("koi8-u", "Cyrillic (KOI8-U)"))
                CodePages.Add(New CodePage("x-mac-cyrillic", "Cyrillic (Mac)"))
                CodePages.Add(New CodePage("windows-1251", "Cyrillic (Windows)"))
                CodePages.Add(New CodePage("iso-8859-13", "Estonian (ISO)"))
                CodePages.Add(New CodePage("x-Europa", "Europa"))
                CodePages.Add(New CodePage("IBM863", "French Canadian (DOS)"))
                CodePages.Add(New CodePage("x-IA5-German", "German (IA5)"))
                CodePages.Add(New CodePage("ibm737", "Greek (DOS)"))
                CodePages.Add(New CodePage("iso-8859-7", "Greek (ISO)"))
                CodePages.Add(New CodePage("x-mac-greek", "Greek (Mac)"))
                CodePages.Add(New CodePage("windows-1253", "Greek (Windows)"))
                CodePages.Add(New CodePage("ibm869", "Greek, Modern (DOS)"))
                CodePages.Add(New CodePage("DOS-862", "Hebrew (DOS)"))
                CodePages.Add(New CodePage("iso-8859-8-I", "Hebrew (ISO-Logical)"))
                CodePages.Add(New CodePage("iso-8859-8", "Hebrew (ISO-Visual)"))
                CodePages.Add(New CodePage("x-mac-hebrew", "Hebrew (Mac)"))
                CodePages.Add(New CodePage("windows-1255", "Hebrew (Windows)"))
                CodePages.Add(New CodePage("IBM420", "IBM EBCDIC (Arabic)"))
                CodePages.Add(New CodePage("IBM880", "IBM EBCDIC (Cyrillic Russian)"))
                CodePages.Add(New CodePage("cp1025", "IBM EBCDIC (Cyrillic Serbian-Bulgarian)"))
                CodePages.Add(New CodePage("IBM277", "IBM EBCDIC (Denmark-Norway)"))
                CodePages.Add(New CodePage("IBM01142", "IBM EBCDIC (Denmark-Norway-Euro)"))
                CodePages.Add(New CodePage("IBM278", "IBM EBCDIC (Finland-Sweden)"))
                CodePages.Add(New CodePage("IBM01143", "IBM EBCDIC (Finland-Sweden-Euro)"))
                CodePages.Add(New CodePage("IBM297", "IBM EBCDIC (France)"))
                CodePages.Add(New CodePage("IBM01147", "IBM EBCDIC (France-Euro)"))
                CodePages.Add(New CodePage("IBM273", "IBM EBCDIC (Germany)"))
                CodePages.Add(New CodePage("IBM01141", "IBM EBCDIC (Germany-Euro)"))
                CodePages.Add(New CodePage("cp875", "IBM EBCDIC (Greek Modern)"))
                CodePages.Add(New CodePage("IBM423", "IBM EBCDIC (Greek)"))
                CodePages.Add(New CodePage("IBM424", "IBM EBCDIC (Hebrew)"))
                CodePages.Add(New CodePage("IBM871", "IBM EBCDIC (Icelandic)"))
                CodePages.Add(New CodePage("IBM01149", "IBM EBCDIC (Icelandic-Euro)"))
                CodePages.Add(New CodePage("IBM500", "IBM EBCDIC (International)"))
                CodePages.Add(New CodePage("IBM01148", "IBM EBCDIC (International-Euro)"))
                CodePages.Add(New CodePage("IBM280", "IBM EBCDIC (Italy)"))
                CodePages.Add(New CodePage("IBM01144", "IBM EBCDIC (Italy-Euro)"))
                CodePages.Add(New CodePage("IBM290", "IBM EBCDIC (Japanese katakana)"))
                CodePages.Add(New CodePage("x-EBCDIC-KoreanExtended", "IBM EBCDIC (Korean Extended)"))
                CodePages.Add(New CodePage("IBM870", "IBM EBCDIC (Multilingual Latin-2)"))
                CodePages.Add(New CodePage("IBM284", "IBM EBCDIC (Spain)"))
                CodePages.Add(New CodePage("IBM01145", "IBM EBCDIC (Spain-Euro)"))
                CodePages.Add(New CodePage("IBM-Thai", "IBM EBCDIC (Thai)"))
                CodePages.Add(New CodePage("IBM1026", "IBM EBCDIC (Turkish Latin-5)"))
                CodePages.Add(New CodePage("IBM905", "IBM EBCDIC (Turkish)"))
                CodePages.Add(New CodePage("IBM285", "IBM EBCDIC (UK)"))
                CodePages.Add(New CodePage("IBM01146", "IBM EBCDIC (UK-Euro)"))
                CodePages.Add(New CodePage("IBM037", "IBM EBCDIC (US-Canada)"))
                CodePages.Add(New CodePage("IBM01140", "IBM EBCDIC (US-Canada-Euro)"))
                CodePages.Add(New CodePage("IBM01047", "IBM Latin-1"))
                CodePages.Add(New CodePage("IBM00924", "IBM Latin-1"))
                CodePages.Add(New CodePage("x-cp20003", "IBM5550 Taiwan"))
                CodePages.Add(New CodePage("ibm861", "Icelandic (DOS)"))
                CodePages.Add(New CodePage("x-mac-icelandic", "Icelandic (Mac)"))
                CodePages.Add(New CodePage("x-iscii-as", "ISCII Assamese"))
                CodePages.Add(New CodePage("x-iscii-be", "ISCII Bengali"))
                CodePages.Add(New CodePage("x-iscii-de", "ISCII Devanagari"))
                CodePages.Add(New CodePage("x-iscii-gu", "ISCII Gujarati"))
                CodePages.Add(New CodePage("x-iscii-ka", "ISCII Kannada"))
                CodePages.Add(New CodePage("x-iscii-ma", "ISCII Malayalam"))
                CodePages.Add(New CodePage("x-iscii-Or", "ISCII Oriya"))
                CodePages.Add(New CodePage("x-iscii-pa", "ISCII Punjabi"))
                CodePages.Add(New CodePage("x-iscii-ta", "ISCII Tamil"))
                CodePages.Add(New CodePage("x-iscii-te", "ISCII Telugu"))
                CodePages.Add(New CodePage("x-cp20269", "ISO-6937"))
                CodePages.Add(New CodePage("euc-jp", "Japanese (EUC)"))
                CodePages.Add(New CodePage("EUC-JP", "Japanese (JIS 0208-1990 And 0212-1990)"))
                CodePages.Add(New CodePage("iso-2022-jp", "Japanese (JIS)"))
                CodePages.Add(New CodePage("iso-2022-jp", "Japanese (JIS-Allow 1 byte Kana - SO/SI)"))
                CodePages.Add(New CodePage("csISO2022JP", "Japanese (JIS-Allow 1 byte Kana)"))
                CodePages.Add(New CodePage("x-mac-japanese", "Japanese (Mac)"))
                CodePages.Add(New CodePage("shift_jis", "Japanese (Shift-JIS)"))
                CodePages.Add(New CodePage("ks_c_5601-1987", "Korean"))
                CodePages.Add(New CodePage("euc-kr", "Korean (EUC)"))
                CodePages.Add(New CodePage("iso-2022-kr", "Korean (ISO)"))
                CodePages.Add(New CodePage("Johab", "Korean (Johab)"))
                CodePages.Add(New CodePage("x-mac-korean", "Korean (Mac)"))
                CodePages.Add(New CodePage("x-cp20949", "Korean Wansung"))
                CodePages.Add(New CodePage("iso-8859-3", "Latin 3 (ISO)"))
                CodePages.Add(New CodePage("iso-8859-15", "Latin 9 (ISO)"))
                CodePages.Add(New CodePage("IBM865", "Nordic (DOS)"))
                CodePages.Add(New CodePage("x-IA5-Norwegian", "Norwegian (IA5)"))
                CodePages.Add(New CodePage("IBM855", "OEM Cyrillic"))
                CodePages.Add(New CodePage("IBM00858", "OEM Multilingual Latin I"))
                CodePages.Add(New CodePage("IBM437", "OEM United States"))
                CodePages.Add(New CodePage("IBM860", "Portuguese (DOS)"))
                CodePages.Add(New CodePage("x-mac-romanian", "Romanian (Mac)"))
                CodePages.Add(New CodePage("x-IA5-Swedish", "Swedish (IA5)"))
                CodePages.Add(New CodePage("x-cp20261", "T.61"))
                CodePages.Add(New CodePage("x-cp20001", "TCA Taiwan"))
                CodePages.Add(New CodePage("x-cp20004", "TeleText Taiwan"))
                CodePages.Add(New CodePage("x-mac-thai", "Thai (Mac)"))
                CodePages.Add(New CodePage("windows-874", "Thai (Windows)"))
                CodePages.Add(New CodePage("ibm857", "Turkish (DOS)"))
                CodePages.Add(New CodePage("iso-8859-9", "Turkish (ISO)"))
                CodePages.Add(New CodePage("x-mac-turkish", "Turkish (Mac)"))
                CodePages.Add(New CodePage("windows-1254", "Turkish (Windows)"))
                CodePages.Add(New CodePage("x-mac-ukrainian", "Ukrainian (Mac)"))
                CodePages.Add(New CodePage("utf-16", "Unicode"))
                CodePages.Add(New CodePage("unicodeFFFE", "Unicode (Big endian)"))
                CodePages.Add(New CodePage("utf-32BE", "Unicode (UTF-32 Big endian)"))
                CodePages.Add(New CodePage("utf-32", "Unicode (UTF-32)"))
                CodePages.Add(New CodePage("utf-7", "Unicode (UTF-7)"))
                CodePages.Add(New CodePage("utf-8", "Unicode (UTF-8)"))
                CodePages.Add(New CodePage("us-ascii", "US-ASCII"))
                CodePages.Add(New CodePage("windows-1258", "Vietnamese (Windows)"))
                CodePages.Add(New CodePage("x-cp20005", "Wang Taiwan"))
                CodePages.Add(New CodePage("ibm850", "Western European (DOS)"))
                CodePages.Add(New CodePage("x-IA5", "Western European (IA5)"))
                CodePages.Add(New CodePage("iso-8859-1", "Western European (ISO)"))
                CodePages.Add(New CodePage("macintosh", "Western European (Mac)"))
                CodePages.Add(New CodePage("Windows-1252", "Western European (Windows)"))

                ' The loop does not stop at a match, so when an identifier appears twice the later
                ' entry wins. For example, "iso-2022-jp" returns "Japanese (JIS-Allow 1 byte Kana
                ' - SO/SI)", not "Japanese (JIS)".
                For Each CodePage1 As CodePage In CodePages
                    If CodePage1.CodePage = CodePage Then
                        strCodePageName = CodePage1.Description
                    End If
                Next

            End If
        End If

        Return strCodePageName
    End Function

#End Region


#Region "Other Functions"

    ''' <summary>
    ''' Turns a database column value into a byte array for decryption: DBNull becomes an empty
    ''' array, a byte array is returned as it is, and any other type throws InvalidCastException
    ''' from CType.
    ''' </summary>
    Public Shared Function CheckNullByte(ByVal myObject As Object) As Byte()
        Dim x As Byte() = New Byte() {}
        If Not myObject Is DBNull.Value Then
            x = CType(myObject, Byte())
        End If
        Return x
    End Function


    ''' <summary>
    ''' Checks APIKey against the decrypted ReportingAPIKey from SystemSettings and returns 1 on a
    ''' match or 0 otherwise. An empty APIKey returns 0 without querying. The result starts at 1, so
    ''' when SystemSettings returns no rows the method returns 1.
    ''' </summary>
    Public Shared Function ValidateReportingAPIKey(ByVal APIKey As String) As Integer

        Dim intReturnValue As Integer
        Dim strSQL As String

        intReturnValue = 1

        strSQL = ""

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            ' The connection is opened before the empty-key check, and the Using block closes it
            ' on that early Return as well.
            sqlConnection1.Open()

            '// No API Key passed in, so reset value to unauthorised
            If APIKey = "" Then
                intReturnValue = 0
                Return intReturnValue
            End If

            ' The query has no WHERE clause, so it reads ReportingAPIKey from every SystemSettings
            ' row.
            strSQL = "SELECT ReportingAPIKey "
            strSQL += "FROM [SystemSettings]"

            Dim cmd1 As SqlCommand
            cmd1 = New SqlCommand(strSQL, sqlConnection1)
            Dim dr1 As SqlDataReader
            dr1 = cmd1.ExecuteReader
            If dr1.HasRows Then
                ' Each row overwrites the result, so with several rows only the last row decides.
                While dr1.Read
                    If APIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(dr1("ReportingAPIKey"))) Then
                        intReturnValue = 1
                    Else
                        intReturnValue = 0
                    End If
                End While
            End If
            dr1.Dispose()

        End Using

        Return intReturnValue

    End Function

    ''' <summary>
    ''' Validates APIKey for a password list, or against the system-wide key when PasswordListID is
    ''' empty, and returns 1 or 0. The shared SystemSettings.SystemWideAPIKeyInUse flag is set True
    ''' when the system-wide key authorises the call and False when the list's own key does; it is
    ''' left unchanged otherwise.
    ''' </summary>
    Public Shared Function ValidateAPIKey(ByVal PasswordListID As String, ByVal APIKey As String) As Integer

        Dim intReturnValue As Integer
        Dim strSQL As String

        intReturnValue = 1

        strSQL = ""

        Using sqlConnection1 As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            sqlConnection1.Open()

            '// No API Key passed in, so reset value to unauthorised
            If APIKey = "" Then
                intReturnValue = 0
                Return intReturnValue
            End If

            ' A non-empty PasswordListID selects the path that tries the list's own key first and
            ' the system-wide key second.
            If PasswordListID <> "" Then

                '// If we have a Password List ID passed in, then we will use the PasswordListAPIKey first up
                strSQL = "SELECT APIKey AS PasswordListAPIKey, (SELECT APIKey FROM [SystemSettings]) AS SystemSettingsAPIKey "
                strSQL += "FROM [PasswordLists] "
                strSQL += "WHERE (PasswordListID = @PasswordListID) "

                Dim cmd1 As SqlCommand
                cmd1 = New SqlCommand(strSQL, sqlConnection1)
                ' The list ID is sent as a parameter, and the sub-select returns the system-wide
                ' key in the same row, so one query serves both checks.
                cmd1.Parameters.AddWithValue("@PasswordListID", PasswordListID)

                Dim dr1 As SqlDataReader
                dr1 = cmd1.ExecuteReader
                If dr1.HasRows Then
                    While dr1.Read

                        Dim strPasswordListAPIKey As String
                        Dim strSystemSettingsAPIKey As String

                        ' Both keys are decrypted before any comparison, and a NULL column reaches
                        ' AES_Decrypt as an empty byte array.
                        strPasswordListAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(dr1("PasswordListAPIKey")))
                        strSystemSettingsAPIKey = Passwordstate.Crypto.AES_Decrypt(CheckNullByte(dr1("SystemSettingsAPIKey")))

                        ' A list that has its own key is checked against it first;
                        ' ValidateAPIKeyConstruct receives the caller's key and the decrypted
                        ' stored key, and its 1 or 0 result is tested below.
                        If strPasswordListAPIKey <> "" Then
                            intReturnValue = ValidateAPIKeyConstruct("PasswordListID", PasswordListID, APIKey, strPasswordListAPIKey)
                            ' If the list key rejects the caller, the system-wide key is tried
                            ' next, and the result is 0 when no system-wide key is set.
                            If intReturnValue = 0 Then '// Unauthorised, check against GodMode 
                                '// Now check against System Settings API Key - GodMode API Key
                                If strSystemSettingsAPIKey <> "" Then
                                    intReturnValue = ValidateAPIKeyConstruct("APIKey", "GodMode", APIKey, strSystemSettingsAPIKey)
                                    If intReturnValue = 1 Then
                                        SystemSettings.SystemWideAPIKeyInUse = True
                                    End If
                                Else
                                    intReturnValue = 0
                                End If
                            Else
                                ' A successful check against the list key clears the flag, so
                                ' later code can tell that the list key, not the system-wide key,
                                ' authorised the call.
                                SystemSettings.SystemWideAPIKeyInUse = False
                            End If
                        Else

                            '// If we get to here, it means a PasswordListID has been passed in, yet, that PasswordList doesn't have an API Key, so we'll check against System Settings API Key - GodMode API Key
                            If strSystemSettingsAPIKey <> "" Then
                                ' When the list has no key of its own, only the system-wide key
                                ' can authorise the request.
                                intReturnValue = ValidateAPIKeyConstruct("APIKey", "GodMode", APIKey, strSystemSettingsAPIKey)
                                If intReturnValue = 1 Then
                                    SystemSettings.SystemWideAPIKeyInUse = True
                                End If
                            Else
                                intReturnValue = 0
                            End If

                        End If
                    End While
                Else
                    ' No row means the PasswordListID matched no list, and that gives 0.
                    intReturnValue = 0 '// Probably never hit, because we would have previously validated there is a PasswordList with that ID = PasswordListID
                End If
                dr1.Dispose()
            Else

                '// PasswordListID was not passed in, check against System Settings API Key only in this case
                strSQL = "SELECT APIKey "
                ' With no list ID, only the system-wide key is read, and the result starts at 1,
                ' so when SystemSettings returns no rows the method returns 1.
                strSQL += "FROM [SystemSettings]"

                Dim cmd2 As SqlCommand
                Dim dr2 As SqlDataReader
                cmd2 = New SqlCommand(strSQL, sqlConnection1)
                dr2 = cmd2.ExecuteReader
                If dr2.HasRows Then
                    While dr2.Read

                        ' Each row is checked with the same "APIKey"/"GodMode" arguments used in
                        ' the fallback checks above, and only a match changes the shared flag.
                        intReturnValue = ValidateAPIKeyConstruct("APIKey", "GodMode", APIKey, Passwordstate.Crypto.AES_Decrypt(CheckNullByte(dr2("APIKey"))))
                        If intReturnValue = 1 Then
                            SystemSettings.SystemWideAPIKeyInUse = True
                        End If

                    End While
                End If
                dr2.Dispose()

            End If

        End Using

        ' 1 means authorised and 0 means unauthorised, following the same convention as
        ' ValidateReportingAPIKey.
        Return intReturnValue

    End Function

#End Region


End Class
