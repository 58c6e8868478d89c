''' <summary>
'''  This class denoted as DTO for Microbiology Master.   
''' </summary>
Public Class MicrobiologyResultMaster
    Inherits DTO
    Implements ICommondata


    ''' <summary>
    ''' Specimen through Remarks have no initializer, so each string here is Nothing and ReceiptDate
    ''' holds Date.MinValue until a caller assigns them; code that reads them before loading must
    ''' allow for that.
    ''' </summary>
    Public Property Specimen As String
    Public Property Investigation As String
    Public Property Smear As String
    Public Property LabNo As String
    Public Property ReceiptDate As Date
    ''' <summary>
    ''' Organism1 to Organism4 share numeric suffixes with the GCML code, remarks and description
    ''' properties and with the STR and Ogroup properties, but the class enforces no link between
    ''' them; any pairing by suffix is kept only by the code that fills and reads them.
    ''' </summary>
    Public Property Organism1 As String
    Public Property Organism2 As String
    Public Property Organism3 As String
    Public Property Organism4 As String
    Public Property GCML1Code As String
    Public Property GCML2Code As String
    Public Property GCML3Code As String
    Public Property GCML4Code As String
    Public Property GCML1Remarks As String
    Public Property GCML2Remarks As String
    Public Property GCML3Remarks As String
    Public Property GCML4Remarks As String
    Public Property Remarks As String

    ''' <summary>
    ''' One backing field serves both EntryDone and LabTechnician, so assigning either one replaces
    ''' what was stored through the other; when a loader fills both names, the later assignment
    ''' wins.
    ''' </summary>
    Private _LabTechnician As String
    ''' <summary>
    ''' The value is kept in _LabTechnician, shared with LabTechnician.
    ''' </summary>
    Public Property EntryDone As String
        Get
            Return _LabTechnician
        End Get
        Set(value As String)
            _LabTechnician = value
        End Set
    End Property
    ''' <summary>
    ''' The lab technician code (MRC_DONE); the same value as EntryDone.
    ''' </summary>
    Public Property LabTechnician As String
        Get
            Return _LabTechnician
        End Get
        Set(value As String)
            _LabTechnician = value
        End Set
    End Property
    Public Property VerifyBy As String
    Public Property VerifyByDocName As String

    ''' <summary>
    ''' Shared by OuCode and OutLet; as with _LabTechnician, there is one stored value and no
    ''' separate copy for each name.
    ''' </summary>
    Private _OutLet As String
    ''' <summary>
    ''' Stored in _OutLet, shared with OutLet.
    ''' </summary>
    Public Property OuCode As String
        Get
            Return _OutLet
        End Get
        Set(value As String)
            _OutLet = value
        End Set
    End Property
    ''' <summary>
    ''' The outlet code; the same value as OuCode.
    ''' </summary>
    Public Property OutLet As String
        Get
            Return _OutLet
        End Get
        Set(value As String)
            _OutLet = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other backing fields here, _BillBookNo sits behind a single public property, and
    ''' its accessors only store and return the value.
    ''' </summary>
    Private _BillBookNo As String
    ''' <summary>
    ''' The bill serial (BMC_SLNO), stored in _BillBookNo.
    ''' </summary>
    Public Property BillBookNo As String
        Get
            Return _BillBookNo
        End Get
        Set(value As String)
            _BillBookNo = value
        End Set
    End Property


    ''' <summary>
    ''' Shared by PdCode and TestGroup, so a write through either name is what both will return.
    ''' </summary>
    Private _TestGroup As String
    Public Property PdCode As String
        Get
            Return _TestGroup
        End Get
        Set(value As String)
            _TestGroup = value
        End Set
    End Property
    ''' <summary>
    ''' The test group (PD_CODE); the same value as PdCode.
    ''' </summary>
    Public Property TestGroup As String
        Get
            Return _TestGroup
        End Get
        Set(value As String)
            _TestGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Shared by PdSubCode and TestName, following the same single-field rule as _TestGroup.
    ''' </summary>
    Private _TestName As String
    Public Property PdSubCode As String
        Get
            Return _TestName
        End Get
        Set(value As String)
            _TestName = value
        End Set
    End Property
    ''' <summary>
    ''' The test (TSC_PDCODESUB); the same value as PdSubCode.
    ''' </summary>
    Public Property TestName As String
        Get
            Return _TestName
        End Get
        Set(value As String)
            _TestName = value
        End Set
    End Property
    Public Property WhetherCancelled As String
    Public Property WhetherPrinted As String
    Public Property SerialNo As String
    Public Property MicroNo As String


    Public Property EntryDate As DateTime

    ''' <summary>
    ''' Shared by BmcCnt and BillNo; BillBookNo keeps its own field, so setting BillNo leaves
    ''' BillBookNo unchanged.
    ''' </summary>
    Private _BillNo As String
    ''' <summary>
    ''' Stored in _BillNo, shared with BillNo.
    ''' </summary>
    Public Property BmcCnt As String
        Get
            Return _BillNo
        End Get
        Set(value As String)
            _BillNo = value
        End Set
    End Property
    ''' <summary>
    ''' The bill count (BMC_CNT); the same value as BmcCnt.
    ''' </summary>
    Public Property BillNo As String
        Get
            Return _BillNo
        End Get
        Set(value As String)
            _BillNo = value
        End Set
    End Property


    Public Property EditDate As DateTime
    ''' <summary>
    ''' HideResult and ProvisionalResult are the only members bound to ICommondata through
    ''' Implements, so code that works through that interface sees just these two values; neither
    ''' has a default, so both start as Nothing.
    ''' </summary>
    Public Property HideResult As String Implements ICommondata.HideResult
    Public Property ProvisionalResult As String Implements ICommondata.ProvisionalResult

    ''' <summary>
    ''' From here on, most string properties start as an empty string rather than Nothing, so
    ''' readers can concatenate or compare them without a null check.
    ''' </summary>
    Public Property CompletedResult As String = ""
    ''' <summary>
    ''' AntibioticList and MicroAgentList have no initializer and are Nothing on a new instance; a
    ''' caller must assign a list before adding items.
    ''' </summary>
    Public Property AntibioticList As List(Of MicrobiologyResultDetail)
    Public Property TechnicianName As String = ""
    Public Property SpecimenName As String = ""


    Public Property InvestigationName As String = ""
    Public Property STROrganism1 As String = ""
    Public Property STROrganism2 As String = ""
    Public Property STROrganism3 As String = ""
    Public Property STROrganism4 As String = ""
    Public Property STRGCML1Code As String = ""
    Public Property STRGCML2Code As String = ""
    Public Property STRGCML3Code As String = ""
    Public Property STRGCML4Code As String = ""
    Public Property Ogroup1 As String = ""
    Public Property Ogroup2 As String = ""
    Public Property Ogroup3 As String = ""
    Public Property Ogroup4 As String = ""
    Public Property STROgroup1 As String = ""
    Public Property STROgroup2 As String = ""
    Public Property STROgroup3 As String = ""
    Public Property STROgroup4 As String = ""

    ''' <summary>
    ''' unTickMIC, Tsc_Abnormal and Tsc_Panic all default to N, but Tsc_Abnormal is a Char while the
    ''' others are Strings, so comparisons must use "N"c for Tsc_Abnormal and "N" for the rest.
    ''' </summary>
    Public Property unTickMIC As String = "N"
    Public Property FluidType As String = ""
    Public Property Tsc_Abnormal As Char = "N"c
    Public Property Tsc_Panic As String = "N"
    Public Property Tsc_PanicDetails As String = ""
    ''' <summary>
    ''' Tsc_PanicDate has no initializer, so it holds DateTime.MinValue, not Nothing, until set;
    ''' compare against that value to detect an unset date.
    ''' </summary>
    Public Property Tsc_PanicDate As DateTime

    Public Property GCML1Desc As String = ""
    Public Property GCML2Desc As String = ""
    Public Property GCML3Desc As String = ""
    Public Property GCML4Desc As String = ""


    Public Property CultureReport As String = ""

    Public Property MicroAgentList As List(Of MicroAgentDetails)
    Public Property SpecimenType As String = ""
    Public Property NameSpecimenType As String = ""
    ''' <summary>
    ''' SampleVolume defaults to 0, which cannot be told apart from an explicitly recorded zero.
    ''' </summary>
    Public Property SampleVolume As Double = 0
    Public Property AnatomicalSite As String = ""
    Public Property NameAnatomicalSite As String = ""
    Public Property ReportStatus As String = ""
    Public Property ReportGeneratedTimeAsString As String = ""
    Public Property Microscopy As String = ""
    Public Property PusCells As String = ""
    Public Property EpithelialCells As String = ""
    Public Property GramStain As String = ""
    Public Property ZiehlNeelsen As String = ""
    Public Property Grading As String = ""
    Public Property MicrobiologyParamterType As String = ""
    ''' <summary>
    ''' ReceiptDateTime is a String kept apart from the Date-typed ReceiptDate; the class does not
    ''' convert between them, so each must be set on its own.
    ''' </summary>
    Public Property ReceiptDateTime As String = ""
    Public Property Culture As String = ""
    Public Property CultureName As String = ""
    Public Property Isolation As String = ""
    Public Property IsolationName As String = ""
    ''' <summary>
    ''' Comments is the one property in this block initialized to Nothing instead of an empty
    ''' string, so callers must check it for Nothing before calling string members on it.
    ''' </summary>
    Public Property Comments As String = Nothing
    Public Property FlouresantStain As String = ""
    Public Property SpecialStain As String = ""
    ''' <summary>
    ''' Each Desc property sits beside a code property of the same base name, such as
    ''' FlouresantStain, SpecialStain or Microscopy; the class does not derive descriptions from
    ''' codes, so both must be set independently.
    ''' </summary>
    Public Property FlouresantStainDesc As String = ""
    Public Property SpecialStainDesc As String = ""
    Public Property MicroscopyDesc As String = ""
    Public Property PusCellsDesc As String = ""
    Public Property EpithelialCellsDesc As String = ""
    Public Property GramStainDesc As String = ""
    Public Property ZiehlNeelsenDesc As String = ""
    Public Property GradingDesc As String = ""


    
End Class
