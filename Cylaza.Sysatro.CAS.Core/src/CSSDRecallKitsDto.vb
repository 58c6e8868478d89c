''' <summary>
''' Describes recall entries. CSSDRecallItems holds one item's identifiers, recall details and
''' edit/delete markers, every one a String that defaults to empty, and CSSDRecallKitsDto groups
''' several of them in ItemList. Dates and times are kept as text, so any parsing or formatting
''' falls to whoever fills or reads them. Neither class validates or derives anything; each only
''' stores what it is given.
''' </summary>
Public NotInheritable Class CSSDRecallItems
    Private _Itemcode As String = ""
    Public Property Itemcode() As String
        Set(ByVal value As String)
            _Itemcode = value
        End Set
        Get
            Return _Itemcode
        End Get
    End Property


    Private _Batchno As String = ""
    Public Property Batchno() As String
        Set(ByVal value As String)
            _Batchno = value
        End Set
        Get
            Return _Batchno
        End Get
    End Property


    Private _Oucode As String = ""
    Public Property Oucode() As String
        Set(ByVal value As String)
            _Oucode = value
        End Set
        Get
            Return _Oucode
        End Get
    End Property


    Private _Stnslno As String = ""
    Public Property Stnslno() As String
        Set(ByVal value As String)
            _Stnslno = value
        End Set
        Get
            Return _Stnslno
        End Get
    End Property


    Private _Stnendtime As String = ""
    Public Property Stnendtime() As String
        Set(ByVal value As String)
            _Stnendtime = value
        End Set
        Get
            Return _Stnendtime
        End Get
    End Property


    Private _RecallReason As String = ""
    Public Property RecallReason() As String
        Set(ByVal value As String)
            _RecallReason = value
        End Set
        Get
            Return _RecallReason
        End Get
    End Property


    Private _ITC_DOCNO As String = ""
    Public Property ITC_DOCNO() As String
        Set(ByVal value As String)
            _ITC_DOCNO = value
        End Set
        Get
            Return _ITC_DOCNO
        End Get
    End Property


    ''' <summary>
    ''' This is a String here, whereas CSSDDamageRequestItemDto holds ITC_DOCTYPE as a Char.
    ''' </summary>
    Private _ITC_DOCTYPE As String = ""
    Public Property ITC_DOCTYPE() As String
        Set(ByVal value As String)
            _ITC_DOCTYPE = value
        End Set
        Get
            Return _ITC_DOCTYPE
        End Get
    End Property


    Private _ITC_SLNO As String = ""
    Public Property ITC_SLNO() As String
        Set(ByVal value As String)
            _ITC_SLNO = value
        End Set
        Get
            Return _ITC_SLNO
        End Get
    End Property


    ''' <summary>
    ''' Like Stnendtime, this is kept as a String, so no date format is enforced here and an empty
    ''' value is the unset state.
    ''' </summary>
    Private _RecallDate As String = ""
    Public Property RecallDate() As String
        Set(ByVal value As String)
            _RecallDate = value
        End Set
        Get
            Return _RecallDate
        End Get
    End Property


    Private _ActionTaken As String = ""
    Public Property ActionTaken() As String
        Set(ByVal value As String)
            _ActionTaken = value
        End Set
        Get
            Return _ActionTaken
        End Get
    End Property


    Private _Remarks As String = ""
    Public Property Remarks() As String
        Set(ByVal value As String)
            _Remarks = value
        End Set
        Get
            Return _Remarks
        End Get
    End Property


    Private _ActUSCode As String = ""
    Public Property ActUSCode() As String
        Set(ByVal value As String)
            _ActUSCode = value
        End Set
        Get
            Return _ActUSCode
        End Get
    End Property

    ''' <summary>
    ''' editmode and deletemode are free-form Strings that default to empty. This class attaches no
    ''' meaning to any value, so callers must agree on the markers they store.
    ''' </summary>
    Private _editmode As String = ""
    Public Property editmode() As String
        Set(ByVal value As String)
            _editmode = value
        End Set
        Get
            Return _editmode
        End Get
    End Property


    Private _deletemode As String = ""
    Public Property deletemode() As String
        Set(ByVal value As String)
            _deletemode = value
        End Set
        Get
            Return _deletemode
        End Get
    End Property


End Class

Public NotInheritable Class CSSDRecallKitsDto
    ''' <summary>
    ''' With no initializer, ItemList is Nothing on a new CSSDRecallKitsDto. A caller must assign a
    ''' list before adding items, or a call such as ItemList.Add throws NullReferenceException.
    ''' </summary>
    Private _ItemList As List(Of CSSDRecallItems)
    Public Property ItemList() As List(Of CSSDRecallItems)
        Set(ByVal value As List(Of CSSDRecallItems))
            _ItemList = value
        End Set
        Get
            Return _ItemList
        End Get
    End Property
End Class
