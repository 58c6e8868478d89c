''' <summary>
''' Carries a set of settings values as plain properties, each backed by one private field with a
''' default and no validation. Yes/no style settings use two different types: some are Char and some
''' are String, both defaulting to "N". Code that reads them must compare against the matching type,
''' a Char against "N"c and a String against "N". Numeric settings read zero until assigned.
''' </summary>
Public Class RadiologyParameterDTO

    Private _MH_CODE As String = ""
    Private _RadioOutlet As String = ""
    ''' <summary>
    ''' These three flags are Char, so each holds exactly one character, such as "Y" or "N".
    ''' </summary>
    Private _ResultVeriRequired As Char = "N"
    Private _orderAcceptenceRequResultEntry As Char = "N"
    Private _ResultDelimarkingOnResultPrint As Char = "N"
    ''' <summary>
    ''' Unlike the Char flags above, this one and the other "N"-defaulted flags below are Strings,
    ''' so they can hold multi-character values and can be set to Nothing.
    ''' </summary>
    Private _ShowChargesEntryInAppointment As String = "N"
    ''' <summary>
    ''' Integer with no initializer, so it reads 0 until set; nothing here rejects a negative value.
    ''' </summary>
    Private _QueryBackDays As Integer


    Private _ShowProcedure As String = "N"
    Private _DefaultBillingCounter As String = ""
    Private _ShowDrWise As String = "N"
    Private _CallPatient As String = "N"
    ''' <summary>
    ''' The only String field here without an initializer, so CallMode on a new instance returns
    ''' Nothing rather than an empty string, and callers must check it before calling string methods
    ''' on it.
    ''' </summary>
    Private _CallMode As String

    ''' <summary>
    ''' A Double starting at 0; this class fixes no unit for it, so the code that writes it and the
    ''' code that reads it must agree on one.
    ''' </summary>
    Private _AutosaveResultInterval As Double
    Private _HideRadiologyImpression As String = "N"


#Region "Property Decleration"

    Public Property MH_CODE As String
        Get
            Return _MH_CODE
        End Get
        Set(value As String)
            _MH_CODE = value
        End Set
    End Property

    Public Property RadioOutlet As String
        Get
            Return _RadioOutlet
        End Get
        Set(value As String)
            _RadioOutlet = value
        End Set
    End Property

    Public Property ResultVeriRequired As Char
        Get
            Return _ResultVeriRequired
        End Get
        Set(value As Char)
            _ResultVeriRequired = value
        End Set
    End Property

    Public Property orderAcceptenceRequResultEntry As Char
        Get
            Return _orderAcceptenceRequResultEntry
        End Get
        Set(value As Char)
            _orderAcceptenceRequResultEntry = value
        End Set
    End Property

    Public Property ResultDelimarkingOnResultPrint As Char
        Get
            Return _ResultDelimarkingOnResultPrint
        End Get
        Set(value As Char)
            _ResultDelimarkingOnResultPrint = value
        End Set
    End Property

    Public Property ShowChargesEntryInAppointment As String
        Get
            Return _ShowChargesEntryInAppointment
        End Get
        Set(value As String)
            _ShowChargesEntryInAppointment = value
        End Set
    End Property

    Public Property QueryBackDays As Integer
        Get
            Return _QueryBackDays
        End Get
        Set(value As Integer)
            _QueryBackDays = value
        End Set
    End Property

    Public Property ShowProcedure As String
        Get
            Return _ShowProcedure
        End Get
        Set(value As String)
            _ShowProcedure = value
        End Set
    End Property

    Public Property DefaultBillingCounter As String
        Get
            Return _DefaultBillingCounter
        End Get
        Set(value As String)
            _DefaultBillingCounter = value
        End Set
    End Property

    Public Property ShowDrWise As String
        Get
            Return _ShowDrWise
        End Get
        Set(value As String)
            _ShowDrWise = value
        End Set
    End Property

    Public Property CallPatient As String
        Get
            Return _CallPatient
        End Get
        Set(value As String)
            _CallPatient = value
        End Set
    End Property

    Public Property CallMode As String
        Get
            Return _CallMode
        End Get
        Set(value As String)
            _CallMode = value
        End Set
    End Property

    Public Property AutosaveResultInterval As Double
        Get
            Return _AutosaveResultInterval
        End Get
        Set(value As Double)
            _AutosaveResultInterval = value
        End Set
    End Property

    Public Property HideRadiologyImpression As String
        Get
            Return _HideRadiologyImpression
        End Get
        Set(value As String)
            _HideRadiologyImpression = value
        End Set
    End Property

#End Region

End Class
