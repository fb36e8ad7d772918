''' <summary>
''' Starts the stand-in for the UPS Tracking servers once for the tests of the "stand-in" collection.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public ReadOnly StandIn As New TrackingStandIn

    Public Sub New()
        StandIn.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StandIn.Stop()
    End Sub

    ''' <summary>
    ''' A service behind the licence check: the test's own call sets the licence manager's private state
    ''' to unlocked (no key is made). It holds the stand-in's account.
    ''' </summary>
    Public Shared Function UnlockedService() As UPSSignatureTrackingService
        Dim service As New UPSSignatureTrackingService
        Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim manager As Object = GetType(UPSSignatureTrackingService).GetField("m_LicenseManager", Hidden).GetValue(service)
        manager.GetType().GetField("m_IsUnlocked", Hidden).SetValue(manager, True)
        manager.GetType().GetField("m_IsTrial", Hidden).SetValue(manager, False)
        service.UPSUserID = "standin-user"
        service.UPSPassword = "p&ss"
        service.UPSAccessLicenseNumber = "4C8A1E2B3D5F6A7B"
        Return service
    End Function

    Public Shared Function Lines(ByVal address As _AddressBase) As String
        Return String.Join("|", address.AddressLine1, address.AddressLine2, address.AddressLine3, address.City,
                           address.StateProvince, address.PostalCode, address.CountryCode)
    End Function
End Class

<CollectionDefinition("stand-in")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class
