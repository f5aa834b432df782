''' <summary>
''' The allowed-IP-range rule that the request gate applies to every call
''' (AuthorizeIPAddressAttribute.IsIpAddressValid), on the settings the program loads at start.
''' </summary>
Public Class GateRulesTests
    <Fact>
    Public Sub AllowedIPRanges_AdmitOnlyListedAddresses()
        ' The server's own address is set, so the test can show it is admitted without appearing
        ' in the ranges.
        SystemSettings.serverIPAddress = "10.9.9.9"
        ' An empty range list admits any address, as the next check shows.
        SystemSettings.APIAllowedIPRanges = ""
        Assert.True(AuthorizeIPAddressAttribute.IsIpAddressValid("203.0.113.7"))

        ' Four forms: two wildcard octets, one trailing wildcard, a dash range (.15 falls inside,
        ' .21 lies past its end) and a single address.
        SystemSettings.APIAllowedIPRanges = "192.168.*.*,10.1.1.*,172.16.0.10-172.16.0.20,198.51.100.4"
        Assert.True(AuthorizeIPAddressAttribute.IsIpAddressValid("10.9.9.9"))
        ' Loopback is admitted although no listed range covers it.
        Assert.True(AuthorizeIPAddressAttribute.IsIpAddressValid("127.0.0.1"))
        Assert.True(AuthorizeIPAddressAttribute.IsIpAddressValid("192.168.200.3"))
        Assert.True(AuthorizeIPAddressAttribute.IsIpAddressValid("10.1.1.254"))
        Assert.False(AuthorizeIPAddressAttribute.IsIpAddressValid("10.1.2.1"))
        Assert.True(AuthorizeIPAddressAttribute.IsIpAddressValid("172.16.0.15"))
        Assert.False(AuthorizeIPAddressAttribute.IsIpAddressValid("172.16.0.21"))
        Assert.True(AuthorizeIPAddressAttribute.IsIpAddressValid("198.51.100.4"))
        Assert.False(AuthorizeIPAddressAttribute.IsIpAddressValid("198.51.100.5"))
        ' An IPv6 address matches none of the IPv4 forms and is refused.
        Assert.False(AuthorizeIPAddressAttribute.IsIpAddressValid("::2"))
    End Sub
End Class
