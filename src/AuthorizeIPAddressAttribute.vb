' Restricts Web API access by client IP address. AuthorizeIPAddressAttribute runs before each
' action and takes the client address from Common.GetIPAddress. It checks that address against the
' server's own address and against the comma-separated list in SystemSettings.APIAllowedIPRanges.
' Each list entry becomes a low and a high address string, which is handed to IPAddressRange for a
' byte-by-byte comparison. IsIpAddressValidForPasswordList applies the same entry syntax to a list
' supplied by the caller.
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports System.Web.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Inclusive range of addresses of one family, stored as the raw bytes of both ends; the family is
''' taken from the lower bound only.
''' </summary>
Public Class IPAddressRange
    Private ReadOnly addressFamily As Net.Sockets.AddressFamily
    Private ReadOnly lowerBytes As Byte()
    Private ReadOnly upperBytes As Byte()

    Public Sub New(lower As IPAddress, upper As IPAddress)
        Me.addressFamily = lower.AddressFamily
        Me.lowerBytes = lower.GetAddressBytes()
        Me.upperBytes = upper.GetAddressBytes()
    End Sub
    Public Function IsInRange(address As IPAddress) As Boolean
        ' An IPv4 client never matches an IPv6 range such as ::1, and an IPv6 client never matches
        ' an IPv4 range.
        If address.AddressFamily <> addressFamily Then Return False
        Dim addressBytes As Byte() = address.GetAddressBytes()

        Dim lowerBoundary As Boolean = True, upperBoundary As Boolean = True

        Dim i As Integer = 0
        ' The loop stops early once the address is strictly inside both bounds, since every
        ' remaining byte is then acceptable.
        While i < Me.lowerBytes.Length AndAlso
            (lowerBoundary OrElse upperBoundary)

            If (lowerBoundary AndAlso addressBytes(i) < Me.lowerBytes(i)) OrElse
                (upperBoundary AndAlso addressBytes(i) > Me.upperBytes(i)) Then
                Return False
            End If

            lowerBoundary = lowerBoundary AndAlso (addressBytes(i) = Me.lowerBytes(i))
            upperBoundary = upperBoundary AndAlso (addressBytes(i) = Me.upperBytes(i))
            i += 1
        End While
        Return True
    End Function
End Class


Public Class AuthorizeIPAddressAttribute
    Inherits ActionFilterAttribute

    ''' <summary>
    ''' Setting Response here stops the pipeline, so the controller action never runs and the caller
    ''' gets 403 Forbidden.
    ''' </summary>
    Public Overrides Sub OnActionExecuting(actionContext As HttpActionContext)
        If Not IsIpAddressValid(Common.GetIPAddress()) Then
            actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.Forbidden, "The IP address of this client is not allowed to access the API.")
            Return
        End If
        MyBase.OnActionExecuting(actionContext)
    End Sub

    Public Shared Function IsIpAddressValid(ipAddress As String) As Boolean
        Dim found As Boolean = False
        Dim LowRange As String = ""
        Dim HighRange As String = ""
        If ipAddress = SystemSettings.serverIPAddress Then
            found = True
            Return found
        End If
        If SystemSettings.APIAllowedIPRanges <> "" Then
            Dim allowedRanges As String = Convert.ToString("::1,127.0.0.1," + SystemSettings.APIAllowedIPRanges)
            For Each address As String In allowedRanges.Trim().Split(",")
                Dim results As Boolean = False
                If address = "::1" Then
                    LowRange = "::1"
                    HighRange = "::1"
                ElseIf address = "127.0.0.1" Then
                    LowRange = "127.0.0.1"
                    HighRange = "127.0.0.1"
                ElseIf address.EndsWith("*") Then
                    If address.EndsWith("*.*.*") Then
                        LowRange = Left(address, address.Length - 5) + "0.0.1"
                        HighRange = Left(address, address.Length - 5) + "255.255.255"
                    ElseIf address.EndsWith("*.*") Then
                        LowRange = Left(address, address.Length - 3) + "0.1"
                        HighRange = Left(address, address.Length - 3) + "255.255"
                    Else
                        LowRange = Left(address, address.Length - 1) + "1"
                        HighRange = Left(address, address.Length - 1) + "255"
                    End If
                ElseIf address.IndexOf("-") <> -1 Then
                    Dim range() As String = address.Trim().Split("-")
                    LowRange = range(0)
                    HighRange = range(1)
                Else
                    ' A plain dotted IPv4 address with each octet from 0 to 255 is treated as a
                    ' range of one address.
                    Dim regex As Regex = New Regex("^(([01]?\d\d?|2[0-4]\d|25[0-5])\.){3}([01]?\d\d?|25[0-5]|2[0-4]\d)$")
                    If regex.IsMatch(address) Then
                        LowRange = address
                        HighRange = address
                    End If
                End If

                If LowRange = "" Or HighRange = "" Then
                    found = False
                Else
                    Dim range = New IPAddressRange(System.Net.IPAddress.Parse(LowRange), System.Net.IPAddress.Parse(HighRange))
                    ' IPAddress.Parse throws FormatException when a bound or the client address is
                    ' not a valid address.
                    results = range.IsInRange(System.Net.IPAddress.Parse(ipAddress))
                End If

                ' The first matching entry ends the search, so later entries are never parsed.
                If results Then
                    found = True
                    Return found
                End If
            Next
        Else
            ' When there are no Allowed IP Ranges in the System Settings, then strangely enough it means we want to allow all Ip Addresses
            found = True
        End If
        Return found
    End Function
    ''' <summary>
    ''' Uses the same entry syntax as IsIpAddressValid but checks only the given list. There is no
    ''' server-address shortcut, and an empty list does not allow everyone, so in that case only the
    ''' loopback addresses pass.
    ''' </summary>
    Public Shared Function IsIpAddressValidForPasswordList(addresses As String) As Boolean
        Dim found As Boolean = False
        Dim LowRange As String = ""
        Dim HighRange As String = ""

        Dim clientIPAddress As String = Common.GetIPAddress()

        ' Password Lists don't use the global Allowed IP Ranges, they simply always allow 127.0.0.1 and ::1
        addresses = Convert.ToString("::1,127.0.0.1," + addresses)
        For Each address As String In addresses.Trim().Split(",")
            Dim results As Boolean = False
            If address = "::1" Then
                LowRange = "::1"
                HighRange = "::1"
            ElseIf address = "127.0.0.1" Then
                LowRange = "127.0.0.1"
                HighRange = "127.0.0.1"
            ElseIf address.EndsWith("*") Then
                If address.EndsWith("*.*.*") Then
                    LowRange = Left(address, address.Length - 5) + "0.0.1"
                    HighRange = Left(address, address.Length - 5) + "255.255.255"
                ElseIf address.EndsWith("*.*") Then
                    LowRange = Left(address, address.Length - 3) + "0.1"
                    HighRange = Left(address, address.Length - 3) + "255.255"
                Else
                    LowRange = Left(address, address.Length - 1) + "1"
                    HighRange = Left(address, address.Length - 1) + "255"
                End If
            ElseIf address.IndexOf("-") <> -1 Then
                Dim range() As String = address.Trim().Split("-")
                LowRange = range(0)
                HighRange = range(1)
            Else
                Dim regex As Regex = New Regex("^(([01]?\d\d?|2[0-4]\d|25[0-5])\.){3}([01]?\d\d?|25[0-5]|2[0-4]\d)$")
                If regex.IsMatch(address) Then
                    LowRange = address
                    HighRange = address
                End If
            End If

            If LowRange = "" Or HighRange = "" Then
                found = False
            Else
                Dim range = New IPAddressRange(IPAddress.Parse(LowRange), IPAddress.Parse(HighRange))
                results = range.IsInRange(IPAddress.Parse(clientIPAddress))
            End If

            If results Then
                found = True
                Return found
            End If
        Next

        Return found
    End Function

End Class
