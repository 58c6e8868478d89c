''' <summary>
''' Collects the values for a reagent consumption record: a from/to date range, two untyped
''' ArrayLists, a typed list of ReagentItemConsumptionDto lines, and string header fields such as
''' the total, remarks and several codes. Collections start as empty instances, strings as "", and
''' ReAgConspDate as the clock time when the object is created. No property validates or derives
''' anything. The order of the date range and the total's agreement with the item list are left to
''' the callers.
''' </summary>
Public Class ReagentConsumptionDto
    
    Public Property ReAgConspFromDate() As DateTime
        Get
            Return _ReAgConspFromDate
        End Get
        Set(ByVal Value As DateTime)
            _ReAgConspFromDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Both ends of the range default to DateTime.MinValue, and nothing checks that
    ''' ReAgConspFromDate is on or before ReAgConspToDate.
    ''' </summary>
    Private _ReAgConspFromDate As DateTime
    
    Public Property ReAgConspToDate() As DateTime
        Get
            Return _ReAgConspToDate
        End Get
        Set(ByVal Value As DateTime)
            _ReAgConspToDate = Value
        End Set
    End Property
    Private _ReAgConspToDate As DateTime
    
    Public Property ReAgConspProCat() As ArrayList
        Get
            Return _ReAgConspProCat
        End Get
        Set(ByVal Value As ArrayList)
            _ReAgConspProCat = Value
        End Set
    End Property
    ''' <summary>
    ''' ArrayList stores Object elements, so values read back must be cast; an element of the wrong
    ''' type fails only at that cast with InvalidCastException. The setter replaces the reference,
    ''' and assigning Nothing makes the getter return Nothing.
    ''' </summary>
    Private _ReAgConspProCat As New ArrayList
   
    Public Property ReAgConspBmcSlno() As ArrayList
        Get
            Return _ReAgConspBmcSlno
        End Get
        Set(ByVal Value As ArrayList)
            _ReAgConspBmcSlno = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty ArrayList like the one above and follows the same rules on casting and
    ''' reference replacement.
    ''' </summary>
    Private _ReAgConspBmcSlno As New ArrayList
   

    Public Property ReAgConspItem() As List(Of ReagentItemConsumptionDto)
        Get
            Return _ReAgConspItem
        End Get
        Set(ByVal Value As List(Of ReagentItemConsumptionDto))
            _ReAgConspItem = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts empty so lines can be added at once. The setter keeps the caller's list reference
    ''' without copying, so edits through either reference are shared.
    ''' </summary>
    Private _ReAgConspItem As New List(Of ReagentItemConsumptionDto)

   
    ''' <summary>
    ''' The total is held as a String, starts as "" and is never computed from ReAgConspItem.
    ''' Callers must format it and keep it consistent, and Double.Parse on an unset total throws
    ''' FormatException.
    ''' </summary>
    Public Property ReAgConspTotAmount() As String
        Get
            Return _ReAgConspTotAmount
        End Get
        Set(ByVal Value As String)
            _ReAgConspTotAmount = Value
        End Set
    End Property
    Private _ReAgConspTotAmount As String = ""

   
    Public Property ReAgConspRemarks() As String
        Get
            Return _ReAgConspRemarks
        End Get
        Set(ByVal Value As String)
            _ReAgConspRemarks = Value
        End Set
    End Property
    Private _ReAgConspRemarks As String = ""
   
    Public Property ReAgConspOuCode() As String
        Get
            Return _ReAgConspOuCode
        End Get
        Set(ByVal Value As String)
            _ReAgConspOuCode = Value
        End Set
    End Property
    Private _ReAgConspOuCode As String = ""
    
    Public Property ReAgConspFinYear() As String
        Get
            Return _ReAgConspFinYear
        End Get
        Set(ByVal Value As String)
            _ReAgConspFinYear = Value
        End Set
    End Property
    Private _ReAgConspFinYear As String = ""
    
    Public Property ReAgConspDecNo() As String
        Get
            Return _ReAgConspDecNo
        End Get
        Set(ByVal Value As String)
            _ReAgConspDecNo = Value
        End Set
    End Property
    Private _ReAgConspDecNo As String = ""
    
    Public Property ReAgConspDecSlno() As String
        Get
            Return _ReAgConspDecSlno
        End Get
        Set(ByVal Value As String)
            _ReAgConspDecSlno = Value
        End Set
    End Property
    Private _ReAgConspDecSlno As String = ""
    
    Public Property ReAgConspDecCancel() As String
        Get
            Return _ReAgConspDecCancel
        End Get
        Set(ByVal Value As String)
            _ReAgConspDecCancel = Value
        End Set
    End Property
    Private _ReAgConspDecCancel As String = ""
   
    Public Property ReAgConspUsCode() As String
        Get
            Return _ReAgConspUsCode
        End Get
        Set(ByVal Value As String)
            _ReAgConspUsCode = Value
        End Set
    End Property
    Private _ReAgConspUsCode As String = ""
   
    Public Property ReAgConspHoCode() As String
        Get
            Return _ReAgConspHoCode
        End Get
        Set(ByVal Value As String)
            _ReAgConspHoCode = Value
        End Set
    End Property
    Private _ReAgConspHoCode As String = ""

   
    Public Property ReAgConsptype() As String
        Get
            Return _ReAgConsptype
        End Get
        Set(ByVal Value As String)
            _ReAgConsptype = Value
        End Set
    End Property
    Private _ReAgConsptype As String = ""
   
    Public Property ReAgConspMHHospDate() As DateTime
        Get
            Return _ReAgConspMHHospDate
        End Get
        Set(ByVal Value As DateTime)
            _ReAgConspMHHospDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to DateTime.MinValue when not assigned, unlike ReAgConspDate below.
    ''' </summary>
    Private _ReAgConspMHHospDate As DateTime
  
    Public Property ReAgConspDate() As DateTime
        Get
            Return _ReAgConspDate
        End Get
        Set(ByVal Value As DateTime)
            _ReAgConspDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Date.Now is evaluated once per instance at construction and includes the local time of day.
    ''' Two objects created a moment apart carry different values, so compare with .Date when only
    ''' the day matters.
    ''' </summary>
    Private _ReAgConspDate As DateTime = Date.Now
 
    Public Property Ptno() As String
        Get
            Return _Ptno
        End Get
        Set(ByVal Value As String)
            _Ptno = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to "" like the other header strings, so an empty value means it was never set.
    ''' </summary>
    Private _Ptno As String = ""

End Class
