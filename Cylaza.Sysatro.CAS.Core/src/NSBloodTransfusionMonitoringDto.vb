''' <summary>
''' Holds one blood transfusion monitoring record as properties over private fields, inheriting from
''' DTO, with no behaviour beyond storing and returning values. String fields start as empty
''' strings, while the three DateTime fields have no initializer and start at DateTime.MinValue
''' until assigned. Bag details, reaction entries and readings are independent properties. The class
''' does no cross-checks between them, such as comparing expiry with collection date or BAGBGCODE
''' with BGCODE. Every setter stores its argument unchanged, so validation and type conversion
''' belong to the callers.
''' </summary>
Public Class NSBloodTransfusionMonitoringDto
    Inherits DTO

#Region "Properties Declaration"
    ''' <summary>
    ''' _BloodGroup, _BGCODE and _BAGBGCODE are three separate strings; a value written to one is
    ''' not carried over to the others.
    ''' </summary>
    Private _BloodGroup As String = ""
    Private _SLNO As String = ""
    Private _FOLLOWINSTRUCT As String = ""
    Private _CONTRANTAKEN As String = ""
    Private _BLDCOMPONENT As String = ""
    Private _BGCODE As String = ""
    Private _BAGNO As String = ""
    ''' <summary>
    ''' These two dates default to DateTime.MinValue, which a reader has to treat as unset, since a
    ''' DateTime cannot hold Nothing.
    ''' </summary>
    Private _BAGDATEOFCOLLECTION As DateTime
    Private _BAGDATEOFEXPIRY As DateTime
    Private _BAGBGCODE As String = ""
    ''' <summary>
    ''' Each reaction field below is set on its own; filling one leaves the rest at "".
    ''' </summary>
    Private _CHILLS As String = ""
    Private _FEVER As String = ""
    Private _URTICARIA As String = ""
    Private _PAINATTRANSFUSION As String = ""
    Private _DYSPNOEA As String = ""
    Private _HYPOTENSION As String = ""
    Private _SHOCK As String = ""
    Private _HEMOGLOBINURIA As String = ""
    Private _OLIGURIAANURIA As String = ""
    Private _USCODE As String = ""
    ''' <summary>
    ''' _EDDATE also starts at DateTime.MinValue and is not stamped automatically when other
    ''' properties change.
    ''' </summary>
    Private _EDDATE As DateTime
    ''' <summary>
    ''' _COUNT and _TIME are strings, so a reading's time is kept as text rather than as part of a
    ''' DateTime.
    ''' </summary>
    Private _COUNT As String = ""
    Private _TIME As String = ""
    ''' <summary>
    ''' _PULSE, _TEMP and _RESP are text, so a value such as "98.6" is stored verbatim and checked
    ''' against no range.
    ''' </summary>
    Private _PULSE As String = ""
    Private _BP As String = ""
    Private _TEMP As String = ""
    Private _PTNO As String = ""
    Private _IPNO As String = ""
    Private _DOCODE As String = ""
    Private _RESP As String = ""
#End Region

#Region "Properties Definition"

    Public Property BloodGroup() As String
        Get
            Return Me._BloodGroup
        End Get
        Set(ByVal value As String)
            Me._BloodGroup = value
        End Set
    End Property

    Public Property SLNO() As String
        Get
            Return Me._SLNO
        End Get
        Set(ByVal value As String)
            Me._SLNO = value
        End Set
    End Property

    Public Property FOLLOWINSTRUCT() As String
        Get
            Return Me._FOLLOWINSTRUCT
        End Get
        Set(ByVal value As String)
            Me._FOLLOWINSTRUCT = value
        End Set
    End Property
    Public Property CONTRANTAKEN() As String
        Get
            Return Me._CONTRANTAKEN
        End Get
        Set(ByVal value As String)
            Me._CONTRANTAKEN = value
        End Set
    End Property

    Public Property BLDCOMPONENT() As String
        Get
            Return Me._BLDCOMPONENT
        End Get
        Set(ByVal value As String)
            Me._BLDCOMPONENT = value
        End Set
    End Property
    Public Property BGCODE() As String
        Get
            Return Me._BGCODE
        End Get
        Set(ByVal value As String)
            Me._BGCODE = value
        End Set
    End Property

    Public Property BAGNO() As String
        Get
            Return Me._BAGNO
        End Get
        Set(ByVal value As String)
            Me._BAGNO = value
        End Set
    End Property
    Public Property BAGDATEOFCOLLECTION() As DateTime
        Get
            Return Me._BAGDATEOFCOLLECTION
        End Get
        Set(ByVal value As DateTime)
            Me._BAGDATEOFCOLLECTION = value
        End Set
    End Property
    ''' <summary>
    ''' Example: an expiry earlier than BAGDATEOFCOLLECTION is accepted, since neither setter looks
    ''' at the other field.
    ''' </summary>
    Public Property BAGDATEOFEXPIRY() As DateTime
        Get
            Return Me._BAGDATEOFEXPIRY
        End Get
        Set(ByVal value As DateTime)
            Me._BAGDATEOFEXPIRY = value
        End Set
    End Property

    Public Property BAGBGCODE() As String
        Get
            Return Me._BAGBGCODE
        End Get
        Set(ByVal value As String)
            Me._BAGBGCODE = value
        End Set
    End Property

    Public Property CHILLS() As String
        Get
            Return Me._CHILLS
        End Get
        Set(ByVal value As String)
            Me._CHILLS = value
        End Set
    End Property

    Public Property FEVER() As String
        Get
            Return Me._FEVER
        End Get
        Set(ByVal value As String)
            Me._FEVER = value
        End Set
    End Property

    Public Property URTICARIA() As String
        Get
            Return Me._URTICARIA
        End Get
        Set(ByVal value As String)
            Me._URTICARIA = value
        End Set
    End Property

    Public Property PAINATTRANSFUSION() As String
        Get
            Return Me._PAINATTRANSFUSION
        End Get
        Set(ByVal value As String)
            Me._PAINATTRANSFUSION = value
        End Set
    End Property

    Public Property DYSPNOEA() As String
        Get
            Return Me._DYSPNOEA
        End Get
        Set(ByVal value As String)
            Me._DYSPNOEA = value
        End Set
    End Property

    Public Property HYPOTENSION() As String
        Get
            Return Me._HYPOTENSION
        End Get
        Set(ByVal value As String)
            Me._HYPOTENSION = value
        End Set
    End Property

    Public Property SHOCK() As String
        Get
            Return Me._SHOCK
        End Get
        Set(ByVal value As String)
            Me._SHOCK = value
        End Set
    End Property

    Public Property HEMOGLOBINURIA() As String
        Get
            Return Me._HEMOGLOBINURIA
        End Get
        Set(ByVal value As String)
            Me._HEMOGLOBINURIA = value
        End Set
    End Property

    Public Property OLIGURIAANURIA() As String
        Get
            Return Me._OLIGURIAANURIA
        End Get
        Set(ByVal value As String)
            Me._OLIGURIAANURIA = value
        End Set
    End Property
    Public Property USCODE() As String
        Get
            Return Me._USCODE
        End Get
        Set(ByVal value As String)
            Me._USCODE = value
        End Set
    End Property
    Public Property EDDATE() As DateTime
        Get
            Return Me._EDDATE
        End Get
        Set(ByVal value As DateTime)
            Me._EDDATE = value
        End Set
    End Property
    ''' <summary>
    ''' COUNT is text, so incrementing it needs a conversion; an unassigned COUNT reads as "", which
    ''' Integer.Parse rejects.
    ''' </summary>
    Public Property COUNT() As String
        Get
            Return Me._COUNT
        End Get
        Set(ByVal value As String)
            Me._COUNT = value
        End Set
    End Property

    ''' <summary>
    ''' TIME keeps the caller's text as is; two records with "9:05" and "09:05" hold different
    ''' strings for the same clock time.
    ''' </summary>
    Public Property TIME() As String
        Get
            Return Me._TIME
        End Get
        Set(ByVal value As String)
            Me._TIME = value
        End Set
    End Property

    Public Property PULSE() As String
        Get
            Return Me._PULSE
        End Get
        Set(ByVal value As String)
            Me._PULSE = value
        End Set
    End Property

    Public Property BP() As String
        Get
            Return Me._BP
        End Get
        Set(ByVal value As String)
            Me._BP = value
        End Set
    End Property

    Public Property TEMP() As String
        Get
            Return Me._TEMP
        End Get
        Set(ByVal value As String)
            Me._TEMP = value
        End Set
    End Property
    ''' <summary>
    ''' PTNO, IPNO and DOCODE are spelled differently from PT_NO, IP_NO and DoCode in
    ''' NSBedSoresentryformDto, so code copying between the two classes has to use each class's own
    ''' names.
    ''' </summary>
    Public Property PTNO() As String
        Get
            Return Me._PTNO
        End Get
        Set(ByVal value As String)
            Me._PTNO = value
        End Set
    End Property


    Public Property IPNO() As String
        Get
            Return Me._IPNO
        End Get
        Set(ByVal value As String)
            Me._IPNO = value
        End Set
    End Property


    Public Property DOCODE() As String
        Get
            Return Me._DOCODE
        End Get
        Set(ByVal value As String)
            Me._DOCODE = value
        End Set
    End Property
    ''' <summary>
    ''' RESP follows the same pattern as the other readings: an empty default, no parsing, and the
    ''' last assigned value returned unchanged.
    ''' </summary>
    Public Property RESP() As String
        Get
            Return Me._RESP
        End Get
        Set(ByVal value As String)
            Me._RESP = value
        End Set
    End Property
#End Region
End Class
