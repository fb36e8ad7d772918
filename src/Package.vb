' Holds what is known about one tracked package: its current activity, weight, reference numbers,
' proof-of-delivery image and HTML letter with their found flags, signer, rescheduled delivery,
' return-to-sender address and COD details. Code in the assembly fills the Friend fields, and the
' public read-only properties hand out the stored objects and array themselves. Each nested object
' is created along with the package, so none of them is Nothing at the start; the signature image
' is the only exception.
Option Strict On

Public Class Package

    ''' <summary>
    ''' Because _ActivityBase inherits _AddressBase, this one object carries both the status of an
    ''' activity and the address fields of where it happened.
    ''' </summary>
    Friend ActivityInfo As _ActivityBase = New _ActivityBase

    Friend WeightAmount As Decimal = Decimal.Zero
    Friend WeightUnitCode As String = ""
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so readers can loop over
    ''' PackageReferenceNumbers until another array is assigned.
    ''' </summary>
    Friend ReferenceNumberList As ReferenceNumberRecord() = New ReferenceNumberRecord() {}

    Friend ImageCodeText As String = "" 'Image Format Code
    Friend ImageDescriptionText As String = "" 'Description for above code
    Friend HtmlLetterText As String = "" 'POD HTML File
    ''' <summary>
    ''' This field has no initializer, so it stays Nothing until it is assigned, while
    ''' SignatureImageFound starts as False.
    ''' </summary>
    Friend SignatureImageData As System.Drawing.Image
    Friend SignatureImageFound As Boolean = False
    Friend HtmlLetterFound As Boolean = False
    Friend TrackingNumberText As String = ""
    Friend SignedByNameText As String = ""
    Friend ReScheduledDateText As String = ""
    Friend ReScheduledTimeText As String = ""

    Friend RtsAddress As _AddressBase = New _AddressBase

    ''' <summary>
    ''' This property is Friend, so callers outside the assembly cannot see or set it; its value is
    ''' kept in the field declared below, which starts as False.
    ''' </summary>
    Friend Property ProcessedViaServiceTool As Boolean
        Get
            Return _processedViaServiceTool
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                _processedViaServiceTool = Value
            End If
        End Set
    End Property

    Private _processedViaServiceTool As Boolean = False

    ''' <summary>
    ''' Created with the package, so CODInformation returns this object and never Nothing unless the
    ''' field is replaced.
    ''' </summary>
    Friend CodDetails As CashOnDelivery = New CashOnDelivery

    Public ReadOnly Property CODInformation As CashOnDelivery
        Get
            Return CodDetails
        End Get
    End Property

    Public ReadOnly Property RTSInformation As _AddressBase
        Get
            Return RtsAddress
        End Get
    End Property

    Public ReadOnly Property ReScheduledDeliveryTime() As String
        Get
            Return ReScheduledTimeText
        End Get
    End Property

    Public ReadOnly Property ReScheduledDeliveryDate() As String
        Get
            Return ReScheduledDateText
        End Get
    End Property

    Public ReadOnly Property SignedForByName() As String
        Get
            Return SignedByNameText
        End Get
    End Property

    Public ReadOnly Property ProofOfDeliverySignatureImageFoundFlag() As Boolean
        Get
            Return SignatureImageFound
        End Get
    End Property

    Public ReadOnly Property ProofOfDeliverySignatureImage() As System.Drawing.Image
        Get
            Return SignatureImageData
        End Get
    End Property

    Public ReadOnly Property TrackingNumber() As String
        Get
            Return TrackingNumberText
        End Get
    End Property

    Public ReadOnly Property ProofOfDeliveryHTMLLetter() As String
        Get
            Return HtmlLetterText
        End Get
    End Property

    Public ReadOnly Property ProofOfDeliveryHTMLLetterFoundFlag() As Boolean
        Get
            Return HtmlLetterFound
        End Get
    End Property

    Public ReadOnly Property ImageFormatDescription() As String
        Get
            Return ImageDescriptionText
        End Get
    End Property

    Public ReadOnly Property ImageFormatCode() As String
        Get
            Return ImageCodeText
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored array itself, not a copy, so any element a caller changes is also changed
    ''' inside the package.
    ''' </summary>
    Public ReadOnly Property PackageReferenceNumbers() As ReferenceNumberRecord()
        Get
            Return ReferenceNumberList
        End Get
    End Property

    Public ReadOnly Property Weight As Decimal
        Get
            Return WeightAmount
        End Get
    End Property

    Public ReadOnly Property WeightUnitOfMeasure As String
        Get
            Return WeightUnitCode
        End Get
    End Property

    Public ReadOnly Property ActivityInformation As _ActivityBase
        Get
            Return ActivityInfo
        End Get
    End Property

End Class
