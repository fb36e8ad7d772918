''' <summary>
''' Holds a postal address as plain strings: three address lines, city, state or province, postal
''' code and country code, each starting as "". Code in the assembly sets the Friend fields, and
''' callers read them through read-only properties. _ActivityBase inherits it, so each activity
''' record also carries the address where it happened.
''' </summary>
Public Class _AddressBase

    Friend Line1Text As String = ""
    Friend Line2Text As String = ""
    Friend Line3Text As String = ""
    Friend CityText As String = ""
    Friend StateText As String = ""
    Friend PostalText As String = ""
    Friend CountryText As String = ""

    Public ReadOnly Property CountryCode() As String
        Get
            Return CountryText
        End Get
    End Property

    Public ReadOnly Property PostalCode() As String
        Get
            Return PostalText
        End Get
    End Property

    Public ReadOnly Property StateProvince() As String
        Get
            Return StateText
        End Get
    End Property

    Public ReadOnly Property City() As String
        Get
            Return CityText
        End Get
    End Property

    Public ReadOnly Property AddressLine3() As String
        Get
            Return Line3Text
        End Get
    End Property

    Public ReadOnly Property AddressLine2() As String
        Get
            Return Line2Text
        End Get
    End Property

    Public ReadOnly Property AddressLine1() As String
        Get
            Return Line1Text
        End Get
    End Property

End Class
