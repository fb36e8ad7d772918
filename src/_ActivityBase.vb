''' <summary>
''' Describes one tracking event: the location code and description, the date and time, and the
''' status code and description. It inherits the address lines, city, state, postal code and country
''' from _AddressBase. Every value is kept as an unparsed string that starts as "", is set through
''' Friend fields inside the assembly, and is read through public read-only properties.
''' </summary>
Public Class _ActivityBase
    Inherits _AddressBase

    Friend LocationDescText As String = "" 'Location Description
    Friend LocationCodeText As String = "" 'Location Code
    Friend ActivityDateText As String = "" 'Activity Date
    Friend ActivityTimeText As String = "" 'Activity Time
    Friend StatusCodeText As String = "" 'Status Code
    Friend StatusDescText As String = "" 'Status Description

    Public ReadOnly Property ActivityDate() As String
        Get
            Return ActivityDateText
        End Get
    End Property

    Public ReadOnly Property ActivityTime() As String
        Get
            Return ActivityTimeText
        End Get
    End Property

    Public ReadOnly Property StatusDescription() As String
        Get
            Return StatusDescText
        End Get
    End Property

    Public ReadOnly Property StatusCode() As String
        Get
            Return StatusCodeText
        End Get
    End Property

    Public ReadOnly Property LocationCode() As String
        Get
            Return LocationCodeText
        End Get
    End Property

    Public ReadOnly Property LocationDescription() As String
        Get
            Return LocationDescText
        End Get
    End Property

End Class
