<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ServiceTests

    <Fact>
    Public Sub ServiceStartsWithVersionAndImages()
        Dim service As New UPSSignatureTrackingService
        Assert.Equal("1.0", service.Version)
        Assert.Equal(New Size(43, 53), service.GetUPSLogoImage.Size)
        Assert.Equal(New Size(229, 11), service.GetUPSBannerImage.Size)
        Assert.NotSame(service.GetUPSLogoImage, service.GetUPSLogoImage)
        Assert.NotSame(service.GetUPSBannerImage, service.GetUPSBannerImage)
    End Sub

    <Fact>
    Public Sub UnlockingRefusesEveryKey()
        Dim service As New UPSSignatureTrackingService
        For Each key As String In {"abc_def", "", Nothing}
            Assert.False(service.UnlockComponent(key))
            Assert.False(service.IsUnlocked)
        Next
    End Sub

    <Fact>
    Public Sub TrackingIsRefusedBeforeAnythingIsSent()
        Dim service As New UPSSignatureTrackingService
        Dim expect = Sub(message As String, number As String)
                         Dim result = service.SignatureTrackPackageTestRequest(number)
                         Assert.False(result.TransactionSuccessful)
                         Assert.Equal(message, result.TransactionErrorMessage)
                     End Sub
        expect("INVALID TRACKING NUMBER", " ")
        expect("INVALID UPS USER ID IN LICENSE OBJECT", "1Z12345E5991872040")
        service.UPSUserID = "user"
        expect("INVALID UPS ACCESS LICENSE NUMBER IN LICENSE OBJECT", "1Z12345E5991872040")
        service.UPSAccessLicenseNumber = "licence"
        expect("INVALID UPS PASSWORD IN LICENSE OBJECT", "1Z12345E5991872040")
        service.UPSPassword = "password"
        expect("DLL HAS NOT BEEN UNLOCKED", "1Z12345E5991872040")
    End Sub

End Class
