''' <summary>
''' Holds one parent record together with two lists of child objects, DisbillpayeeallocDto rows and
''' DisbillpayeeAdvanceDto entries. Scalar values are plain string properties, apart from the Date
''' DMD_DATE, and none of them is checked or derived from the lists. Both lists are created empty
''' with each new instance, so a caller can add items at once. The list properties return and accept
''' the List object itself rather than a copy.
''' </summary>
Public Class DisbillpayeeallocDtomast
    Private _DMD_DATE As Date
    ''' <summary>
    ''' These strings have no initializer and read as Nothing until set. The two lists are not
    ''' Nothing unless a caller assigns Nothing through their setters.
    ''' </summary>
    Private _DMN_ADVANCECH As String
    ''' <summary>
    ''' Each value and its FINAL counterpart, such as DMN_PTPAYABLE and DMN_FINALPTPAYABLE or
    ''' DMN_CREDIT and DMN_FINALCREDIT, is a separate field, and setting one does not update the
    ''' other.
    ''' </summary>
    Private _DMN_PTPAYABLE As String
    Private _DMN_FINALPTPAYABLE As String
    Private _DMN_CREDIT As String
    Private _DMN_FINALCREDIT As String
    Private _DMC_SLNO As String
    Private _DMC_CACR As String
    Private _MH_CODE As String
    Private _OSUSER As String
    Private _MACHINE As String
    ''' <summary>
    ''' DPN_TOTALAMT is not computed from the rows. With two rows whose DPN_CREDIT values are "100"
    ''' and "50", it keeps whatever string was last assigned until a caller writes "150" or another
    ''' total.
    ''' </summary>
    Private _DPN_TOTALAMT As String
    Private _DMC_ALLOCREMARKS As String
    ''' <summary>
    ''' DPNO is a separate property from DP_NO on each row; nothing copies one into the other.
    ''' </summary>
    Private _DPNO As String
    Private _DisbillpayeeallocList As New List(Of DisbillpayeeallocDto)
    Private _DisbillpayeeAdvance As New List(Of DisbillpayeeAdvanceDto)
    ''' <summary>
    ''' The CH and CR pairs for sales tax and cess are held separately, and no balance between them
    ''' is checked.
    ''' </summary>
    Private _DMN_SALESTAXCH As String
    Private _DMN_SALESTAXCR As String
    Private _DMN_CESSCH As String
    Private _DMN_CESSCR As String
    Private _DMC_INSCLAIM As String

    Public Property DMD_DATE() As Date
        Get
            Return _DMD_DATE
        End Get
        Set(ByVal value As Date)
            _DMD_DATE = value
        End Set
    End Property
    Public Property DMN_ADVANCECH() As String
        Get
            Return _DMN_ADVANCECH
        End Get
        Set(ByVal value As String)
            _DMN_ADVANCECH = value
        End Set
    End Property
    Public Property DMN_PTPAYABLE() As String
        Get
            Return _DMN_PTPAYABLE
        End Get
        Set(ByVal value As String)
            _DMN_PTPAYABLE = value
        End Set
    End Property
    Public Property DMN_FINALPTPAYABLE() As String
        Get
            Return _DMN_FINALPTPAYABLE
        End Get
        Set(ByVal value As String)
            _DMN_FINALPTPAYABLE = value
        End Set
    End Property
    Public Property DMN_CREDIT() As String
        Get
            Return _DMN_CREDIT
        End Get
        Set(ByVal value As String)
            _DMN_CREDIT = value
        End Set
    End Property
    Public Property DMN_FINALCREDIT() As String
        Get
            Return _DMN_FINALCREDIT
        End Get
        Set(ByVal value As String)
            _DMN_FINALCREDIT = value
        End Set
    End Property
    Public Property DMC_SLNO() As String
        Get
            Return _DMC_SLNO
        End Get
        Set(ByVal value As String)
            _DMC_SLNO = value
        End Set
    End Property
    Public Property DMC_CACR() As String
        Get
            Return _DMC_CACR
        End Get
        Set(ByVal value As String)
            _DMC_CACR = value
        End Set
    End Property
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
    End Property
    Public Property OSUSER() As String
        Get
            Return _OSUSER
        End Get
        Set(ByVal value As String)
            _OSUSER = value
        End Set
    End Property
    Public Property MACHINE() As String
        Get
            Return _MACHINE
        End Get
        Set(ByVal value As String)
            _MACHINE = value
        End Set
    End Property
    Public Property DPN_TOTALAMT() As String
        Get
            Return _DPN_TOTALAMT
        End Get
        Set(ByVal value As String)
            _DPN_TOTALAMT = value
        End Set
    End Property
    Public Property DMC_ALLOCREMARKS() As String
        Get
            Return _DMC_ALLOCREMARKS
        End Get
        Set(ByVal value As String)
            _DMC_ALLOCREMARKS = value
        End Set
    End Property
    Public Property DPNO() As String
        Get
            Return _DPNO
        End Get
        Set(ByVal value As String)
            _DPNO = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns this same List instance, so items added through any reference to it
    ''' appear on this object. After the setter runs, the caller's list and this object share one
    ''' instance.
    ''' </summary>
    Public Property DisbillpayeeallocList() As List(Of DisbillpayeeallocDto)
        Get
            Return Me._DisbillpayeeallocList
        End Get
        Set(ByVal Value As List(Of DisbillpayeeallocDto))
            ' Nothing is accepted here; after that the getter returns Nothing, and an Add or For
            ' Each over it throws NullReferenceException.
            Me._DisbillpayeeallocList = Value
        End Set
    End Property
    Public Property DisbillpayeeAdvance() As List(Of DisbillpayeeAdvanceDto)
        Get
            Return Me._DisbillpayeeAdvance
        End Get
        Set(ByVal Value As List(Of DisbillpayeeAdvanceDto))
            ' The same rules as DisbillpayeeallocList apply: the assigned list is stored by
            ' reference, and Nothing is accepted.
            Me._DisbillpayeeAdvance = Value
        End Set
    End Property
    Public Property DMN_SALESTAXCH() As String
        Get
            Return _DMN_SALESTAXCH
        End Get
        Set(ByVal value As String)
            _DMN_SALESTAXCH = value
        End Set
    End Property
    Public Property DMN_SALESTAXCR() As String
        Get
            Return _DMN_SALESTAXCR
        End Get
        Set(ByVal value As String)
            _DMN_SALESTAXCR = value
        End Set
    End Property
    Public Property DMN_CESSCH() As String
        Get
            Return _DMN_CESSCH
        End Get
        Set(ByVal value As String)
            _DMN_CESSCH = value
        End Set
    End Property
    Public Property DMN_CESSCR() As String
        Get
            Return _DMN_CESSCR
        End Get
        Set(ByVal value As String)
            _DMN_CESSCR = value
        End Set
    End Property
    Public Property DMC_INSCLAIM() As String
        Get
            Return _DMC_INSCLAIM
        End Get
        Set(ByVal value As String)
            _DMC_INSCLAIM = value
        End Set
    End Property
End Class
