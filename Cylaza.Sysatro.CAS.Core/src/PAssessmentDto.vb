''' <summary>
''' Gathers one assessment into a single object: patient and admission details, doctor and payer
''' codes, yes/no flags, cost estimates, amounts, and three child lists of surgery, investigation
''' and room entries. Every property only stores and returns its backing field, so nothing here
''' computes or checks any total, balance or flag. Any agreement between the itemised amounts and
''' TOTAL_AMT or ESTAMOUNT rests on whoever fills the object. The three child lists are public
''' fields, so callers read and replace them directly, with no property in between.
''' </summary>
Public NotInheritable Class PAssessmentDto
    Inherits DTO
    ''' <summary>
    ''' _AssessmentCode is a Long starting at 0, while _AssessmentNo further down is a separate
    ''' String; setting one never changes the other.
    ''' </summary>
    Private _AssessmentCode As Long
    ''' <summary>
    ''' Unlike the other string fields, this one has no initializer, so Pt_No returns Nothing on a
    ''' fresh instance, and string methods called on it throw until a value is assigned.
    ''' </summary>
    Private _Pt_No As String
    Private _PtName As String = ""
    Private _Ip_No As String = ""
    ''' <summary>
    ''' _ADDDATE, _EXADMDATE and _ASMTDATE have no initializer, so each reads Date.MinValue until it
    ''' is set; that value, not Nothing, marks an unset date.
    ''' </summary>
    Private _ADDDATE As Date
    Private _DOCODE As String = ""
    Private _DOCNAME As String = ""
    Private _REQDOCODE As String = ""
    Private _REQDOCNAME As String = ""
    Private _ADMNSLNO As String = ""
    Private _ADMNREMARKS As String = ""
    ''' <summary>
    ''' _ADMNTYPE starts as "A" rather than empty, so an instance that never sets it still reports
    ''' that code.
    ''' </summary>
    Private _ADMNTYPE As String = "A"
    ''' <summary>
    ''' _ADMN is a Boolean starting at False and is stored apart from _ADMNTYPE; nothing keeps the
    ''' two in step.
    ''' </summary>
    Private _ADMN As Boolean = False
    Private _ASSREASONCODE As String = ""
    Private _EXADMDATE As Date
    Private _ADMREASONCODE As String = ""
    Private _ADMREASON As String = ""
    ''' <summary>
    ''' This list has no initializer, so it is Nothing until a caller assigns one, and adding to it
    ''' before then throws NullReferenceException. Each AssessmentSurgeryDto in it carries its own
    ''' AssessmentCode, which this class never copies from _AssessmentCode.
    ''' </summary>
    Public AssSurgeryDtoList As List(Of AssessmentSurgeryDto)
    Private _SPECIALIMPLANTS As String = ""
    ''' <summary>
    ''' The estimated implant and disposable costs are kept apart from _IMPLANT_AMT and
    ''' _SPECIALDISPOSABLES_AMT further down; no code here copies an estimate into the matching
    ''' amount, so the two can differ.
    ''' </summary>
    Private _ESTIMPLANTSCOST As Double = 0.0
    Private _SPECIALDISPOSABLES As String = ""
    Private _ESTDISPOSABLESCOST As Double = 0.0
    ''' <summary>
    ''' Yes/no flags are single Char values. _VENTILATOR, _SPECIALINVESTIGATION, _MEDICASHLESS,
    ''' _INSTYPE, _ASSINSTYPE and the three payer flags start as "N", and _ASSESSMENTPENDING starts
    ''' as "Y". The setters accept any Char, so nothing limits them to those two letters.
    ''' </summary>
    Private _VENTILATOR As Char = "N"
    Private _SPECIALINVESTIGATION As Char = "N"
    ''' <summary>
    ''' Like AssSurgeryDtoList, this list is Nothing until it is assigned and must be created before
    ''' any AssessmentInvestigationDto is added.
    ''' </summary>
    Public AssInvestDtoList As List(Of AssessmentInvestigationDto)
    Private _BLOODTRANSUNITS As Long = 0
    ''' <summary>
    ''' The room-day counts are Double, so a half day such as 2.5 is kept as given, while
    ''' _BLOODTRANSUNITS above is a Long and holds whole units only.
    ''' </summary>
    Private _PNROOMDAYS As Double = 0.0
    Private _ICUROOMDAYS As Double = 0.0
    Private _MEDICASHLESS As Char = "N"
    Private _TPAINSCODE As String = ""
    Private _TPAINSDESC As String = ""
    Private _INSTYPE As Char = "N"
    Private _DOCTORREMARKS As String = ""
    ''' <summary>
    ''' Because this flag starts as "Y", a new instance reads as pending until a caller sets it to
    ''' something else.
    ''' </summary>
    Private _ASSESSMENTPENDING As Char = "Y"
    Private _ASMTDATE As Date
    Private _PATIENTTYPE As String = ""
    Private _PATIENTTYPEDESC As String = ""
    Private _RINAME As String = ""
    Private _RELATION As String = ""
    Private _PROCCUPATIONCODE As String = ""
    Private _PROCCUPATIONDESC As String = ""
    Private _PRORGANISATIONCODE As String = ""
    Private _PRORGANISATION As String = ""
    ''' <summary>
    ''' _PAYCORPCR, _PAYINSURANCE and _PAYCASH are independent flags, each starting at "N". Nothing
    ''' here makes them exclusive, so any number of them, including none, can be "Y" at once.
    ''' </summary>
    Private _PAYCORPCR As Char = "N"
    Private _PAYCOMPANY As String = ""
    Private _PAYCOMPANYNAME As String = ""
    Private _PAYINSURANCE As Char = "N"
    ''' <summary>
    ''' This TPA/insurance group is separate from _TPAINSCODE, _TPAINSDESC and _INSTYPE above;
    ''' setting one group leaves the other untouched.
    ''' </summary>
    Private _ASSTPAINSCODE As String = ""
    Private _ASSTPAINSDESC As String = ""
    Private _ASSINSTYPE As Char = "N"
    Private _PAYCASH As Char = "N"

    Private _ROOMCATCODE As String = ""
    Private _ROOMCATEGORY As String = ""
    ''' <summary>
    ''' The room list is Nothing until it is assigned. It is not synchronised with the single
    ''' _ROOMCATCODE and _ROOMCATEGORY values above, which can name a different category from any of
    ''' its entries.
    ''' </summary>
    Public AssRoomDtoList As List(Of AssessmentRoomsDto)

    ''' <summary>
    ''' The itemised amounts are never summed here. For example, with IMPLANT_AMT set to 1000 and
    ''' SURGERY_AMT set to 5000 on a fresh instance, TOTAL_AMT still reads 0.0 until it is assigned
    ''' itself.
    ''' </summary>
    Private _IMPLANT_AMT As Double = 0.0
    Private _SPECIALDISPOSABLES_AMT As Double = 0.0
    Private _SURGERY_AMT As Double = 0.0
    Private _SPECIALINVESTIGATION_AMT As Double = 0.0
    Private _ROOM_AMT As Double = 0.0
    ''' <summary>
    ''' _InvestigationCost and _SPECIALINVESTIGATION_AMT are distinct fields, and neither is derived
    ''' from the other or from the investigation list.
    ''' </summary>
    Private _InvestigationCost As Double = 0.0
    Private _MedicationAndOtherCharges As Double = 0.0
    ''' <summary>
    ''' TOTAL_AMT holds only what was last assigned to it; changing any itemised amount afterwards
    ''' does not update it.
    ''' </summary>
    Private _TOTAL_AMT As Double = 0.0


    ''' <summary>
    ''' The current and previous estimate and advance figures are four independent values. No
    ''' difference such as ESTAMOUNT minus PREVESTAMOUNT is computed, and TOBEADVCOLLECTED is not
    ''' derived from them.
    ''' </summary>
    Private _ESTAMOUNT As Double = 0.0
    Private _TOBEADVCOLLECTED As Double = 0.0
    Private _PREVESTAMOUNT As Double = 0.0
    Private _PREVADVCOLLECTED As Double = 0.0
    Private _REMARKS As String = ""
    Private _MH_CODE As String = ""
    Private _SC_CODE As String = ""
    Private _INS_SLNO As String = ""
    ''' <summary>
    ''' Unlike the Char flags, _FINAL_ASSESSMENT is a String starting as "N", so it can hold more
    ''' than one character or Nothing, and comparisons against it must use strings.
    ''' </summary>
    Private _FINAL_ASSESSMENT As String = "N"
    Private _APPR_DAY As Double = 0.0
    ''' <summary>
    ''' _APPR_AMT is a whole-number Long, while _APPR_DAY is a Double. A fractional value converted
    ''' into it is rounded to the nearest whole number with halves going to the even neighbour:
    ''' 1250.5 becomes 1250 and 1251.5 becomes 1252.
    ''' </summary>
    Private _APPR_AMT As Long = 0

    ''' <summary>
    ''' This field has no As clause, so it is typed Object and starts as Nothing; it can hold a
    ''' value of any type.
    ''' </summary>
    Private _Declaration
    ''' <summary>
    ''' This surgeon code is held once for the whole assessment and is separate from the SurgenCode
    ''' on each AssessmentSurgeryDto in AssSurgeryDtoList.
    ''' </summary>
    Private _SurgenCode As String = ""
    Private _LetterNo As String = ""
    Private _Organisation As String = ""
    Private _AssessmentNo As String = ""

    Public Property AssessmentCode() As Long
        Get
            Return Me._AssessmentCode
        End Get
        Set(ByVal value As Long)
            Me._AssessmentCode = value
        End Set
    End Property
    Public Property Pt_No() As String
        Get
            Return Me._Pt_No
        End Get
        Set(ByVal value As String)
            Me._Pt_No = value
        End Set
    End Property
    Public Property PtName() As String
        Get
            Return Me._PtName
        End Get
        Set(ByVal value As String)
            Me._PtName = value
        End Set
    End Property
    Public Property Ip_No() As String
        Get
            Return Me._Ip_No
        End Get
        Set(ByVal value As String)
            Me._Ip_No = value
        End Set
    End Property
    Public Property ADDDATE() As Date
        Get
            Return Me._ADDDATE
        End Get
        Set(ByVal value As Date)
            Me._ADDDATE = value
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
    Public Property DOCNAME() As String
        Get
            Return Me._DOCNAME
        End Get
        Set(ByVal value As String)
            Me._DOCNAME = value
        End Set
    End Property
    Public Property REQDOCODE() As String
        Get
            Return Me._REQDOCODE
        End Get
        Set(ByVal value As String)
            Me._REQDOCODE = value
        End Set
    End Property
    Public Property REQDOCNAME() As String
        Get
            Return Me._REQDOCNAME
        End Get
        Set(ByVal value As String)
            Me._REQDOCNAME = value
        End Set
    End Property
    Public Property ADMNSLNO() As String
        Get
            Return Me._ADMNSLNO
        End Get
        Set(ByVal value As String)
            Me._ADMNSLNO = value
        End Set
    End Property
    Public Property ADMNREMARKS() As String
        Get
            Return Me._ADMNREMARKS
        End Get
        Set(ByVal value As String)
            Me._ADMNREMARKS = value
        End Set
    End Property
    Public Property ADMNTYPE() As String
        Get
            Return Me._ADMNTYPE
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing or an empty string replaces the "A" default, and nothing restores
            ' it afterwards.
            Me._ADMNTYPE = value
        End Set
    End Property
    Public Property ADMN() As Boolean
        Get
            Return Me._ADMN
        End Get
        Set(ByVal value As Boolean)
            Me._ADMN = value
        End Set
    End Property
    Public Property ASSREASONCODE() As String
        Get
            Return Me._ASSREASONCODE
        End Get
        Set(ByVal value As String)
            Me._ASSREASONCODE = value
        End Set
    End Property
    Public Property EXADMDATE() As Date
        Get
            Return Me._EXADMDATE
        End Get
        Set(ByVal value As Date)
            Me._EXADMDATE = value
        End Set
    End Property
    Public Property ADMREASONCODE() As String
        Get
            Return Me._ADMREASONCODE
        End Get
        Set(ByVal value As String)
            Me._ADMREASONCODE = value
        End Set
    End Property
    Public Property ADMREASON() As String
        Get
            Return Me._ADMREASON
        End Get
        Set(ByVal value As String)
            Me._ADMREASON = value
        End Set
    End Property
    Public Property SPECIALIMPLANTS() As String
        Get
            Return Me._SPECIALIMPLANTS
        End Get
        Set(ByVal value As String)
            Me._SPECIALIMPLANTS = value
        End Set
    End Property
    Public Property ESTIMPLANTSCOST() As Double
        Get
            Return Me._ESTIMPLANTSCOST
        End Get
        Set(ByVal value As Double)
            Me._ESTIMPLANTSCOST = value
        End Set
    End Property
    Public Property SPECIALDISPOSABLES() As String
        Get
            Return Me._SPECIALDISPOSABLES
        End Get
        Set(ByVal value As String)
            Me._SPECIALDISPOSABLES = value
        End Set
    End Property
    Public Property ESTDISPOSABLESCOST() As Double
        Get
            Return Me._ESTDISPOSABLESCOST
        End Get
        Set(ByVal value As Double)
            Me._ESTDISPOSABLESCOST = value
        End Set
    End Property
    Public Property VENTILATOR() As Char
        Get
            Return Me._VENTILATOR
        End Get
        Set(ByVal value As Char)
            ' Any Char is stored as is, including a lowercase "y" or a space, so a reader that
            ' compares against "Y" treats those values as not set.
            Me._VENTILATOR = value
        End Set
    End Property
    Public Property SPECIALINVESTIGATION() As Char
        Get
            Return Me._SPECIALINVESTIGATION
        End Get
        Set(ByVal value As Char)
            Me._SPECIALINVESTIGATION = value
        End Set
    End Property
    Public Property BLOODTRANSUNITS() As Long
        Get
            Return Me._BLOODTRANSUNITS
        End Get
        Set(ByVal value As Long)
            Me._BLOODTRANSUNITS = value
        End Set
    End Property
    Public Property PNROOMDAYS() As Double
        Get
            Return Me._PNROOMDAYS
        End Get
        Set(ByVal value As Double)
            Me._PNROOMDAYS = value
        End Set
    End Property
    Public Property ICUROOMDAYS() As Double
        Get
            Return Me._ICUROOMDAYS
        End Get
        Set(ByVal value As Double)
            Me._ICUROOMDAYS = value
        End Set
    End Property
    Public Property MEDICASHLESS() As Char
        Get
            Return Me._MEDICASHLESS
        End Get
        Set(ByVal value As Char)
            Me._MEDICASHLESS = value
        End Set
    End Property
    Public Property TPAINSCODE() As String
        Get
            Return Me._TPAINSCODE
        End Get
        Set(ByVal value As String)
            Me._TPAINSCODE = value
        End Set
    End Property
    Public Property TPAINSDESC() As String
        Get
            Return Me._TPAINSDESC
        End Get
        Set(ByVal value As String)
            Me._TPAINSDESC = value
        End Set
    End Property
    Public Property INSTYPE() As Char
        Get
            Return Me._INSTYPE
        End Get
        Set(ByVal value As Char)
            Me._INSTYPE = value
        End Set
    End Property
    Public Property DOCTORREMARKS() As String
        Get
            Return Me._DOCTORREMARKS
        End Get
        Set(ByVal value As String)
            Me._DOCTORREMARKS = value
        End Set
    End Property
    Public Property ASSESSMENTPENDING() As Char
        Get
            Return Me._ASSESSMENTPENDING
        End Get
        Set(ByVal value As Char)
            Me._ASSESSMENTPENDING = value
        End Set
    End Property
    Public Property ASMTDATE() As Date
        Get
            Return Me._ASMTDATE
        End Get
        Set(ByVal value As Date)
            Me._ASMTDATE = value
        End Set
    End Property
    Public Property PATIENTTYPE() As String
        Get
            Return Me._PATIENTTYPE
        End Get
        Set(ByVal value As String)
            Me._PATIENTTYPE = value
        End Set
    End Property
    Public Property PATIENTTYPEDESC() As String
        Get
            Return Me._PATIENTTYPEDESC
        End Get
        Set(ByVal value As String)
            Me._PATIENTTYPEDESC = value
        End Set
    End Property
    Public Property RINAME() As String
        Get
            Return Me._RINAME
        End Get
        Set(ByVal value As String)
            Me._RINAME = value
        End Set
    End Property
    Public Property RELATION() As String
        Get
            Return Me._RELATION
        End Get
        Set(ByVal value As String)
            Me._RELATION = value
        End Set
    End Property
    Public Property PROCCUPATIONCODE() As String
        Get
            Return Me._PROCCUPATIONCODE
        End Get
        Set(ByVal value As String)
            Me._PROCCUPATIONCODE = value
        End Set
    End Property
    Public Property PROCCUPATIONDESC() As String
        Get
            Return Me._PROCCUPATIONDESC
        End Get
        Set(ByVal value As String)
            Me._PROCCUPATIONDESC = value
        End Set
    End Property
    Public Property PRORGANISATIONCODE() As String
        Get
            Return Me._PRORGANISATIONCODE
        End Get
        Set(ByVal value As String)
            Me._PRORGANISATIONCODE = value
        End Set
    End Property
    Public Property PRORGANISATION() As String
        Get
            Return Me._PRORGANISATION
        End Get
        Set(ByVal value As String)
            Me._PRORGANISATION = value
        End Set
    End Property
    Public Property PAYCORPCR() As Char
        Get
            Return Me._PAYCORPCR
        End Get
        Set(ByVal value As Char)
            Me._PAYCORPCR = value
        End Set
    End Property
    Public Property PAYCOMPANY() As String
        Get
            Return Me._PAYCOMPANY
        End Get
        Set(ByVal value As String)
            Me._PAYCOMPANY = value
        End Set
    End Property
    Public Property PAYCOMPANYNAME() As String
        Get
            Return Me._PAYCOMPANYNAME
        End Get
        Set(ByVal value As String)
            Me._PAYCOMPANYNAME = value
        End Set
    End Property
    Public Property PAYINSURANCE() As Char
        Get
            Return Me._PAYINSURANCE
        End Get
        Set(ByVal value As Char)
            Me._PAYINSURANCE = value
        End Set
    End Property
    Public Property ASSTPAINSCODE() As String
        Get
            Return Me._ASSTPAINSCODE
        End Get
        Set(ByVal value As String)
            Me._ASSTPAINSCODE = value
        End Set
    End Property
    Public Property ASSTPAINSDESC() As String
        Get
            Return Me._ASSTPAINSDESC
        End Get
        Set(ByVal value As String)
            Me._ASSTPAINSDESC = value
        End Set
    End Property
    Public Property ASSINSTYPE() As Char
        Get
            Return Me._ASSINSTYPE
        End Get
        Set(ByVal value As Char)
            Me._ASSINSTYPE = value
        End Set
    End Property
    Public Property PAYCASH() As Char
        Get
            Return Me._PAYCASH
        End Get
        Set(ByVal value As Char)
            Me._PAYCASH = value
        End Set
    End Property

    Public Property ROOMCATCODE() As String
        Get
            Return Me._ROOMCATCODE
        End Get
        Set(ByVal value As String)
            Me._ROOMCATCODE = value
        End Set
    End Property
    Public Property ROOMCATEGORY() As String
        Get
            Return Me._ROOMCATEGORY
        End Get
        Set(ByVal value As String)
            Me._ROOMCATEGORY = value
        End Set
    End Property
    Public Property IMPLANT_AMT() As Double
        Get
            Return Me._IMPLANT_AMT
        End Get
        Set(ByVal value As Double)
            Me._IMPLANT_AMT = value
        End Set
    End Property
    Public Property SPECIALDISPOSABLES_AMT() As Double
        Get
            Return Me._SPECIALDISPOSABLES_AMT
        End Get
        Set(ByVal value As Double)
            Me._SPECIALDISPOSABLES_AMT = value
        End Set
    End Property
    Public Property SURGERY_AMT() As Double
        Get
            Return Me._SURGERY_AMT
        End Get
        Set(ByVal value As Double)
            Me._SURGERY_AMT = value
        End Set
    End Property
    Public Property SPECIALINVESTIGATION_AMT() As Double
        Get
            Return Me._SPECIALINVESTIGATION_AMT
        End Get
        Set(ByVal value As Double)
            Me._SPECIALINVESTIGATION_AMT = value
        End Set
    End Property
    Public Property ROOM_AMT() As Double
        Get
            Return Me._ROOM_AMT
        End Get
        Set(ByVal value As Double)
            Me._ROOM_AMT = value
        End Set
    End Property
    Public Property InvestigationCost() As Double
        Get
            Return Me._InvestigationCost
        End Get
        Set(ByVal value As Double)
            Me._InvestigationCost = value
        End Set
    End Property
    Public Property MedicationAndOtherCharges() As Double
        Get
            Return Me._MedicationAndOtherCharges
        End Get
        Set(ByVal value As Double)
            Me._MedicationAndOtherCharges = value
        End Set
    End Property
    Public Property TOTAL_AMT() As Double
        Get
            Return Me._TOTAL_AMT
        End Get
        Set(ByVal value As Double)
            Me._TOTAL_AMT = value
        End Set
    End Property

    Public Property ESTAMOUNT() As Double
        Get
            Return Me._ESTAMOUNT
        End Get
        Set(ByVal value As Double)
            Me._ESTAMOUNT = value
        End Set
    End Property
    Public Property TOBEADVCOLLECTED() As Double
        Get
            Return Me._TOBEADVCOLLECTED
        End Get
        Set(ByVal value As Double)
            Me._TOBEADVCOLLECTED = value
        End Set
    End Property
    Public Property PREVESTAMOUNT() As Double
        Get
            Return Me._PREVESTAMOUNT
        End Get
        Set(ByVal value As Double)
            Me._PREVESTAMOUNT = value
        End Set
    End Property
    Public Property PREVADVCOLLECTED() As Double
        Get
            Return Me._PREVADVCOLLECTED
        End Get
        Set(ByVal value As Double)
            Me._PREVADVCOLLECTED = value
        End Set
    End Property
    Public Property REMARKS() As String
        Get
            Return Me._REMARKS
        End Get
        Set(ByVal value As String)
            Me._REMARKS = value
        End Set
    End Property
    Public Property MH_CODE() As String
        Get
            Return Me._MH_CODE
        End Get
        Set(ByVal value As String)
            Me._MH_CODE = value
        End Set
    End Property
    Public Property SC_CODE() As String
        Get
            Return Me._SC_CODE
        End Get
        Set(ByVal value As String)
            Me._SC_CODE = value
        End Set
    End Property
    Public Property INS_SLNO() As String
        Get
            Return Me._INS_SLNO
        End Get
        Set(ByVal value As String)
            Me._INS_SLNO = value
        End Set
    End Property
    Public Property FINAL_ASSESSMENT() As String
        Get
            Return Me._FINAL_ASSESSMENT
        End Get
        Set(ByVal value As String)
            Me._FINAL_ASSESSMENT = value
        End Set
    End Property
    Public Property APPR_DAY() As Double
        Get
            Return Me._APPR_DAY
        End Get
        Set(ByVal value As Double)
            Me._APPR_DAY = value
        End Set
    End Property
    Public Property APPR_AMT() As Long
        Get
            Return Me._APPR_AMT
        End Get
        Set(ByVal value As Long)
            Me._APPR_AMT = value
        End Set
    End Property


    ''' <summary>
    ''' Declaration is untyped, so it takes and returns Object; a reader has to convert the value to
    ''' the type it expects.
    ''' </summary>
    Public Property Declaration()
        Get
            Return Me._Declaration
        End Get
        Set(ByVal value)
            Me._Declaration = value
        End Set
    End Property
    Public Property SurgenCode() As String
        Get
            Return Me._SurgenCode
        End Get
        Set(ByVal value As String)
            Me._SurgenCode = value
        End Set
    End Property
    Public Property LetterNo() As String
        Get
            Return Me._LetterNo
        End Get
        Set(ByVal value As String)
            Me._LetterNo = value
        End Set
    End Property
    Public Property Organisation() As String
        Get
            Return Me._Organisation
        End Get
        Set(ByVal value As String)
            Me._Organisation = value
        End Set
    End Property
    Public Property AssessmentNo() As String
        Get
            Return Me._AssessmentNo
        End Get
        Set(ByVal value As String)
            Me._AssessmentNo = value
        End Set
    End Property

End Class
