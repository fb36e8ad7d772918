''' <summary>
''' Holds shipment-level tracking data: the reference numbers, the total weight and its unit code,
''' the service code and description, an identification number, and the pickup and scheduled
''' delivery date and time. Dates and times are kept as unparsed strings that start as "", and the
''' weight starts at zero. The reference array starts empty rather than Nothing, and
''' ReferenceNumbers returns that same array, not a copy, so a change to an element is seen here as
''' well. Package keeps similar weight and reference fields for each single package.
''' </summary>
Public Class _ShipmentDetail

    Friend ReferenceNumberItems As ReferenceNumberRecord() = New ReferenceNumberRecord() {}
    Friend ShipmentWeightAmount As Decimal = Decimal.Zero
    Friend ShipmentWeightUnitCode As String = ""
    Friend ServiceCodeText As String = ""
    Friend ServiceDescriptionText As String = ""
    Friend IdentificationNumberText As String = ""
    Friend PickUpDateText As String = ""
    Friend ScheduledDateText As String = ""
    Friend ScheduledTimeText As String = ""

    Public ReadOnly Property PickUpDate() As String
        Get
            Return PickUpDateText
        End Get
    End Property

    Public ReadOnly Property ScheduledDeliveryTime() As String
        Get
            Return ScheduledTimeText
        End Get
    End Property

    Public ReadOnly Property ScheduledDeliveryDate() As String
        Get
            Return ScheduledDateText
        End Get
    End Property

    Public ReadOnly Property WeightUnitOfMeasure() As String
        Get
            Return ShipmentWeightUnitCode
        End Get
    End Property

    Public ReadOnly Property Weight() As Decimal
        Get
            Return ShipmentWeightAmount
        End Get
    End Property

    Public ReadOnly Property ReferenceNumbers() As ReferenceNumberRecord()
        Get
            Return ReferenceNumberItems
        End Get
    End Property

    Public ReadOnly Property IdentificationNumber() As String
        Get
            Return IdentificationNumberText
        End Get
    End Property

    Public ReadOnly Property ServiceDescription() As String
        Get
            Return ServiceDescriptionText
        End Get
    End Property

    Public ReadOnly Property ServiceCode() As String
        Get
            Return ServiceCodeText
        End Get
    End Property

End Class
