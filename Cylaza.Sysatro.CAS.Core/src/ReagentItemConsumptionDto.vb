''' <summary>
''' Holds one reagent consumption line as a flat set of string properties, each backed by its own
''' private field that the getter returns and the setter overwrites unchanged. The class is
''' NotInheritable and derives from DTO, so it can be passed wherever a DTO is expected but cannot
''' be subclassed. No property validates, converts or links to another, so callers may fill and read
''' them in any order.
''' </summary>
Public NotInheritable Class ReagentItemConsumptionDto
    Inherits DTO

#Region " Private Variables "

    ''' <summary>
    ''' Every backing field starts as an empty string, so a getter returns "" rather than Nothing
    ''' unless a caller has explicitly assigned Nothing.
    ''' </summary>
    Private _ReAgConspItCode As String = ""
    Private _ReAgConspDocNo As String = ""
    Private _ReAgConspDocType As String = ""
    ''' <summary>
    ''' ItcSlno is kept as text like every other field, so sorting these values as numbers needs a
    ''' conversion by the caller: as strings, "10" sorts before "9".
    ''' </summary>
    Private _ReAgConspItcSlno As String = ""
    ''' <summary>
    ''' QQty and QLoose are stored apart from Qty and Loose further down. Nothing here keeps the two
    ''' pairs in step, so a caller that changes one must update the other itself.
    ''' </summary>
    Private _ReAgConspQQty As String = ""
    Private _ReAgConspQLoose As String = ""
    Private _ReAgConspBatch As String = ""
    ''' <summary>
    ''' Expiry is a plain string with no enforced format, so whoever reads it must parse it using
    ''' the same format the writer used.
    ''' </summary>
    Private _ReAgConspExpiry As String = ""
    Private _ReAgConspAmount As String = ""
    Private _ReAgConspRemarks As String = ""
    ''' <summary>
    ''' The property accepts any string. Any meaning given to particular DecCancel values lives in
    ''' the code that reads it.
    ''' </summary>
    Private _ReAgConspDecCancel As String = ""
    Private _ReAgConspPurType As String = ""
    Private _ReAgConspPRate As String = ""
    Private _ReAgConspmrPTyp As String = ""
    Private _ReAgConspmrPRate As String = ""
    Private _ReAgConspPack As String = ""
    Private _ReAgConspStrip As String = ""
    ''' <summary>
    ''' Breakable and BrkQty are independent fields, so changing Breakable leaves BrkQty as it was.
    ''' </summary>
    Private _ReAgConspBreakable As String = ""
    Private _ReAgConspBrkQty As String = ""
    Private _ReAgConspQty As String = ""
    Private _ReAgConspLoose As String = ""

#End Region

#Region " Public Properties "

    Public Property ReAgConspItCode() As String

        Get
            Return _ReAgConspItCode
        End Get

        Set(ByVal value As String)
            ' The setter stores the reference it is given, including Nothing, which would then
            ' replace the empty-string default.
            _ReAgConspItCode = value
        End Set

    End Property


    Public Property ReAgConspDocNo() As String

        Get
            Return _ReAgConspDocNo
        End Get

        Set(ByVal value As String)
            _ReAgConspDocNo = value
        End Set

    End Property


    Public Property ReAgConspDocType() As String

        Get
            Return _ReAgConspDocType
        End Get

        Set(ByVal value As String)
            _ReAgConspDocType = value
        End Set

    End Property


    Public Property ReAgConspItcSlno() As String

        Get
            Return _ReAgConspItcSlno
        End Get

        Set(ByVal value As String)
            _ReAgConspItcSlno = value
        End Set

    End Property


    Public Property ReAgConspQQty() As String

        Get
            Return _ReAgConspQQty
        End Get

        Set(ByVal value As String)
            _ReAgConspQQty = value
        End Set

    End Property


    Public Property ReAgConspQLoose() As String

        Get
            Return _ReAgConspQLoose
        End Get

        Set(ByVal value As String)
            _ReAgConspQLoose = value
        End Set

    End Property


    Public Property ReAgConspBatch() As String

        Get
            Return _ReAgConspBatch
        End Get

        Set(ByVal value As String)
            _ReAgConspBatch = value
        End Set

    End Property


    Public Property ReAgConspExpiry() As String

        Get
            Return _ReAgConspExpiry
        End Get

        Set(ByVal value As String)
            _ReAgConspExpiry = value
        End Set

    End Property


    ''' <summary>
    ''' Amount is not derived from any quantity or rate field here. It holds only what the caller
    ''' assigns.
    ''' </summary>
    Public Property ReAgConspAmount() As String


        Get
            Return _ReAgConspAmount
        End Get
        Set(ByVal value As String)
            _ReAgConspAmount = value
        End Set

    End Property


    Public Property ReAgConspRemarks() As String

        Get
            Return _ReAgConspRemarks
        End Get

        Set(ByVal value As String)
            _ReAgConspRemarks = value
        End Set

    End Property


    Public Property ReAgConspDecCancel() As String

        Get
            Return _ReAgConspDecCancel
        End Get

        Set(ByVal value As String)
            _ReAgConspDecCancel = value
        End Set

    End Property


    Public Property ReAgConspPurType() As String

        Get
            Return _ReAgConspPurType
        End Get

        Set(ByVal value As String)
            _ReAgConspPurType = value
        End Set

    End Property

    ''' <summary>
    ''' PRate and mrPRate, like PurType and mrPTyp, are independent fields, so setting one never
    ''' alters another.
    ''' </summary>
    Public Property ReAgConspPRate() As String

        Get
            Return _ReAgConspPRate
        End Get

        Set(ByVal value As String)
            _ReAgConspPRate = value
        End Set

    End Property

    Public Property ReAgConspmrPTyp() As String

        Get
            Return _ReAgConspmrPTyp
        End Get
        Set(ByVal value As String)
            _ReAgConspmrPTyp = value
        End Set

    End Property

    Public Property ReAgConspmrPRate() As String
        Get
            Return _ReAgConspmrPRate
        End Get

        Set(ByVal value As String)
            _ReAgConspmrPRate = value
        End Set

    End Property

    Public Property ReAgConspPack() As String

        Get
            Return _ReAgConspPack
        End Get

        Set(ByVal value As String)
            _ReAgConspPack = value
        End Set

    End Property

    Public Property ReAgConspStrip() As String

        Get
            Return _ReAgConspStrip
        End Get

        Set(ByVal value As String)
            _ReAgConspStrip = value
        End Set

    End Property

    Public Property ReAgConspBreakable() As String

        Get
            Return _ReAgConspBreakable
        End Get

        Set(ByVal value As String)
            _ReAgConspBreakable = value
        End Set

    End Property

    Public Property ReAgConspBrkQty() As String

        Get
            Return _ReAgConspBrkQty
        End Get

        Set(ByVal value As String)
            _ReAgConspBrkQty = value
        End Set

    End Property

    ''' <summary>
    ''' Qty and Loose form the second quantity pair; see the note on QQty about keeping the two
    ''' pairs consistent.
    ''' </summary>
    Public Property ReAgConspQty() As String

        Get
            Return _ReAgConspQty
        End Get

        Set(ByVal value As String)
            _ReAgConspQty = value
        End Set

    End Property

    Public Property ReAgConspLoose() As String

        Get
            Return _ReAgConspLoose
        End Get

        Set(ByVal value As String)
            _ReAgConspLoose = value
        End Set

    End Property

#End Region

End Class
