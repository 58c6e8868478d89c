''' <summary>
''' Carries reorder settings as a header plus item rows. The header has a date range, an untyped
''' category list and five threshold strings; the item rows are ReorderSettingsItemDto entries that
''' repeat the same five thresholds per item code. Neither class relates header thresholds to item
''' thresholds, so any defaulting between them is left to callers. Both lists start empty and are
''' handed out by reference, so callers add to them in place.
''' </summary>
Public Class ReorderSettingsDto

    ''' <summary>
    ''' Date fields that are never set hold Date.MinValue, so callers that must tell an unset range
    ''' from a set one compare against that value.
    ''' </summary>
    Private _ReorderFromDate As Date
    Private _ReorderToDate As Date
    ''' <summary>
    ''' ArrayList holds Object, so the reader must cast each element, and an element of an
    ''' unexpected type fails only at that cast.
    ''' </summary>
    Private _ReorderMedCat As ArrayList = New ArrayList
    ''' <summary>
    ''' Thresholds are strings, so numeric comparisons need a conversion: as text, "9" compares
    ''' greater than "10".
    ''' </summary>
    Private _ReorderMin As String = ""
    Private _ReorderMax As String = ""
    Private _ReorderRMin As String = ""
    Private _ReorderRMed As String = ""
    Private _ReorderRMax As String = ""
    Private _ReordeItem As List(Of ReorderSettingsItemDto) = New List(Of ReorderSettingsItemDto)

    Public Property ReorderFromDate() As Date
        Get
            Return _ReorderFromDate
        End Get
        Set(ByVal value As Date)
            _ReorderFromDate = value
        End Set
    End Property

    Public Property ReorderToDate() As Date
        Get
            Return _ReorderToDate
        End Get
        Set(ByVal value As Date)
            _ReorderToDate = value
        End Set
    End Property

    Public Property ReorderMedCat() As ArrayList

        Get
            Return _ReorderMedCat
        End Get
        Set(ByVal value As ArrayList)
            _ReorderMedCat = value
        End Set
    End Property

    Public Property ReorderMin() As String
        Get
            Return _ReorderMin
        End Get
        Set(ByVal value As String)
            _ReorderMin = value
        End Set
    End Property

    Public Property ReorderMax() As String
        Get
            Return _ReorderMax
        End Get
        Set(ByVal value As String)
            ' VB identifiers are case-insensitive, so _reorderMax names the same field as
            ' _ReorderMax.
            _reorderMax = value
        End Set
    End Property

    Public Property ReorderRMin() As String
        Get
            Return _ReorderRMin
        End Get
        Set(ByVal value As String)
            _ReorderRMin = value
        End Set
    End Property

    Public Property ReorderRMed() As String
        Get
            Return _ReorderRMed
        End Get
        Set(ByVal value As String)
            _ReorderRMed = value
        End Set
    End Property

    Public Property ReorderRMax() As String
        Get
            Return _ReorderRMax
        End Get
        Set(ByVal value As String)
            _ReorderRMax = value
        End Set

    End Property

    ''' <summary>
    ''' Assigning a new list replaces the old one entirely, so edits made afterwards to the previous
    ''' list no longer show up here.
    ''' </summary>
    Public Property ReordeItem() As List(Of ReorderSettingsItemDto)
        Get
            Return _ReordeItem
        End Get
        Set(ByVal value As List(Of ReorderSettingsItemDto))
            _ReordeItem = value
        End Set
    End Property
End Class


''' <summary>
''' One reorder threshold row keyed by ReorderItCode. Every value defaults to an empty string and is
''' stored exactly as assigned.
''' </summary>
Public Class ReorderSettingsItemDto
    Private _ReorderItCode As String = ""
    Private _ReorderMin As String = ""
    Private _ReorderMax As String = ""
    Private _ReorderRMin As String = ""
    Private _ReorderRMed As String = ""
    Private _ReorderRMax As String = ""

    Public Property ReorderItCode() As String
        Get
            Return _ReorderItCode
        End Get
        Set(ByVal value As String)
            _ReorderItCode = value
        End Set
    End Property

    Public Property ReorderMin() As String
        Get
            Return _ReorderMin
        End Get
        Set(ByVal value As String)
            _ReorderMin = value
        End Set
    End Property

    Public Property ReorderMax() As String
        Get
            Return _ReorderMax
        End Get
        Set(ByVal value As String)
            _reorderMax = value
        End Set
    End Property

    Public Property ReorderRMin() As String
        Get
            Return _ReorderRMin
        End Get
        Set(ByVal value As String)
            _ReorderRMin = value
        End Set
    End Property

    Public Property ReorderRMed() As String
        Get
            Return _ReorderRMed
        End Get
        Set(ByVal value As String)
            _ReorderRMed = value
        End Set
    End Property

    Public Property ReorderRMax() As String
        Get
            Return _ReorderRMax
        End Get
        Set(ByVal value As String)
            _ReorderRMax = value
        End Set
    End Property

End Class
