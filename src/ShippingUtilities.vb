' Shared helpers used in building and reading shipping requests: date formatting, digit
' extraction, regex checks for ZIP codes, phone numbers and e-mail, one sender for USPS, UPS and
' DHL each, and XML entity escaping and stripping. All three senders read the module-level
' ProxySettings and RequestTimeoutMs and work on one TrackingTransaction. The caller must fill its
' RequestBuilder before calling; the sender then either loads the reply into XMLResponse or sets
' IsError and a message. Each sender does nothing when IsError is already set, so several steps
' can run in a row and the first error passes through unchanged.
Imports System.Text.RegularExpressions

Module ShippingUtilities

    ''' <summary>
    ''' All three senders read this one instance, so a change to it affects every later request from
    ''' any of them.
    ''' </summary>
    Friend ProxySettings As New ProxySettings
    ''' <summary>
    ''' Given in milliseconds and copied to WebRequest.Timeout, so 60000 allows 60 seconds per
    ''' request.
    ''' </summary>
    Friend RequestTimeoutMs As Integer = 60000

    ''' <summary>
    ''' Anchored only at the start, so any text may follow the five digits: "12345-6789" matches,
    ''' and Match returns only "12345".
    ''' </summary>
    Private Const _RegEx_InternationalZipCode As String = "^(\d{5})(?x)"                'Matches 5 Digit Zip
    Private Const _RegEx_InternationalZipCode4Ext As String = "^(\d{4})(?x)$"           'Matches 4 Digit Extension
    ''' <summary>
    ''' Needs exactly five digits, a hyphen and four digits: "12345-6789" passes, but "123456789"
    ''' fails and is handled by the nine-digit pattern below.
    ''' </summary>
    Private Const _RegEx_USZipCode5Plus4 As String = "^(\d{5})-(\d{4})(?x)$"             'Matches 9 Digit Zip Code
    Private Const _RegEx_USZipCode9Digit As String = "^(\d{9})(?x)$"                    'Matches 9 Digit Zip Code
    ''' <summary>
    ''' Not anchored, so it finds an address inside longer text; the letter classes are upper case
    ''' only, and callers pass RegexOptions.IgnoreCase so that lower case also matches.
    ''' </summary>
    Private Const _RegEx_EmailAddress As String = "[A-Z0-9._%-]+@[A-Z0-9._%-]+\.[A-Z]{2,4}"
    ''' <summary>
    ''' Exactly ten digits with no separators: "5551234567" passes, but "(555) 123-4567" fails until
    ''' ExtractDigits reduces it to "5551234567".
    ''' </summary>
    Private Const _RegEx_PhoneNumber As String = "^(\d{10})(?x)$"
    Private _Regex_EmailAddressCollection As Regex

    ''' <summary>
    ''' Two-digit month followed by four-digit year with no separator, which always gives six
    ''' characters.
    ''' </summary>
    Friend Function FormatMonthYear(ByVal d As Date) As String
        If IsNothing(d) Then Return ""
        Return Format(d, "MMyyyy")
    End Function

    ''' <summary>
    ''' Four-digit year, then two-digit month and day, so the text sorts in date order.
    ''' </summary>
    Friend Function FormatCompactDate(ByVal d As Date) As String
        If IsNothing(d) Then Return ""
        Return Format(d, "yyyyMMdd")
    End Function

    ''' <summary>
    ''' Keeps each character for which Char.IsDigit is true, in order, so "(555) 123-4567" becomes
    ''' "5551234567"; Nothing gives "".
    ''' </summary>
    Friend Function ExtractDigits(ByVal s As String) As String
        Dim ns As String = ""

        If IsNothing(s) Then Return ns

        For i As Integer = 0 To s.Length - 1
            If Char.IsDigit(s.Chars(i)) Then
                ns = ns & s.Chars(i)
            End If
        Next
        Return ns
    End Function

    ''' <summary>
    ''' Regex.IsMatch throws ArgumentNullException for Nothing, and the same holds for each
    ''' validator below.
    ''' </summary>
    Friend Function IsTenDigitNumber(ByVal InputString As String) As Boolean
        Return Regex.IsMatch(InputString, _RegEx_PhoneNumber)
    End Function

    ''' <summary>
    ''' Returns the matched part of the input, or "" when nothing matches, because a failed Match
    ''' converts to an empty string.
    ''' </summary>
    Friend Function ValidEmailAddress(ByVal InputString As String) As String
        Return Regex.Match(InputString, _RegEx_EmailAddress, RegexOptions.IgnoreCase).ToString
    End Function

    Friend Function ValidEmailAddressFlag(ByVal InputString As String) As Boolean
        Return Regex.IsMatch(InputString, _RegEx_EmailAddress, RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' The pattern is anchored at both ends, so this returns either the whole input or "".
    ''' </summary>
    Friend Function ValidExtendZipCode(ByVal InputString As String) As String
        Return Regex.Match(InputString, _RegEx_USZipCode5Plus4).ToString
    End Function

    Friend Function ValidExtendZipCodeFlag(ByVal InputString As String) As Boolean
        Return Regex.IsMatch(InputString, _RegEx_USZipCode5Plus4)
    End Function

    Friend Function ValidExtendZipCodeFlag_InternationalZipCode(ByVal InputString As String) As Boolean
        Return Regex.IsMatch(InputString, _RegEx_InternationalZipCode)
    End Function

    ''' <summary>
    ''' Returns only the first five digits of a longer input: "123456789" gives "12345".
    ''' </summary>
    Friend Function ValidExtendZipCode_InternationalZipCode(ByVal InputString As String) As String
        Return Regex.Match(InputString, _RegEx_InternationalZipCode).ToString
    End Function

    Friend Function ValidZipCode(ByVal InputString As String) As String
        Return Regex.Match(InputString, _RegEx_USZipCode9Digit).ToString
    End Function

    Friend Function ValidZipCodeFlag(ByVal InputString As String) As Boolean
        Return Regex.IsMatch(InputString, _RegEx_USZipCode9Digit)
    End Function

    Friend Function ValidZipCodeFlag_InternationalZipCode(ByVal InputString As String) As Boolean
        Return Regex.IsMatch(InputString, _RegEx_InternationalZipCode4Ext)
    End Function

    ''' <summary>
    ''' Returns the input only when it is exactly four digits; for anything else it returns "".
    ''' </summary>
    Friend Function ValidZipCode_InternationalZipCode(ByVal InputString As String) As String
        Return Regex.Match(InputString, _RegEx_InternationalZipCode4Ext).ToString
    End Function


    ''' <summary>
    ''' GET request in which RequestBuilder holds the whole URL. Nothing is sent if IsError is already
    ''' set, so an earlier error passes through unchanged.
    ''' </summary>
    Friend Sub SendUspsRequest(ByVal transaction As TrackingTransaction)
        If Not transaction.IsError Then
            Try
                ' WebRequest.Create picks the protocol from the URL scheme; a malformed URL throws
                ' here, and the Catch below handles it.
                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(transaction.RequestBuilder.ToString)
                Dim cred As Net.NetworkCredential
                Dim myProxy As Net.WebProxy

                request.Timeout = RequestTimeoutMs
                If ProxySettings.ProxyEnabled Then
                    ' When a domain is set, the credential includes it; otherwise only the user ID
                    ' and password are used.
                    If ProxySettings.ProxyDomain <> "" Then
                        cred = New Net.NetworkCredential(ProxySettings.ProxyID, ProxySettings.ProxyPassword, ProxySettings.ProxyDomain)
                    Else
                        cred = New Net.NetworkCredential(ProxySettings.ProxyID, ProxySettings.ProxyPassword)
                    End If
                    ' When the port differs from its default, the proxy is built from a host and a
                    ' port; otherwise ProxyAddress alone must supply the location.
                    If ProxySettings.ProxyPort <> Nothing Then
                        myProxy = New Net.WebProxy(ProxySettings.ProxyAddress, ProxySettings.ProxyPort)
                    Else
                        myProxy = New Net.WebProxy(ProxySettings.ProxyAddress)
                    End If
                    myProxy.Credentials = cred
                    request.Proxy = myProxy
                End If

                ' GetResponse throws a WebException for an error HTTP status as well as for
                ' timeouts, so those cases also end in the Catch block.
                Dim _FromServer As New System.IO.StreamReader(request.GetResponse.GetResponseStream)
                ' With no resolver, LoadXml does not fetch any external DTD or entity that the
                ' reply refers to.
                transaction.XMLResponse.XmlResolver = Nothing
                transaction.XMLResponse.LoadXml(_FromServer.ReadToEnd)
                _FromServer.Close()
            Catch ex As Exception
                ' On any failure the exception is discarded, the fixed message is stored, and
                ' XMLResponse is replaced with an empty document, so later readers find no nodes
                ' instead of a half-loaded reply.
                transaction.IsError = True
                transaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH USPS"
                transaction.XMLResponse = New System.Xml.XmlDocument
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends the RequestBuilder text as a form-encoded POST body to TargetURL. It skips the request
    ''' when an error is already set, and a failure is handled the same way as in SendUspsRequest,
    ''' with a message that names UPS.
    ''' </summary>
    Friend Sub PostUpsRequest(ByVal transaction As TrackingTransaction, ByVal TargetURL As String)
        If Not transaction.IsError Then
            Try
                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(TargetURL)
                Dim cred As Net.NetworkCredential
                Dim myProxy As Net.WebProxy

                request.Timeout = RequestTimeoutMs
                request.Method = "POST"
                ' ContentLength counts the UTF-8 bytes that StreamWriter writes, not characters.
                request.ContentLength = System.Text.Encoding.UTF8.GetByteCount(transaction.RequestBuilder.ToString)
                request.ContentType = "application/x-www-form-urlencoded"
                If ProxySettings.ProxyEnabled Then
                    If ProxySettings.ProxyDomain <> "" Then
                        cred = New Net.NetworkCredential(ProxySettings.ProxyID, ProxySettings.ProxyPassword, ProxySettings.ProxyDomain)
                    Else
                        cred = New Net.NetworkCredential(ProxySettings.ProxyID, ProxySettings.ProxyPassword)
                    End If
                    If ProxySettings.ProxyPort <> Nothing Then
                        ' UriBuilder parses ProxyAddress and replaces only its port, so the scheme
                        ' and host of the address are kept.
                        myProxy = New Net.WebProxy(New UriBuilder(ProxySettings.ProxyAddress) With {.Port = ProxySettings.ProxyPort}.Uri)
                    Else
                        myProxy = New Net.WebProxy(ProxySettings.ProxyAddress)
                    End If
                    myProxy.Credentials = cred
                    request.Proxy = myProxy
                End If

                ' The writer must be closed before GetResponse; closing it flushes the body so
                ' that all ContentLength bytes are sent.
                Dim _ToServer As New System.IO.StreamWriter(request.GetRequestStream)
                _ToServer.Write(transaction.RequestBuilder.ToString)
                _ToServer.Close()
                Dim _FromServer As New System.IO.StreamReader(request.GetResponse.GetResponseStream)
                ' As in the USPS sender, external references in the reply are not resolved.
                transaction.XMLResponse.XmlResolver = Nothing
                transaction.XMLResponse.LoadXml(_FromServer.ReadToEnd)
                _FromServer.Close()
            Catch ex As Exception
                transaction.IsError = True
                transaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH UPS"
                transaction.XMLResponse = New System.Xml.XmlDocument
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works like PostUpsRequest, except that the proxy is built with the host-and-port constructor
    ''' and a failure stores a message that names DHL.
    ''' </summary>
    Friend Sub PostDhlRequest(ByVal transaction As TrackingTransaction, ByVal TargetURL As String)
        If Not transaction.IsError Then
            Try
                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(TargetURL)
                Dim cred As Net.NetworkCredential
                Dim myProxy As Net.WebProxy

                request.Timeout = RequestTimeoutMs
                request.Method = "POST"
                request.ContentLength = System.Text.Encoding.UTF8.GetByteCount(transaction.RequestBuilder.ToString)
                request.ContentType = "application/x-www-form-urlencoded"
                If ProxySettings.ProxyEnabled Then
                    If ProxySettings.ProxyDomain <> "" Then
                        cred = New Net.NetworkCredential(ProxySettings.ProxyID, ProxySettings.ProxyPassword, ProxySettings.ProxyDomain)
                    Else
                        cred = New Net.NetworkCredential(ProxySettings.ProxyID, ProxySettings.ProxyPassword)
                    End If
                    If ProxySettings.ProxyPort <> Nothing Then
                        myProxy = New Net.WebProxy(ProxySettings.ProxyAddress, ProxySettings.ProxyPort)
                    Else
                        myProxy = New Net.WebProxy(ProxySettings.ProxyAddress)
                    End If
                    myProxy.Credentials = cred
                    request.Proxy = myProxy
                End If

                Dim _ToServer As New System.IO.StreamWriter(request.GetRequestStream)
                _ToServer.Write(transaction.RequestBuilder.ToString)
                _ToServer.Close()
                Dim _FromServer As New System.IO.StreamReader(request.GetResponse.GetResponseStream)
                transaction.XMLResponse.XmlResolver = Nothing
                transaction.XMLResponse.LoadXml(_FromServer.ReadToEnd)
                _FromServer.Close()
            Catch ex As Exception
                transaction.IsError = True
                transaction.TransactionErrorMessage = "ERROR COMMUNICATING WITH DHL"
                transaction.XMLResponse = New System.Xml.XmlDocument
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads the product version of the executing assembly's file and returns only the major and
    ''' minor parts: major 4 and minor 1 give "4.1".
    ''' </summary>
    Friend Function GetAssemblyVersion() As String
        Return _
        Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).ProductMajorPart.ToString & _
            "." & _
        Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).ProductMinorPart.ToString
    End Function


    ''' <summary>
    ''' Undoes EscapeXmlEntities; "&amp;amp;" is replaced last, so "&amp;amp;lt;" becomes the
    ''' literal text "&amp;lt;" and is not decoded a second time into "&lt;".
    ''' </summary>
    Friend Function DecodeXmlEntities(ByVal xs As String) As String
        If IsNothing(xs) Then Return ""
        xs = xs.Replace("&lt;", "<")
        xs = xs.Replace("&gt;", ">")
        xs = xs.Replace("&apos;", "'")
        xs = xs.Replace("&quot;", """")
        xs = xs.Replace("&amp;", "&")
        Return xs
    End Function

    ''' <summary>
    ''' Works in place through ByRef: "&amp;" becomes a space and angle brackets are removed, so
    ''' "A&amp;B&lt;C&gt;" becomes "A BC".
    ''' </summary>
    Friend Sub StripMarkupChars(ByRef xs As String)
        If IsNothing(xs) Then Exit Sub
        xs = xs.Replace("&", " ")
        xs = xs.Replace("<", "")
        xs = xs.Replace(">", "")
    End Sub

    ''' <summary>
    ''' Does exactly the same replacements as StripMarkupChars, also in place on the caller's
    ''' variable.
    ''' </summary>
    Friend Sub StripXmlSpecialChars(ByRef xs As String)
        If IsNothing(xs) Then Exit Sub
        xs = xs.Replace("&", " ")
        xs = xs.Replace("<", "")
        xs = xs.Replace(">", "")
    End Sub

    ''' <summary>
    ''' "&amp;" is escaped first so that the entities added by the later lines are not escaped
    ''' again: "a&lt;b" becomes "a&amp;lt;b", not "a&amp;amp;lt;b".
    ''' </summary>
    Friend Sub EscapeXmlEntities(ByRef xs As String)
        If IsNothing(xs) Then Exit Sub
        xs = xs.Replace("&", "&amp;")
        xs = xs.Replace("<", "&lt;")
        xs = xs.Replace(">", "&gt;")
        xs = xs.Replace("'", "&apos;")
        xs = xs.Replace("""", "&quot;")
    End Sub

End Module
