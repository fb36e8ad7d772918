' Sends one UPS tracking request for a single tracking number to the test or production endpoint
' and turns the XML reply into a SignatureTrackingResponse. TrackSignature drives the flow: it
' normalizes the number, checks the credentials, the proxy settings and the license manager, and
' then builds the request. It posts the request, checks the reply status and parses the shipment,
' package, activity, signature image and COD data. A TrackingTransaction made fresh for each call
' carries the request text, the reply document and the error flag, message and code between these
' steps. Each later step returns at once when IsError is already set, so the first recorded
' failure's message is the one reported.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Drawing

''' <summary>
''' Holds no per-call state beyond its constants. Each TrackSignature call works on its own
''' TrackingTransaction and returns a new response object, so one instance can serve repeated calls.
''' </summary>
Friend Class SignatureTrackingClient
    ''' <summary>
    ''' Used only when TrackSignature is called with useTestServer True; the next constant is the
    ''' default target.
    ''' </summary>
    Private Const TestServerUrl As String = "https://wwwcie.ups.com/ups.app/xml/Track"
    Private Const ProductionServerUrl As String = "https://www.ups.com/ups.app/xml/Track"
    Private Const ServiceName As String = "UPS SIGNATURE TRACKING SERVICE"

    ''' <summary>
    ''' The body holds two XML documents back to back, each with its own declaration: the
    ''' AccessRequest carrying the credentials comes first, then the TrackRequest. The tracking
    ''' number is appended as it stands, because NormalizeTrackingNumber has already passed it
    ''' through ShippingUtilities.EscapeXmlEntities; the credentials are escaped here, in copies,
    ''' so the stored values stay as they were set and every call sends the same text.
    ''' </summary>
    Private Sub BuildRequest(ByRef trackingNumber As String, ByVal license As AccessLicense, ByVal transaction As TrackingTransaction)
        Dim licenseNumber As String = license.UPSAccessLicenseNumber, userId As String = license.UPSUserID, password As String = license.UPSPassword
        ShippingUtilities.EscapeXmlEntities(licenseNumber)
        ShippingUtilities.EscapeXmlEntities(userId)
        ShippingUtilities.EscapeXmlEntities(password)

        'ACCESS REQUEST
        transaction.RequestBuilder.Append("<?xml version=""1.0""?>")
        transaction.RequestBuilder.Append("<AccessRequest xml:lang=""en-US"">")
        transaction.RequestBuilder.Append("<AccessLicenseNumber>" & licenseNumber & "</AccessLicenseNumber>")
        transaction.RequestBuilder.Append("<UserId>" & userId & "</UserId>")
        transaction.RequestBuilder.Append("<Password>" & password & "</Password>")
        transaction.RequestBuilder.Append("</AccessRequest>")

        transaction.RequestBuilder.Append("<?xml version=""1.0""?>")
        transaction.RequestBuilder.Append("<TrackRequest xml:lang=""en-US"">")
        transaction.RequestBuilder.Append("<Request>")
        transaction.RequestBuilder.Append("<TransactionReference>")
        transaction.RequestBuilder.Append("<XpciVersion>1.0</XpciVersion>")
        transaction.RequestBuilder.Append("</TransactionReference>")
        transaction.RequestBuilder.Append("<RequestAction>Track</RequestAction>")
        transaction.RequestBuilder.Append("<RequestOption>14</RequestOption>")
        transaction.RequestBuilder.Append("</Request>")
        transaction.RequestBuilder.Append("<TrackingNumber>" & trackingNumber & "</TrackingNumber>")
        transaction.RequestBuilder.Append("</TrackRequest>")

    End Sub
    ''' <summary>
    ''' Rewrites the caller's variable in place because the parameter is ByRef, and TrackSignature
    ''' passes its own ByRef argument straight through, so the application's variable ends up
    ''' normalized too. Only ordinary spaces are removed. For example, " 1z 999 aa1 " becomes
    ''' "1Z999AA1". The emptiness test runs after escaping, so input made only of spaces is rejected
    ''' and returns False.
    ''' </summary>
    Private Function NormalizeTrackingNumber(ByRef trackingNumber As String) As Boolean
        If IsNothing(trackingNumber) Then Return False
        trackingNumber = trackingNumber.ToUpper().Replace(" ", "")
        ShippingUtilities.EscapeXmlEntities(trackingNumber)
        If trackingNumber = "" Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Always replaces the response with a new object, so any fields ParseResponse filled before it
    ''' failed are dropped and IsSuccessful stays at its constructor value of False. When the
    ''' failure came before BuildRequest, such as an invalid tracking number, the request builder
    ''' and reply document are still untouched, and both XML copies carry nothing.
    ''' </summary>
    Private Sub BuildErrorResponse(ByVal transaction As TrackingTransaction, ByRef response As SignatureTrackingResponse)
        response = New SignatureTrackingResponse
        response.RequestXml = transaction.RequestBuilder.ToString
        response.ResponseXml = transaction.XMLResponse.OuterXml
        response.ErrorMessage = transaction.TransactionErrorMessage
        response.ErrorCode = transaction.TransactionErrorCode
    End Sub
    ''' <summary>
    ''' Runs the checks in a fixed order, and only the first one that fails is reported. Later
    ''' checks are skipped by the ElseIf chain, so nothing is posted unless the number, the
    ''' credentials, the proxy settings and the unlock state all pass.
    ''' </summary>
    Friend Function TrackSignature(ByRef trackingNumber As String, ByVal license As AccessLicense, ByVal manager As LicenseManager, Optional ByVal useTestServer As Boolean = False) As SignatureTrackingResponse
        Dim response As SignatureTrackingResponse

        Dim transaction As New TrackingTransaction()

        ' Runs on every call, before any validation, even when the tracking number turns out to be
        ' invalid. This means IsDLLUnlocked below reads the state after this refresh.
        manager.RefreshLicenseState()

        If Not NormalizeTrackingNumber(trackingNumber) Then
            transaction.IsError = True
            transaction.TransactionErrorMessage = "INVALID TRACKING NUMBER"
        ElseIf Not license.ValidateCredentials(transaction.TransactionErrorMessage) Then
            transaction.IsError = True
        ElseIf Not ShippingUtilities.ProxySettings.ValidateProxy(transaction.TransactionErrorMessage) Then
            transaction.IsError = True
        ElseIf Not manager.IsDLLUnlocked Then
            transaction.IsError = True
            transaction.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
        Else
            ' Created before the post because CheckResponseStatus may write WarningMessage onto
            ' it, and ParseResponse fills it directly.
            response = New SignatureTrackingResponse
            BuildRequest(trackingNumber, license, transaction)

            If useTestServer Then
                ShippingUtilities.PostUpsRequest(transaction, TestServerUrl)
            Else
                ShippingUtilities.PostUpsRequest(transaction, ProductionServerUrl)
            End If

            ' Status must be checked before parsing. ParseResponse would otherwise try to read
            ' shipment data from an error reply. Both methods return immediately if IsError is
            ' already set.
            CheckResponseStatus(transaction, response)
            ParseResponse(transaction, response)

        End If

        ' On the error path the response is rebuilt, so a warning stored by CheckResponseStatus
        ' survives only on success.
        If transaction.IsError Then
            BuildErrorResponse(transaction, response)
        Else
            ' Every earlier branch sets IsError, so reaching this line means the final Else branch
            ' ran and response was created there.
            response.RequestXml = transaction.RequestBuilder.ToString
            response.ResponseXml = transaction.XMLResponse.OuterXml
            response.IsSuccessful = True
        End If

        Return response

    End Function
    ''' <summary>
    ''' Accepts a reply only if it has exactly one Shipment with exactly one Package. Every optional
    ''' field is guarded by a SelectNodes count, so missing elements leave the response's defaults
    ''' in place. Any exception, such as bad base64, an unparsable number, an unreadable image or an
    ''' unknown currency, replaces all detail with the generic extraction message. Fields filled
    ''' before an early exit are discarded later by BuildErrorResponse.
    ''' </summary>
    Private Sub ParseResponse(ByVal transaction As TrackingTransaction, ByVal response As SignatureTrackingResponse)
        If transaction.IsError Then Exit Sub

        Dim referenceNode As Xml.XmlNode
        Dim packageNodes As Xml.XmlNodeList
        Dim packageNode As Xml.XmlNode
        Dim referenceNodes As Xml.XmlNodeList
        Dim shipmentNode As Xml.XmlNode
        Dim shipmentNodes As Xml.XmlNodeList
        Try

            ' Absolute path, so the Shipment must sit directly under a TrackResponse root.
            ' CheckResponseStatus, by contrast, searches with // anywhere in the document.
            shipmentNodes = transaction.XMLResponse.SelectNodes("/TrackResponse/Shipment")

            ' Zero or several shipments are treated alike as errors, so the caller never receives
            ' a guess at which shipment was meant.
            If shipmentNodes.Count = 0 Then
                transaction.IsError = True
                transaction.TransactionErrorMessage = "NO SHIPMENT DATA FOUND IN UPS RESPONSE"
                Exit Sub
            ElseIf shipmentNodes.Count > 1 Then
                transaction.IsError = True
                transaction.TransactionErrorMessage = "MULTIPLE SHIPMENTS FOUND IN UPS RESPONSE"
                Exit Sub
            Else
                shipmentNode = shipmentNodes(0)
            End If

            Dim i As Integer
            Dim shipmentReference As ReferenceNumberRecord

            referenceNodes = shipmentNode.SelectNodes("./ReferenceNumber")

            ' The array is resized only when references exist. With no ReferenceNumber nodes it
            ' keeps whatever _ShipmentDetail gave it. For example, three nodes give ReDim (2),
            ' which holds indices 0 to 2, and the loop fills each in turn.
            If referenceNodes.Count <> 0 Then ReDim response.ShipmentData.ReferenceNumberItems(referenceNodes.Count - 1)
            For i = 0 To referenceNodes.Count - 1
                shipmentReference = New ReferenceNumberRecord
                referenceNode = referenceNodes(i)
                ' Checking the count first keeps SelectSingleNode from returning Nothing. The Code
                ' is only trimmed, while the Value is also decoded from XML entities.
                If referenceNode.SelectNodes("./Code").Count <> 0 Then shipmentReference.Code = referenceNode.SelectSingleNode("./Code").InnerText.Trim()
                If referenceNode.SelectNodes("./Value").Count <> 0 Then shipmentReference.Value = ShippingUtilities.DecodeXmlEntities(referenceNode.SelectSingleNode("./Value").InnerText.Trim())
                response.ShipmentData.ReferenceNumberItems(i) = shipmentReference
            Next i

            ' The shipper number is trimmed and uppercased but not entity-decoded, unlike the
            ' address fields below.
            If shipmentNode.SelectNodes("./Shipper/ShipperNumber").Count <> 0 Then response.AccountNumber = shipmentNode.SelectSingleNode("./Shipper/ShipperNumber").InnerText.Trim().ToUpper()

            ' Each shipper address part is trimmed, uppercased and then decoded. Absent parts keep
            ' the default held by _AddressBase.
            If shipmentNode.SelectNodes("./Shipper/Address/AddressLine1").Count <> 0 Then response.ShipperAddress.Line1Text = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./Shipper/Address/AddressLine1").InnerText.Trim().ToUpper)
            If shipmentNode.SelectNodes("./Shipper/Address/AddressLine2").Count <> 0 Then response.ShipperAddress.Line2Text = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./Shipper/Address/AddressLine2").InnerText.Trim().ToUpper)
            If shipmentNode.SelectNodes("./Shipper/Address/AddressLine3").Count <> 0 Then response.ShipperAddress.Line3Text = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./Shipper/Address/AddressLine3").InnerText.Trim().ToUpper)
            If shipmentNode.SelectNodes("./Shipper/Address/City").Count <> 0 Then response.ShipperAddress.CityText = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./Shipper/Address/City").InnerText.Trim().ToUpper)
            If shipmentNode.SelectNodes("./Shipper/Address/StateProvinceCode").Count <> 0 Then response.ShipperAddress.StateText = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./Shipper/Address/StateProvinceCode").InnerText.Trim().ToUpper)
            If shipmentNode.SelectNodes("./Shipper/Address/PostalCode").Count <> 0 Then response.ShipperAddress.PostalText = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./Shipper/Address/PostalCode").InnerText.Trim().ToUpper)
            If shipmentNode.SelectNodes("./Shipper/Address/CountryCode").Count <> 0 Then response.ShipperAddress.CountryText = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./Shipper/Address/CountryCode").InnerText.Trim().ToUpper)

            ' The consignee address follows the same rules as the shipper address, read from the
            ' ShipTo element.
            If shipmentNode.SelectNodes("./ShipTo/Address/AddressLine1").Count <> 0 Then response.ConsigneeAddress.Line1Text = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./ShipTo/Address/AddressLine1").InnerText.Trim.ToUpper)
            If shipmentNode.SelectNodes("./ShipTo/Address/AddressLine2").Count <> 0 Then response.ConsigneeAddress.Line2Text = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./ShipTo/Address/AddressLine2").InnerText.Trim().ToUpper)
            If shipmentNode.SelectNodes("./ShipTo/Address/AddressLine3").Count <> 0 Then response.ConsigneeAddress.Line3Text = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./ShipTo/Address/AddressLine3").InnerText.Trim().ToUpper)
            If shipmentNode.SelectNodes("./ShipTo/Address/City").Count <> 0 Then response.ConsigneeAddress.CityText = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./ShipTo/Address/City").InnerText.Trim.ToUpper)
            If shipmentNode.SelectNodes("./ShipTo/Address/StateProvinceCode").Count <> 0 Then response.ConsigneeAddress.StateText = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./ShipTo/Address/StateProvinceCode").InnerText.Trim.ToUpper)
            If shipmentNode.SelectNodes("./ShipTo/Address/PostalCode").Count <> 0 Then response.ConsigneeAddress.PostalText = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./ShipTo/Address/PostalCode").InnerText.Trim.ToUpper)
            If shipmentNode.SelectNodes("./ShipTo/Address/CountryCode").Count <> 0 Then response.ConsigneeAddress.CountryText = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./ShipTo/Address/CountryCode").InnerText.Trim.ToUpper)

            ' Numbers are parsed with the invariant culture, as the reply writes them. Text that
            ' does not convert throws and ends in the generic extraction error.
            If shipmentNode.SelectNodes("./ShipmentWeight/Weight").Count <> 0 Then response.ShipmentData.ShipmentWeightAmount = Decimal.Parse(shipmentNode.SelectSingleNode("./ShipmentWeight/Weight").InnerText.Trim(), Globalization.CultureInfo.InvariantCulture)
            ' Unit codes are kept as uppercase text and are not checked against any list.
            If shipmentNode.SelectNodes("./ShipmentWeight/UnitOfMeasurement/Code").Count <> 0 Then response.ShipmentData.ShipmentWeightUnitCode = shipmentNode.SelectSingleNode("./ShipmentWeight/UnitOfMeasurement/Code").InnerText.Trim.ToUpper()

            If shipmentNode.SelectNodes("./Service/Code").Count <> 0 Then response.ShipmentData.ServiceCodeText = shipmentNode.SelectSingleNode("./Service/Code").InnerText.Trim.ToUpper()
            If shipmentNode.SelectNodes("./Service/Description").Count <> 0 Then response.ShipmentData.ServiceDescriptionText = shipmentNode.SelectSingleNode("./Service/Description").InnerText.Trim.ToUpper()
            ' The identification number is decoded but keeps its case. The dates and times below
            ' are stored as raw trimmed text, with no date parsing.
            If shipmentNode.SelectNodes("./ShipmentIdentificationNumber").Count <> 0 Then response.ShipmentData.IdentificationNumberText = ShippingUtilities.DecodeXmlEntities(shipmentNode.SelectSingleNode("./ShipmentIdentificationNumber").InnerText.Trim())
            If shipmentNode.SelectNodes("./ScheduledDeliveryDate").Count <> 0 Then response.ShipmentData.ScheduledDateText = shipmentNode.SelectSingleNode("./ScheduledDeliveryDate").InnerText.Trim()
            If shipmentNode.SelectNodes("./ScheduledDeliveryTime").Count <> 0 Then response.ShipmentData.ScheduledTimeText = shipmentNode.SelectSingleNode("./ScheduledDeliveryTime").InnerText.Trim()
            If shipmentNode.SelectNodes("./PickupDate").Count <> 0 Then response.ShipmentData.PickUpDateText = shipmentNode.SelectSingleNode("./PickupDate").InnerText.Trim

            ' Same rule as for shipments: a reply with no Package or with more than one Package
            ' fails.
            packageNodes = shipmentNode.SelectNodes("./Package")

            If packageNodes.Count = 0 Then
                transaction.IsError = True
                transaction.TransactionErrorMessage = "NO PACKAGE DATA FOUND IN UPS RESPONSE"
                Exit Sub
            ElseIf packageNodes.Count > 1 Then
                transaction.IsError = True
                transaction.TransactionErrorMessage = "MULTIPLE PACKAGES FOUND IN UPS RESPONSE"
                Exit Sub
            Else
                packageNode = packageNodes(0)
            End If

            Dim packageReference As ReferenceNumberRecord
            Dim j As Integer

            referenceNodes = packageNode.SelectNodes("./ReferenceNumber")

            ' Package references are sized and filled the same way as shipment references, into
            ' the package's own list.
            If referenceNodes.Count <> 0 Then ReDim response.PackageInfo.ReferenceNumberList(referenceNodes.Count - 1)
            For j = 0 To referenceNodes.Count - 1
                packageReference = New ReferenceNumberRecord
                referenceNode = referenceNodes(j)
                If referenceNode.SelectNodes("./Code").Count <> 0 Then packageReference.Code = referenceNode.SelectSingleNode("./Code").InnerText.Trim()
                If referenceNode.SelectNodes("./Value").Count <> 0 Then packageReference.Value = ShippingUtilities.DecodeXmlEntities(referenceNode.SelectSingleNode("./Value").InnerText.Trim())
                response.PackageInfo.ReferenceNumberList(j) = packageReference
            Next j

            ' Rescheduled date and time stay as the reply's text, trimmed only.
            If packageNode.SelectNodes("./RescheduledDeliveryDate").Count <> 0 Then response.PackageInfo.ReScheduledDateText = packageNode.SelectSingleNode("./RescheduledDeliveryDate").InnerText.Trim()
            If packageNode.SelectNodes("./RescheduledDeliveryTime").Count <> 0 Then response.PackageInfo.ReScheduledTimeText = packageNode.SelectSingleNode("./RescheduledDeliveryTime").InnerText.Trim()
            ' The return-to address is trimmed, uppercased and decoded like the other addresses.
            If packageNode.SelectNodes("./ReturnTo/Address/AddressLine1").Count <> 0 Then response.PackageInfo.RtsAddress.Line1Text = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./ReturnTo/Address/AddressLine1").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./ReturnTo/Address/AddressLine2").Count <> 0 Then response.PackageInfo.RtsAddress.Line2Text = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./ReturnTo/Address/AddressLine2").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./ReturnTo/Address/AddressLine3").Count <> 0 Then response.PackageInfo.RtsAddress.Line3Text = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./ReturnTo/Address/AddressLine3").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./ReturnTo/Address/City").Count <> 0 Then response.PackageInfo.RtsAddress.CityText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./ReturnTo/Address/City").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./ReturnTo/Address/StateProvinceCode").Count <> 0 Then response.PackageInfo.RtsAddress.StateText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./ReturnTo/Address/StateProvinceCode").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./ReturnTo/Address/PostalCode").Count <> 0 Then response.PackageInfo.RtsAddress.PostalText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./ReturnTo/Address/PostalCode").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./ReturnTo/Address/CountryCode").Count <> 0 Then response.PackageInfo.RtsAddress.CountryText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./ReturnTo/Address/CountryCode").InnerText.Trim().ToUpper)

            ' An element that is present but has empty content is skipped, leaving
            ' SignatureImageFound False. The found flag is set only after Image.FromStream
            ' succeeds, so a decoding or image failure jumps to the Catch with the flag still
            ' False.
            If packageNode.SelectNodes("./Activity/ActivityLocation/SignatureImage/GraphicImage").Count <> 0 Then
                If packageNode.SelectSingleNode("./Activity/ActivityLocation/SignatureImage/GraphicImage").InnerXml <> "" Then
                    response.PackageInfo.SignatureImageData = Image.FromStream(New MemoryStream(Convert.FromBase64String(packageNode.SelectSingleNode("./Activity/ActivityLocation/SignatureImage/GraphicImage").InnerXml)))
                    response.PackageInfo.SignatureImageFound = True
                End If
            End If
            ' The flag is set before decoding. The base64 bytes are read as ASCII, where any byte
            ' above 127 becomes '?', and only then are entities decoded.
            If packageNode.SelectNodes("./Activity/ActivityLocation/PODLetter/HTMLImage").Count <> 0 Then
                response.PackageInfo.HtmlLetterFound = True
                response.PackageInfo.HtmlLetterText = ShippingUtilities.DecodeXmlEntities(System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(packageNode.SelectSingleNode("./Activity/ActivityLocation/PODLetter/HTMLImage").InnerText)))
            End If

            ' The tracking number read back from the reply is decoded but not uppercased.
            If packageNode.SelectNodes("./TrackingNumber").Count <> 0 Then response.PackageInfo.TrackingNumberText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./TrackingNumber").InnerText.Trim())
            ' Decimal.Parse's default style already allows white space before and after the
            ' number, so "12.5" parses to 12.5 on any machine culture.
            If packageNode.SelectNodes("./PackageWeight/Weight").Count <> 0 Then response.PackageInfo.WeightAmount = Decimal.Parse(packageNode.SelectSingleNode("./PackageWeight/Weight").InnerText, Globalization.CultureInfo.InvariantCulture)
            If packageNode.SelectNodes("./PackageWeight/UnitOfMeasurement/Code").Count <> 0 Then response.PackageInfo.WeightUnitCode = packageNode.SelectSingleNode("./PackageWeight/UnitOfMeasurement/Code").InnerText.Trim.ToUpper()

            ' SelectSingleNode returns the first match in document order across all Activity
            ' elements. If the first Activity lacks a field, that field can come from a later
            ' Activity.
            If packageNode.SelectNodes("./Activity/Status/StatusType/Code").Count <> 0 Then response.PackageInfo.ActivityInformation.StatusCodeText = packageNode.SelectSingleNode("./Activity/Status/StatusType/Code").InnerText.Trim.ToUpper()
            If packageNode.SelectNodes("./Activity/Status/StatusType/Description").Count <> 0 Then response.PackageInfo.ActivityInformation.StatusDescText = packageNode.SelectSingleNode("./Activity/Status/StatusType/Description").InnerText.Trim.ToUpper()
            If packageNode.SelectNodes("./Activity/Time").Count <> 0 Then response.PackageInfo.ActivityInformation.ActivityTimeText = packageNode.SelectSingleNode("./Activity/Time").InnerText.Trim()
            If packageNode.SelectNodes("./Activity/Date").Count <> 0 Then response.PackageInfo.ActivityInformation.ActivityDateText = packageNode.SelectSingleNode("./Activity/Date").InnerText.Trim()

            ' The activity location address goes into ActivityInfo, while status, time and
            ' location text go into ActivityInformation.
            If packageNode.SelectNodes("./Activity/ActivityLocation/Address/AddressLine1").Count <> 0 Then response.PackageInfo.ActivityInfo.Line1Text = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/Address/AddressLine1").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./Activity/ActivityLocation/Address/AddressLine2").Count <> 0 Then response.PackageInfo.ActivityInfo.Line2Text = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/Address/AddressLine2").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./Activity/ActivityLocation/Address/AddressLine3").Count <> 0 Then response.PackageInfo.ActivityInfo.Line3Text = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/Address/AddressLine3").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./Activity/ActivityLocation/Address/City").Count <> 0 Then response.PackageInfo.ActivityInfo.CityText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/Address/City").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./Activity/ActivityLocation/Address/StateProvinceCode").Count <> 0 Then response.PackageInfo.ActivityInfo.StateText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/Address/StateProvinceCode").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./Activity/ActivityLocation/Address/PostalCode").Count <> 0 Then response.PackageInfo.ActivityInfo.PostalText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/Address/PostalCode").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./Activity/ActivityLocation/Address/CountryCode").Count <> 0 Then response.PackageInfo.ActivityInfo.CountryText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/Address/CountryCode").InnerText.Trim().ToUpper)
            ' The signer's name is decoded and uppercased.
            If packageNode.SelectNodes("./Activity/ActivityLocation/SignedForByName").Count <> 0 Then response.PackageInfo.SignedByNameText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/SignedForByName").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./Activity/ActivityLocation/Description").Count <> 0 Then response.PackageInfo.ActivityInformation.LocationDescText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/Description").InnerText.Trim().ToUpper)
            If packageNode.SelectNodes("./Activity/ActivityLocation/Code").Count <> 0 Then response.PackageInfo.ActivityInformation.LocationCodeText = packageNode.SelectSingleNode("./Activity/ActivityLocation/Code").InnerText.Trim().ToUpper
            ' The image format code and description describe the signature image read earlier.
            ' Only the description is entity-decoded.
            If packageNode.SelectNodes("./Activity/ActivityLocation/SignatureImage/ImageFormat/Code").Count <> 0 Then response.PackageInfo.ImageCodeText = packageNode.SelectSingleNode("./Activity/ActivityLocation/SignatureImage/ImageFormat/Code").InnerText.Trim.ToUpper
            If packageNode.SelectNodes("./Activity/ActivityLocation/SignatureImage/ImageFormat/Description").Count <> 0 Then response.PackageInfo.ImageDescriptionText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./Activity/ActivityLocation/SignatureImage/ImageFormat/Description").InnerText.Trim.ToUpper)

            ' CodFlagSet becomes True when a COD element exists, even if none of its children
            ' are present.
            If packageNode.SelectNodes("./PackageServiceOptions/COD").Count <> 0 Then response.PackageInfo.CODInformation.CodFlagSet = True
            ' COD status is uppercased text and is not validated.
            If packageNode.SelectNodes("./PackageServiceOptions/COD/CODStatus").Count <> 0 Then response.PackageInfo.CODInformation.PaidStatusText = packageNode.SelectSingleNode("./PackageServiceOptions/COD/CODStatus").InnerText.Trim.ToUpper()
            ' Parsed with the invariant culture, so a period is the decimal separator.
            If packageNode.SelectNodes("./PackageServiceOptions/COD/CODAmount/MonetaryValue").Count <> 0 Then response.PackageInfo.CODInformation.MonetaryAmount = Decimal.Parse(packageNode.SelectSingleNode("./PackageServiceOptions/COD/CODAmount/MonetaryValue").InnerText.Trim(), Globalization.CultureInfo.InvariantCulture)
            ' Enum.Parse turns the uppercased text into a CurrencyCodes value and is
            ' case-sensitive here. Text that names no member, or is empty, throws and ends in the
            ' generic extraction error.
            If packageNode.SelectNodes("./PackageServiceOptions/COD/CODAmount/CurrencyCode").Count <> 0 Then response.PackageInfo.CODInformation.CurrencyUnit = CType([Enum].Parse(response.PackageInfo.CODInformation.CurrencyCode.GetType(), packageNode.SelectSingleNode("./PackageServiceOptions/COD/CODAmount/CurrencyCode").InnerText.Trim.ToUpper()), UPSSignatureTrackingService.CurrencyCodes)
            If packageNode.SelectNodes("./PackageServiceOptions/COD/ControlNumber").Count <> 0 Then response.PackageInfo.CODInformation.ControlNumberText = ShippingUtilities.DecodeXmlEntities(packageNode.SelectSingleNode("./PackageServiceOptions/COD/ControlNumber").InnerText.Trim())

            ' Set only after every field was read without an early exit or an exception.
            response.PackageInfo.ProcessedViaServiceTool = True

        Catch ex As Exception
            transaction.IsError = True
            transaction.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM UPS"
        End Try
    End Sub
    ''' <summary>
    ''' A missing status description counts as an error. Any status other than SUCCESS makes the
    ''' call fail with the reply's first error description and code. On success, a WARNING severity
    ''' with a digest stores that digest on the response. The comparison uppercases but does not
    ''' trim, so the text must be exactly SUCCESS apart from letter case.
    ''' </summary>
    Private Sub CheckResponseStatus(ByVal transaction As TrackingTransaction, ByVal response As SignatureTrackingResponse)

        If transaction.IsError Then Exit Sub

        Dim statusNode As Xml.XmlNode

        If transaction.XMLResponse.SelectNodes("//TrackResponse/Response/ResponseStatusDescription").Count = 0 Then
            transaction.IsError = True
            transaction.TransactionErrorMessage = "RESPONSE STATUS DESCRIPTION NOT FOUND"
            Exit Sub
        Else
            statusNode = transaction.XMLResponse.SelectSingleNode("//TrackResponse/Response/ResponseStatusDescription")
        End If

        ' If the reply has no ErrorDescription, IsError is still set and the message keeps its
        ' earlier value.
        If statusNode.InnerText.ToUpper <> "SUCCESS" Then
            transaction.IsError = True

            If transaction.XMLResponse.SelectNodes("//TrackResponse/Response/Error/ErrorDescription").Count <> 0 Then
                transaction.TransactionErrorMessage = transaction.XMLResponse.SelectSingleNode("//TrackResponse/Response/Error/ErrorDescription").InnerText.Trim().ToUpper()
            End If

            If transaction.XMLResponse.SelectNodes("//TrackResponse/Response/Error/ErrorCode").Count <> 0 Then
                transaction.TransactionErrorCode = transaction.XMLResponse.SelectSingleNode("//TrackResponse/Response/Error/ErrorCode").InnerText.Trim()
            End If

        ElseIf transaction.XMLResponse.SelectNodes("//TrackResponse/Response/Error/ErrorSeverity").Count <> 0 _
        AndAlso transaction.XMLResponse.SelectNodes("//TrackResponse/Response/Error/ErrorDigest").Count <> 0 _
        AndAlso transaction.XMLResponse.SelectSingleNode("//TrackResponse/Response/Error/ErrorSeverity").InnerText.Trim.ToUpper = "WARNING" Then

            ' Stored untrimmed and only on the response, so it reaches the caller only when
            ' parsing also succeeds.
            response.WarningMessage = transaction.XMLResponse.SelectSingleNode("//TrackResponse/Response/Error/ErrorDigest").InnerText

        End If

    End Sub
End Class
''' <summary>
''' Setters ignore Nothing and trim. The stored fields keep what was set: BuildRequest escapes
''' copies of them for the request.
''' </summary>
Friend Class AccessLicense
    ''' <summary>
    ''' Setters trim, so a value of only spaces is stored empty and fails ValidateCredentials.
    ''' </summary>
    Private userIdText As String = "" 'UPS User ID
    Private licenseNumberText As String = "" 'UPS Access License Number
    Private passwordText As String = "" 'UPS Password
    ''' <summary>
    ''' Checks the user ID first, then the license number, then the password, and reports only the
    ''' first empty one. For example, with all three empty, the message names the user ID.
    ''' </summary>
    Friend Function ValidateCredentials(ByRef message As String) As Boolean
        If userIdText = "" Then
            message = "INVALID UPS USER ID IN LICENSE OBJECT"
            Return False
        End If
        If licenseNumberText = "" Then
            message = "INVALID UPS ACCESS LICENSE NUMBER IN LICENSE OBJECT"
            Return False
        End If
        If passwordText = "" Then
            message = "INVALID UPS PASSWORD IN LICENSE OBJECT"
            Return False
        End If
        Return True
    End Function
    Public Property UPSPassword() As String
        Get
            Return passwordText
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then passwordText = Value.Trim()
        End Set
    End Property
    Public Property UPSAccessLicenseNumber() As String
        Get
            Return licenseNumberText
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then licenseNumberText = Value.Trim()
        End Set
    End Property
    Public Property UPSUserID() As String
        Get
            Return userIdText
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then userIdText = Value.Trim()
        End Set
    End Property
End Class
''' <summary>
''' Shared state for one TrackSignature call. Each method reads and writes it in turn, and IsError
''' is the signal that makes later steps stop.
''' </summary>
Friend Class TrackingTransaction
    Private builder As New System.Text.StringBuilder
    Private hasError As Boolean = False
    Private responseDocument As New Xml.XmlDocument
    Private errorMessage As String = ""
    Private errorCode As String = ""

    Public Property TransactionErrorCode() As String
        Get
            Return errorCode
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then errorCode = Value.Trim()
        End Set
    End Property
    ''' <summary>
    ''' Because the setter trims and uppercases, every stored message reads back in upper case,
    ''' including those written back through ByRef arguments.
    ''' </summary>
    Public Property TransactionErrorMessage() As String
        Get
            Return errorMessage
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then errorMessage = Value.Trim().ToUpper
        End Set
    End Property
    ''' <summary>
    ''' Ignores Nothing, so readers such as ParseResponse and BuildErrorResponse always find a
    ''' document object.
    ''' </summary>
    Public Property XMLResponse() As Xml.XmlDocument
        Get
            Return responseDocument
        End Get
        Set(ByVal Value As Xml.XmlDocument)
            If Not IsNothing(Value) Then responseDocument = Value
        End Set
    End Property
    Public Property IsError() As Boolean
        Get
            Return hasError
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then hasError = Value
        End Set
    End Property
    Public Property RequestBuilder() As System.Text.StringBuilder
        Get
            Return builder
        End Get
        Set(ByVal Value As System.Text.StringBuilder)
            builder = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the same defaults as the field initializers, so a new transaction always starts
    ''' without an error and with an empty builder.
    ''' </summary>
    Public Sub New()
        hasError = False
        builder = New System.Text.StringBuilder()
        responseDocument = New Xml.XmlDocument()
        errorMessage = ""
        errorCode = ""
    End Sub
End Class

''' <summary>
''' Outcome of one tracking call. The client writes the Friend fields, and callers read them through
''' the read-only properties, alongside the shipment data inherited from Shipment.
''' </summary>
<Serializable()> Public Class SignatureTrackingResponse
    Inherits Shipment

    ''' <summary>
    ''' Becomes True only on TrackSignature's success path.
    ''' </summary>
    Friend IsSuccessful As Boolean = False 'Read & Write for DLL
    Friend ErrorMessage As String = "" 'Read & Write for DLL
    ''' <summary>
    ''' Filled only when the reply reports success with a WARNING severity and a digest.
    ''' </summary>
    Friend WarningMessage As String = "" 'Read & Write for DLL
    Friend ErrorCode As String = "" 'Read & Write for DLL
    ''' <summary>
    ''' Holds both XML documents exactly as BuildRequest appended them, so it includes the
    ''' credentials.
    ''' </summary>
    Friend RequestXml As String = "" 'Read & Write for DLL
    Friend ResponseXml As String = "" 'Read & Write for DLL

    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            Return ResponseXml
        End Get
    End Property
    Public ReadOnly Property RequestXMLDoc() As String
        Get
            Return RequestXml
        End Get
    End Property
    Public ReadOnly Property TransactionErrorCode() As String
        Get
            Return ErrorCode
        End Get
    End Property
    Public ReadOnly Property TransactionWarningMessage() As String
        Get
            Return WarningMessage
        End Get
    End Property
    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            Return ErrorMessage
        End Get
    End Property
    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            Return IsSuccessful
        End Get
    End Property
    ''' <summary>
    ''' Repeats the field initializers, so a response made by BuildErrorResponse starts
    ''' unsuccessful, with empty texts.
    ''' </summary>
    Public Sub New()
        IsSuccessful = False
        ErrorMessage = ""
        WarningMessage = ""
        ErrorCode = ""
        RequestXml = ""
        ResponseXml = ""
    End Sub
End Class

''' <summary>
''' Parsed shipment data. ParseResponse writes the Friend members directly, and callers read them
''' through the read-only properties.
''' </summary>
Public Class Shipment
    Friend ConsigneeAddress As New _AddressBase
    Friend ShipperAddress As New _AddressBase
    ''' <summary>
    ''' Has no initializer, so it stays Nothing unless the reply carried a ShipperNumber.
    ''' </summary>
    Friend AccountNumber As String
    Friend PackageInfo As New Package
    ''' <summary>
    ''' Exposed as ShipmentData, which ParseResponse also uses to write the reference numbers and
    ''' shipment details.
    ''' </summary>
    Friend ShipmentDetail As New _ShipmentDetail

    Public ReadOnly Property ShipmentData() As _ShipmentDetail
        Get
            Return ShipmentDetail
        End Get
    End Property
    Public ReadOnly Property PackageData() As Package
        Get
            Return PackageInfo
        End Get
    End Property
    Public ReadOnly Property ShipperInformation() As _AddressBase
        Get
            Return ShipperAddress
        End Get
    End Property
    Public ReadOnly Property ShipperAccountNumber() As String
        Get
            Return AccountNumber
        End Get
    End Property
    Public ReadOnly Property ConsigneeInformation() As _AddressBase
        Get
            Return ConsigneeAddress
        End Get
    End Property
End Class
''' <summary>
''' One ReferenceNumber element. Code holds trimmed text, and Value holds trimmed text with XML
''' entities decoded.
''' </summary>
Public Class ReferenceNumberRecord
    Friend Value As String = "" 'Read & Write for DLL
    Friend Code As String = "" 'Read & Write for DLL

    Public ReadOnly Property ReferenceNumberCode() As String
        Get
            Return Code
        End Get
    End Property
    Public ReadOnly Property ReferenceNumberValue() As String
        Get
            Return Value
        End Get
    End Property
End Class
''' <summary>
''' Proxy configuration. ValidateProxy checks it before any request is sent, and when the proxy is
''' disabled the other values are never checked.
''' </summary>
Friend Class ProxySettings ' Proxy Object
    Private isEnabled As Boolean = False
    Private userIdText As String = ""
    Private passwordText As String = ""
    Private domainText As String = ""
    Private addressText As String = ""
    ''' <summary>
    ''' Zero until set. The setter refuses negative values.
    ''' </summary>
    Private portNumber As Integer = 0

    ''' <summary>
    ''' A negative value leaves the previous port in place. For example, setting -1 after 8080 keeps
    ''' 8080.
    ''' </summary>
    Public Property ProxyPort() As Integer
        Get
            Return portNumber
        End Get
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) Then
                If Value >= 0 Then portNumber = Value
            End If
        End Set
    End Property
    Public Property ProxyAddress() As String
        Get
            Return addressText
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then addressText = Value.Trim()
        End Set
    End Property
    Public Property ProxyDomain() As String
        Get
            Return domainText
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then domainText = Value.Trim()
        End Set
    End Property
    Public Property ProxyPassword() As String
        Get
            Return passwordText
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then passwordText = Value.Trim()
        End Set
    End Property
    Public Property ProxyID() As String
        Get
            Return userIdText
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then userIdText = Value.Trim()
        End Set
    End Property
    Public Property ProxyEnabled() As Boolean
        Get
            Return isEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then isEnabled = Value
        End Set
    End Property
    ''' <summary>
    ''' A disabled proxy always passes. An enabled proxy needs an ID, a password and an address,
    ''' checked in that order, while domain and port are not checked. When the message goes to
    ''' TrackingTransaction.TransactionErrorMessage, as in TrackSignature, it is uppercased, giving
    ''' for example "PROXY ID IS REQUIRED WHEN PROXY IS ENABLED".
    ''' </summary>
    Friend Function ValidateProxy(ByRef message As String) As Boolean
        If isEnabled = False Then Return True
        If userIdText = "" Then
            message = "Proxy ID is required when proxy is enabled"
            Return False
        ElseIf passwordText = "" Then
            message = "Proxy Password is required when proxy is enabled"
            Return False
        ElseIf addressText = "" Then
            message = "Proxy Address is required"
            Return False
        End If
        Return True
    End Function
End Class
