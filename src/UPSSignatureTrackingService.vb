Public Class UPSSignatureTrackingService

#Region " Constants "
    Private Const RegistryPath As String = "SOFTWARE\UPSSignatureTrackingTool" + "\" + "Settings"
    Private Const HashAddition As String = "YOUR_HASH_ADDITION_BASE64"
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Initializes an Instance of the  Class
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Me.m_AccessLicense = New AccessLicense()
        Me.m_LicenseManager = New LicenseManager(UPSSignatureTrackingService.HashAddition, UPSSignatureTrackingService.RegistryPath)
        Me.m_SignatureTrackingClient = New SignatureTrackingClient
        Me.m_Version = ShippingUtilities.GetAssemblyVersion()
        Me.m_PodLetterPrinter = New PodLetterPrinter
    End Sub
#End Region

#Region " Printer Functionality "

    ''' <summary>
    ''' Gets List of Available Printers on the system
    ''' </summary>
    ''' <returns>Returns string array containing list of printers</returns>
    ''' <remarks></remarks>
    Public Function GetListOfAvailablePrinters() As String()
        Return Me.m_PodLetterPrinter.GetInstalledPrinters()
    End Function

    ''' <summary>
    ''' Removes the default Printer Assignement
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UnAssignPrinter()
        Me.m_PodLetterPrinter.AssignedPrinter = ""
    End Sub

    ''' <summary>
    ''' Assigns Printer using the Name of the Printer
    ''' </summary>
    ''' <param name="PrinterNameToAssign">Printer Name to assign</param>
    ''' <remarks></remarks>
    Public Sub AssignPrinter(ByVal PrinterNameToAssign As String)
        Me.m_LicenseManager.RefreshLicenseState()
        Me.m_PodLetterPrinter.AssignedPrinter = PrinterNameToAssign
    End Sub

    ''' <summary>
    ''' Boolean flag indicating if the printer is valid or not
    ''' </summary>
    ''' <value></value>
    ''' <returns>Returns true is printer is valid</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsAssignedPrinterValid() As Boolean
        Get
            Return Me.m_PodLetterPrinter.IsAssignedPrinterValid
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the assigned printer
    ''' </summary>
    ''' <value></value>
    ''' <returns>Name of the assigned printer</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property GetAssignedPrinterName() As String
        Get
            Return Me.m_PodLetterPrinter.GetAssignedPrinterName
        End Get
    End Property

    ''' <summary>
    ''' Returns true is Printer is assigned
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsPrinterAssigned() As Boolean
        Get
            Return Me.m_PodLetterPrinter.IsPrinterAssigned
        End Get
    End Property

    ''' <summary>
    ''' Generates Proof of Delivery letter and returns a bitmap as REF parameter
    ''' </summary>
    ''' <param name="SignatureTrackingResponse">Provide the SignatureTrackingResponse object received from the TrackPackage Transaction</param>
    ''' <param name="ErrorMessage">Returns an error message if an error is reported during execution</param>
    ''' <param name="TargetBitmap">Returns the Bitmap used for printing or conversion</param>
    ''' <returns>Returns True if POD Letter generation is successful</returns>
    ''' <remarks>UNLICENSED</remarks>
    Public Function GeneratePODLetter(ByVal SignatureTrackingResponse As SignatureTrackingResponse, _
                                      ByRef TargetBitmap As System.Drawing.Bitmap, _
                                      ByRef ErrorMessage As String) As Boolean


        Return Me.m_PodLetterPrinter.RenderLetterBitmap(SignatureTrackingResponse, ErrorMessage, Me.m_LicenseManager, TargetBitmap)


    End Function
    ''' <summary>
    ''' Generates Proof of Delivery letter and prints it to the assigned printer
    ''' </summary>
    ''' <param name="SignatureTrackingResponse">Provide the SignatureTrackingResponse object received from the TrackPackage Transaction</param>
    ''' <param name="ErrorMessage">Returns an error message if an error is reported during execution</param>
    ''' <returns>Returns True if POD Letter generation is successful</returns>
    ''' <remarks>LICENSED</remarks>
    Public Function GeneratePODLetter(ByVal SignatureTrackingResponse As SignatureTrackingResponse, _
                                      ByRef ErrorMessage As String) As Boolean

        Return Me.m_PodLetterPrinter.PrintLetter(SignatureTrackingResponse, ErrorMessage, Me.m_LicenseManager)
    End Function


    ''' <summary>
    ''' Returns the UPS banner image required for POD Letter generation
    ''' </summary>
    ''' <value></value>
    ''' <returns>Returns an System.Drawing.Image type object containing the UPS Banner image</returns>
    ''' <remarks>UNLICENSED PROPERTY</remarks>
    Public ReadOnly Property GetUPSBannerImage() As System.Drawing.Image
        Get
            Return Me.m_PodLetterPrinter.UPSBannerImage
        End Get
    End Property

    ''' <summary>
    ''' Returns the UPS logo image required for POD Letter generation
    ''' </summary>
    ''' <value></value>
    ''' <returns>Returns an System.Drawing.Image type object containing the UPS logo image</returns>
    ''' <remarks>UNLICENSED PROPERTY</remarks>
    Public ReadOnly Property GetUPSLogoImage() As System.Drawing.Image
        Get
            Return Me.m_PodLetterPrinter.UPSLogoImage
        End Get
    End Property


#End Region


#Region " Tracking Functionality "
    ''' <summary>
    ''' SignatureTrackPackage function
    ''' </summary>
    ''' <param name="TrackingNumber">Enter the Tracking Number from which detailed shipment information is retrieved.</param>
    ''' <returns>SignatureTrackingResponse object</returns>
    ''' <remarks></remarks>
    Public Function SignatureTrackPackage( _
                        ByVal TrackingNumber As String) As SignatureTrackingResponse
        Return Me.m_SignatureTrackingClient.TrackSignature( _
                    TrackingNumber, Me.m_AccessLicense, Me.m_LicenseManager, False)
    End Function
    ''' <summary>
    ''' SignatureTrackPackageTestRequest function
    ''' </summary>
    ''' <returns>SignatureTrackingResponse object</returns>
    ''' <remarks></remarks>
    Public Function SignatureTrackPackageTestRequest( _
                        ByVal TrackingNumber As String) As SignatureTrackingResponse
        Return Me.m_SignatureTrackingClient.TrackSignature( _
                    TrackingNumber, Me.m_AccessLicense, Me.m_LicenseManager, True)
    End Function
    ''' <summary>
    ''' PreDefinedSignatureTrackTestRequest1 function
    ''' </summary>
    ''' <returns>SignatureTrackingResponse object</returns>
    ''' <remarks></remarks>
    Public Function PreDefinedSignatureTrackTestRequest1() As SignatureTrackingResponse
        Return Me.m_SignatureTrackingClient.TrackSignature( _
                    "1Z12345E5991872040", Me.m_AccessLicense, Me.m_LicenseManager, True)
    End Function
    ''' <summary>
    ''' PreDefinedSignatureTrackTestRequest2 function
    ''' </summary>
    ''' <returns>SignatureTrackingResponse object</returns>
    ''' <remarks></remarks>
    Public Function PreDefinedSignatureTrackTestRequest2() As SignatureTrackingResponse
        Return Me.m_SignatureTrackingClient.TrackSignature( _
                    "1Z12345E0390105056", Me.m_AccessLicense, Me.m_LicenseManager, True)
    End Function
    ''' <summary>
    ''' PreDefinedSignatureTrackTestRequest3 function
    ''' </summary>
    ''' <returns>SignatureTrackingResponse object</returns>
    ''' <remarks></remarks>
    Public Function PreDefinedSignatureTrackTestRequest3() As SignatureTrackingResponse
        Return Me.m_SignatureTrackingClient.TrackSignature( _
                    "1Z12345E0290424025", Me.m_AccessLicense, Me.m_LicenseManager, True)
    End Function
    ''' <summary>
    ''' PreDefinedSignatureTrackTestRequest4 function
    ''' </summary>
    ''' <returns>SignatureTrackingResponse object</returns>
    ''' <remarks></remarks>
    Public Function PreDefinedSignatureTrackTestRequest4() As SignatureTrackingResponse
        Return Me.m_SignatureTrackingClient.TrackSignature( _
                    "1Z12345E0194845039", Me.m_AccessLicense, Me.m_LicenseManager, True)
    End Function

#End Region

#Region " Properties "
    ''' <summary>
    ''' Get the current version of this control
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As String
        Get
            Return Me.m_Version
        End Get
    End Property

    ''' <summary>
    ''' Validates the given unlock key, or a trial key stored on the host system, to determine if the library can generate tracking requests.
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <remarks></remarks>
    Public Function UnlockComponent(ByVal Key As String) As Boolean
        Return Me.m_LicenseManager.ValidateUnlockKey(Key)
    End Function

    ''' <summary>
    ''' If the library has been unlocked, the property will return TRUE, otherwise it will return FALSE.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property IsUnlocked() As Boolean
        Get
            Return Me.m_LicenseManager.IsDLLUnlocked
        End Get
    End Property

    Public Enum CurrencyCodes

        USD = 0 'United States Dollar 
        DIN = 1 'Algeria, Dinar 
        ADP = 2 'Andorra, Peseta 
        AUD = 3 'Australia, Dollar 
        ATS = 4 'Austria, Schilling 
        PTE = 5 'Azores, Escudo 
        BHD = 6 'Bahrain, Dinar 
        BEF = 7 'Belgium, Franc 
        XOF = 8 'Benin, CFA Franc BCEAO 
        BAD = 9 'Bosnia and Herzegovina, Dinar 
        BWP = 10 'Botswana, Pula 
        BND = 11 'Brunei, Dollar 
        BIF = 12 'Burundi, Franc 
        RIE = 13 'Cambodia, Riel 
        XAF = 14 'Cameroon, CFA Franc BEAC 
        CAD = 15 'Canada, Dollar 
        PES = 16 'Canary Islands, Peseta 
        CVE = 17 'Cape Verde, Escudo 
        DOL = 18 'Central African Republic, CFA Franc BEAC 
        GBP = 19 'Channel Islands (United Kingdom) 
        NZD = 20 'Chatham Islands (New Zealand), Dollar 
        HRK = 21 'Croatia, Kuna 
        CYP = 22 'Cyprus, Pound 
        CSK = 23 'Czech Republic, Koruna 
        ZRN = 24 'Democratic Republic of Congo (Kinshasa), Zaire 
        DKK = 25 'Denmark, Krone 
        DJF = 26 'Djibouti, Franc 
        EGP = 27 'Egypt, Pound 
        ETB = 28 'Ethiopia, Birr 
        FJD = 29 'Fiji, Dollar 
        FIM = 30 'Finland, Markka 
        FRF = 31 'France, Franc 
        XPF = 32 'French Polynesia, CFP Franc 
        GMD = 33 'Gambia, Dalasi 
        DEM = 34 'Germany, Mark 
        GIP = 35 'Gibraltar, Pound 
        GRD = 36 'Greece, Drachma 
        GNF = 37 'Guinea, Franc 
        NLG = 38 'Holland (Netherlands), Guilder 
        HKD = 39 'Hong Kong, Dollar 
        HUF = 40 'Hungary, Forint 
        ISK = 41 'Iceland, Krona 
        INR = 42 'India, Rupee 
        IRR = 43 'Iran, Rial 
        ITL = 44 'Italy, Lira 
        JPY = 45 'Japan, Yen 
        JOD = 46 'Jordan, Dinar 
        KWD = 47 'Kuwait, Dinar 
        LSL = 48 'Lesotho, Loti, Rand 
        LRD = 49 'Liberia, Dollar 
        CHF = 50 'Liechtenstein (Switzerland [of] Franc) 
        LUF = 51 'Luxembourg, Franc 
        MOP = 52 'Macau, Pataca 
        MGF = 53 'Madagascar, Franc 
        MWK = 54 'Malawi, Kwacha 
        MYR = 55 'Malaysia, Ringgit 
        MVR = 56 'Maldives, Rufiyaa 
        MTL = 57 'Malta, Lira 
        MXP = 58 'Mexico, Peso 
        MAD = 59 'Morocco, Dirham 
        MZM = 60 'Mozambique, Metical 
        ZAR = 61 'Namibia, South African Rand 
        NGN = 62 'Nigeria, Naira 
        KPW = 63 'North Korea, Won 
        UKL = 64 'Northern Ireland (United Kingdom) 
        NOK = 65 'Norway, Krone 
        OMR = 66 'Oman, Rial 
        PGK = 67 'Papua New Guinea, Kina 
        QAR = 68 'Qatar, Rial 
        IEP = 69 'Republic of Ireland, Pound 
        YER = 70 'Republic of Yemen, Rial 
        RWF = 71 'Rwanda, Franc 
        SAR = 72 'Saudi Arabia, Rial 
        YUN = 73 'Serbia and Montenegro, Dinar 
        SCR = 74 'Seychelles, Rupee 
        SLL = 75 'Sierra Leone, Leone 
        SGD = 76 'Singapore, Dollar 
        SBD = 77 'Solomon Islands, Dollar 
        ESP = 78 'Spain, Peseta 
        SDP = 79 'Sudan, Pound 
        SZL = 80 'Swaziland, Lilangeni 
        SEK = 81 'Sweden, Krona 
        SYP = 82 'Syria, Pound 
        XWD = 83 'Tanzania, African Development Bank Unit of Account 
        XZS = 84 'Tasmania (Australia), European Currency Unit 
        XHB = 85 'Tehran (Iran, International Bank), euro 
        XOP = 86 'Togo, CFA Franc BCEAO 
        UGS = 87 'Uganda, Shilling 
        AED = 88 'United Arab Emirates, Dirham 
        VUV = 89 'Vanuatu, Vatu 
        IXL = 90 'Venezuela, International Letter 
        WSX = 91 'Western Samoa, Tala 
        ZMK = 92 'Zambia.,Kwacha 

    End Enum

    ''' <summary>
    ''' Ensure your authentication information has been entered
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property UPSPassword() As String
        Get
            Return Me.m_AccessLicense.UPSPassword
        End Get
        Set(ByVal Value As String)
            Me.m_AccessLicense.UPSPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Ensure your authentication information has been entered
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property UPSUserID() As String
        Get
            Return Me.m_AccessLicense.UPSUserID
        End Get
        Set(ByVal Value As String)
            Me.m_AccessLicense.UPSUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' Ensure your authentication information has been entered
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property UPSAccessLicenseNumber() As String
        Get
            Return Me.m_AccessLicense.UPSAccessLicenseNumber
        End Get
        Set(ByVal Value As String)
            Me.m_AccessLicense.UPSAccessLicenseNumber = Value
        End Set
    End Property

#Region " Connection Properties "

    ''' <summary>
    ''' Controls the timeout period of the Tracking request in seconds (between  5 to 100 seconds)
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ConnectionTimeout() As Integer
        Get
            Return CInt(ShippingUtilities.RequestTimeoutMs / 1000)
        End Get
        Set(ByVal Value As Integer)
            If Not IsNothing(Value) AndAlso Value >= 5 AndAlso Value <= 100 Then
                ShippingUtilities.RequestTimeoutMs = Value * 1000
            End If
        End Set
    End Property

    ''' <summary>
    ''' Integer value representing the port number used for proxy
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ProxyPort() As Integer
        Get
            Return ShippingUtilities.ProxySettings.ProxyPort
        End Get
        Set(ByVal Value As Integer)
            ShippingUtilities.ProxySettings.ProxyPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Password to be used for Proxy Authentication if used
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ProxyPassword() As String
        Get
            Return ShippingUtilities.ProxySettings.ProxyPassword
        End Get
        Set(ByVal Value As String)
            ShippingUtilities.ProxySettings.ProxyPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Login ID to be used for Proxy Authentication if used
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ProxyID() As String
        Get
            Return ShippingUtilities.ProxySettings.ProxyID
        End Get
        Set(ByVal Value As String)
            ShippingUtilities.ProxySettings.ProxyID = Value
        End Set
    End Property

    ''' <summary>
    ''' Enables or disables Proxy support
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ProxyEnabled() As Boolean
        Get
            Return ShippingUtilities.ProxySettings.ProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            ShippingUtilities.ProxySettings.ProxyEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Proxy Domain to be used if used
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ProxyDomain() As String
        Get
            Return ShippingUtilities.ProxySettings.ProxyDomain
        End Get
        Set(ByVal Value As String)
            ShippingUtilities.ProxySettings.ProxyDomain = Value
        End Set
    End Property

    ''' <summary>
    ''' Complete address for the http Proxy (including the the protocol http://) 
    ''' http://proxy.example
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property ProxyAddress() As String
        Get
            Return ShippingUtilities.ProxySettings.ProxyAddress
        End Get
        Set(ByVal Value As String)
            ShippingUtilities.ProxySettings.ProxyAddress = Value
        End Set
    End Property


#End Region

#End Region

#Region " Internal members declaration and initialization "
    Private m_AccessLicense As AccessLicense
    Private m_LicenseManager As LicenseManager
    Private m_PodLetterPrinter As PodLetterPrinter
    Private m_SignatureTrackingClient As SignatureTrackingClient
    Private m_Version As String

#End Region

End Class
