''' <summary>
''' Holds the cash-on-delivery details of a package: the amount, its currency, the paid status, a
''' control number and a COD flag. Code in the same assembly sets the Friend fields directly, and
''' the public read-only properties expose them. Before anything is set, the amount is zero, the
''' currency is USD, both strings are empty and the flag is False.
''' </summary>
Public Class CashOnDelivery

    Friend MonetaryAmount As Decimal = Decimal.Zero
    Friend CurrencyUnit As UPSSignatureTrackingService.CurrencyCodes = UPSSignatureTrackingService.CurrencyCodes.USD
    Friend PaidStatusText As String = ""
    Friend ControlNumberText As String = ""
    Friend CodFlagSet As Boolean = False

    Public ReadOnly Property CODFlag As Boolean
        Get
            Return CodFlagSet
        End Get
    End Property

    Public ReadOnly Property ControlNumber As String
        Get
            Return ControlNumberText
        End Get
    End Property

    Public ReadOnly Property PaidStatus As String
        Get
            Return PaidStatusText
        End Get
    End Property

    Public ReadOnly Property CurrencyCode As UPSSignatureTrackingService.CurrencyCodes
        Get
            Return CurrencyUnit
        End Get
    End Property

    Public ReadOnly Property MonetaryValue As Decimal
        Get
            Return MonetaryAmount
        End Get
    End Property

End Class
