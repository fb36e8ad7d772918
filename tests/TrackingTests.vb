<Collection("stand-in")>
Public Class TrackingTests
    Private ReadOnly fixture As StandInFixture

    Public Sub New(ByVal fixture As StandInFixture)
        Me.fixture = fixture
    End Sub

    <Fact>
    Public Sub DeliveredPackageFillsTheObjectModel()
        Dim result = StandInFixture.UnlockedService().SignatureTrackPackageTestRequest("1z12345e 5991872040")
        Assert.True(result.TransactionSuccessful, result.TransactionErrorMessage)
        Assert.Equal("1200 HARBOR WAY|SUITE 4||BALTIMORE|MD|21230|US", StandInFixture.Lines(result.ShipperInformation))
        Assert.Equal("77 ELM STREET|||ATLANTA|GA|30301|US", StandInFixture.Lines(result.ConsigneeInformation))
        Assert.Equal("12345E", result.ShipperAccountNumber)
        With result.ShipmentData
            Assert.Equal("01 PO 4711", .ReferenceNumbers.Single().ReferenceNumberCode & " " & .ReferenceNumbers.Single().ReferenceNumberValue)
            Assert.Equal("5.5 LBS", .Weight.ToString("0.0") & " " & .WeightUnitOfMeasure)
            Assert.Equal("002 2ND DAY AIR", .ServiceCode & " " & .ServiceDescription)
            Assert.Equal("1Z12345E5991872040 20261201 20261203 120000", String.Join(" ", .IdentificationNumber, .PickUpDate, .ScheduledDeliveryDate, .ScheduledDeliveryTime))
        End With
        With result.PackageData
            Assert.Equal("1Z12345E5991872040", .TrackingNumber)
            Assert.Equal("02 INV 88 & 89", .PackageReferenceNumbers.Single().ReferenceNumberCode & " " & .PackageReferenceNumbers.Single().ReferenceNumberValue)
            Assert.Equal("5.5 LBS", .Weight.ToString("0.0") & " " & .WeightUnitOfMeasure)
            Assert.Equal("D DELIVERED 20261203 103000 ML FRONT DOOR", String.Join(" ", .ActivityInformation.StatusCode, .ActivityInformation.StatusDescription,
                         .ActivityInformation.ActivityDate, .ActivityInformation.ActivityTime, .ActivityInformation.LocationCode, .ActivityInformation.LocationDescription))
            Assert.Equal("77 ELM STREET|BUILDING B||ATLANTA|GA|30301|US", StandInFixture.Lines(.ActivityInformation))
            Assert.Equal("J SMITH", .SignedForByName)
            Assert.True(.ProofOfDeliverySignatureImageFoundFlag)
            Assert.Equal(New Size(104, 24), .ProofOfDeliverySignatureImage.Size)
            Assert.Equal("GIF GIF", .ImageFormatCode & " " & .ImageFormatDescription)
            Assert.True(.ProofOfDeliveryHTMLLetterFoundFlag)
            Assert.Contains("was delivered on 12/03/2026 at 10:30 A.M. and signed for by J SMITH.", .ProofOfDeliveryHTMLLetter)
        End With
        Assert.Contains("<AccessLicenseNumber>4C8A1E2B3D5F6A7B</AccessLicenseNumber><UserId>standin-user</UserId><Password>p&amp;ss</Password>", result.RequestXMLDoc)
        Assert.Contains("<TrackingNumber>1Z12345E5991872040</TrackingNumber></TrackRequest>", result.RequestXMLDoc)
        Assert.Contains("<ResponseStatusDescription>Success</ResponseStatusDescription>", result.ResponseXMLDoc)
        Assert.Contains("<SignedForByName>J Smith</SignedForByName>", result.ResponseXMLDoc)
    End Sub

    <Fact>
    Public Sub ProductionServerKnowsOnlyItsOwnShipments()
        Dim service = StandInFixture.UnlockedService()
        Dim own = service.SignatureTrackPackage("1Z98765F0312345678")
        Assert.True(own.TransactionSuccessful, own.TransactionErrorMessage)
        Assert.Equal("M LOPEZ", own.PackageData.SignedForByName)
        Dim testOnly = service.SignatureTrackPackage("1Z12345E5991872040")
        Assert.False(testOnly.TransactionSuccessful)
        Assert.Equal("151018 INVALID TRACKING NUMBER", testOnly.TransactionErrorCode & " " & testOnly.TransactionErrorMessage)
    End Sub

    <Fact>
    Public Sub PredefinedRequestsTrackTheirOwnNumbers()
        Dim service = StandInFixture.UnlockedService()
        Dim results = {service.PreDefinedSignatureTrackTestRequest1(), service.PreDefinedSignatureTrackTestRequest2(),
                       service.PreDefinedSignatureTrackTestRequest3(), service.PreDefinedSignatureTrackTestRequest4()}
        Assert.All(results, Sub(r) Assert.True(r.TransactionSuccessful, r.TransactionErrorMessage))
        Assert.Equal({"1Z12345E5991872040 D", "1Z12345E0390105056 D", "1Z12345E0290424025 I", "1Z12345E0194845039 D"},
                     results.Select(Function(r) r.PackageData.TrackingNumber & " " & r.PackageData.ActivityInformation.StatusCode))
    End Sub

    <Fact>
    Public Sub CodAndUndeliveredPackages()
        Dim service = StandInFixture.UnlockedService()
        ' Numbers in the reply read the same where the culture writes a comma for the decimal point.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Dim cod As Package, delivered As SignatureTrackingResponse
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            cod = service.SignatureTrackPackageTestRequest("1Z12345E0390105056").PackageData
            delivered = service.SignatureTrackPackageTestRequest("1Z12345E5991872040")
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal({5.5D, 5.5D}, {delivered.ShipmentData.Weight, delivered.PackageData.Weight})
        Assert.True(cod.CODInformation.CODFlag)
        Assert.Equal("PAID", cod.CODInformation.PaidStatus)
        Assert.Equal(125.4D, cod.CODInformation.MonetaryValue)
        Assert.Equal(UPSSignatureTrackingService.CurrencyCodes.CAD, cod.CODInformation.CurrencyCode)
        Assert.Equal("C-3921", cod.CODInformation.ControlNumber)
        Assert.Equal(0D, cod.Weight)

        Dim late = service.SignatureTrackPackageTestRequest("1Z12345E0290424025").PackageData
        Assert.Equal("20261211 143000", late.ReScheduledDeliveryDate & " " & late.ReScheduledDeliveryTime)
        Assert.Equal("1200 HARBOR WAY|||BALTIMORE|MD|21230|US", StandInFixture.Lines(late.RTSInformation))
        Assert.False(late.ProofOfDeliverySignatureImageFoundFlag)
        Assert.Null(late.ProofOfDeliverySignatureImage)
        Assert.False(late.CODInformation.CODFlag)
    End Sub

    <Fact>
    Public Sub ErrorPathsAndWarnings()
        Dim service = StandInFixture.UnlockedService()
        service.UPSPassword = "wrong"
        Dim refused = service.SignatureTrackPackageTestRequest("1Z12345E5991872040")
        Assert.False(refused.TransactionSuccessful)
        Assert.Equal("250002 INVALID AUTHENTICATION INFORMATION.", refused.TransactionErrorCode & " " & refused.TransactionErrorMessage)
        service.UPSPassword = "p&ss"
        service.UPSUserID = "José"  ' more bytes in UTF-8 than characters: the server still reads the whole body
        Dim accented = service.SignatureTrackPackageTestRequest("1Z12345E5991872040")
        Assert.Equal("250002 INVALID AUTHENTICATION INFORMATION.", accented.TransactionErrorCode & " " & accented.TransactionErrorMessage)
        service.UPSUserID = "standin-user"

        Dim twoPackages = service.SignatureTrackPackageTestRequest("1Z12345E6605272243")
        Assert.False(twoPackages.TransactionSuccessful)
        Assert.Equal("MULTIPLE PACKAGES FOUND IN UPS RESPONSE", twoPackages.TransactionErrorMessage)

        fixture.StandIn.Stop()
        Try
            Dim unreachable = service.SignatureTrackPackageTestRequest("1Z12345E5991872040")
            Assert.False(unreachable.TransactionSuccessful)
            Assert.Equal("ERROR COMMUNICATING WITH UPS", unreachable.TransactionErrorMessage)
        Finally
            fixture.StandIn.Start()
        End Try

        Dim warned = service.SignatureTrackPackageTestRequest("1Z12345E0194845039")
        Assert.True(warned.TransactionSuccessful, warned.TransactionErrorMessage)
        Assert.Equal("Tracking data may be incomplete", warned.TransactionWarningMessage)
    End Sub

    <Fact>
    Public Sub ConnectionSettingsReachTheRequest()
        Dim service = StandInFixture.UnlockedService()
        Dim track = Function() service.SignatureTrackPackageTestRequest("1Z12345E5991872040")
        Try
            service.ConnectionTimeout = 5
            track()
            Assert.Equal(5000, TrackingStandIn.LastRequest.Timeout)
            service.ConnectionTimeout = 100
            service.ConnectionTimeout = 4
            service.ConnectionTimeout = 101
            track()
            Assert.Equal(100000, TrackingStandIn.LastRequest.Timeout)

            service.ProxyEnabled = True
            Assert.Equal("PROXY ID IS REQUIRED WHEN PROXY IS ENABLED", track().TransactionErrorMessage)
            service.ProxyID = "proxy-user"
            Assert.Equal("PROXY PASSWORD IS REQUIRED WHEN PROXY IS ENABLED", track().TransactionErrorMessage)
            service.ProxyPassword = "proxy-secret"
            Assert.Equal("PROXY ADDRESS IS REQUIRED", track().TransactionErrorMessage)
            service.ProxyAddress = "http://localhost"  ' as ProxyAddress documents it, with the scheme
            service.ProxyPort = 3128
            service.ProxyDomain = "OFFICE"
            track()
            Dim proxy = DirectCast(TrackingStandIn.LastRequest.Proxy, Net.WebProxy)
            Assert.Equal(New Uri("http://localhost:3128/"), proxy.Address)
            Dim credential = DirectCast(proxy.Credentials, Net.NetworkCredential)
            Assert.Equal("proxy-user proxy-secret OFFICE", String.Join(" ", credential.UserName, credential.Password, credential.Domain))
        Finally
            service.ConnectionTimeout = 60
            service.ProxyEnabled = False
            service.ProxyID = ""
            service.ProxyPassword = ""
            service.ProxyAddress = ""
            service.ProxyPort = 0
            service.ProxyDomain = ""
        End Try
    End Sub

    <Fact>
    Public Sub EscapedCredentialsStayTheSameOnEveryCall()
        Dim service = StandInFixture.UnlockedService()
        Assert.True(service.SignatureTrackPackageTestRequest("1Z12345E5991872040").TransactionSuccessful)
        Assert.True(service.SignatureTrackPackageTestRequest("1Z12345E5991872040").TransactionSuccessful)
        Assert.Equal("p&ss", service.UPSPassword)
    End Sub

End Class
