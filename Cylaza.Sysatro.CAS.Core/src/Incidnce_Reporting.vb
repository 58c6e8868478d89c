''' <summary>
''' Holds data only. IncidentReportDto is one flat record of string and date values with two child
''' lists; PREVACTIONS and RCATEAMMEMBERS are the row types of those lists. DamageMedicineDto wraps
''' a list of DamageMedicineItemList rows. Every property in these classes is a public read-write
''' pair over a private field, with no validation, conversion or side effect, so a caller reads back
''' exactly what it assigned. Defaults come only from field initializers, which run once when each
''' instance is created, and callers may set properties in any order.
''' </summary>
Public Class IncidentReportDto
    Inherits DTO
    ''' <summary>
    ''' A String field with no initializer starts as Nothing. The VB = operator treats Nothing and
    ''' "" as equal, but calling an instance member such as Trim or Length on a Nothing value throws
    ''' NullReferenceException. This applies to every uninitialized string field in this class.
    ''' </summary>
    Private _IRC_SLNO As String
    Private _IRC_INCIDNO As String
    ''' <summary>
    ''' Takes the local time when the instance is built, not when the value is read. An object
    ''' created at 09:30 and read at 11:00 still returns 09:30 until a caller assigns another date.
    ''' </summary>
    Private _IRD_DATE As Date = Date.Now
    Private _HL_CODE As String
    Private _HLC_LOCATION As String
    Private _IRC_PERINVOLVED As String
    Private _PT_NO As String
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so code that reads it before any assignment
    ''' can call string members without a null check.
    ''' </summary>
    Private _IRC_PERSONDETAILS As String = ""
    Private _EM_CODE As String
    Private _IRC_EMPALIAS As String
    Private _IRC_EMPNAME As String
    Private _IRC_EMPDESIG As String
    Private _IRC_OTHRDETAIL As String
    Private _IRC_INCIDENTCODES As String
    ''' <summary>
    ''' _IRC_INCIDENTDESC and _IRC_IMMEDIATECORRECTION also start as "", while their neighbours such
    ''' as _IRC_INCIDENTCODES start as Nothing. A caller therefore cannot assume one null-handling
    ''' rule across the string fields.
    ''' </summary>
    Private _IRC_INCIDENTDESC As String = ""
    Private _IRC_REPORTEMCODE As String
    Private _IRC_REPORTEMPNAME As String
    Private _IRC_REPORTHLCODE As String
    Private _IRC_REPORTHLLOCATION As String
    Private _IRC_REPEMPDESIG As String
    ''' <summary>
    ''' This is the second of four date fields set from Date.Now; the others are _IRD_DATE,
    ''' _IRD_HODDATE and _IRD_RECVDDATETIME. Each initializer calls Date.Now separately, so on a
    ''' fresh object the four values can differ by a few ticks rather than being identical.
    ''' </summary>
    Private _IRD_REPORTEDDATE As Date = Date.Now
    Private _IRC_REPORTUSCODE As String
    Private _IRC_IMMEDIATECORRECTION As String = ""
    Private _IRC_HODEMCODE As String
    Private _IRC_HODNAME As String
    Private _IRC_HODHLCODE As String
    Private _IRC_HODHLLOCATION As String
    Private _IRC_HODDESIG As String
    ''' <summary>
    ''' Defaults to the construction time, like _IRD_DATE. A fresh object therefore has a
    ''' plausible-looking date here even though no caller supplied one.
    ''' </summary>
    Private _IRD_HODDATE As Date = Date.Now
    Private _IRC_HODUSCODE As String
    Private _US_CODE As String
    Private _MH_CODE As String
    Private _IRC_INCDSTATUS As String
    Private _IRC_EDITEMPNAME As String
    Private _IRC_EDITEMPCODE As String
    Private _IRC_EDITEMPDESIG As String
    ''' <summary>
    ''' Has no initializer, so it holds Date.MinValue, which is midnight on 1 January 0001, until
    ''' assigned. Comparing against Date.MinValue tells "never set" apart from a real date. No such
    ''' marker exists for the fields initialized from Date.Now.
    ''' </summary>
    Private _IRD_EDITDATE As Date
    Private _IRC_RECEIVEDEMCODE As String
    Private _IRC_RECEIVEDEMPNAME As String
    Private _IRC_RECVDEMPDESIG As String
    ''' <summary>
    ''' Defaults to the construction time; nothing links it to _IRD_REPORTEDDATE or checks their
    ''' order.
    ''' </summary>
    Private _IRD_RECVDDATETIME As Date = Date.Now
    Private _IRC_ADVERSEEVENT As String
    Private _IRC_NEARMISS As String
    Private _IRC_SENTIENIELEVENT As String
    Private _IRC_NOHARMERROR As String
    Private _IRC_MEDICATIONERROR As String
    Private _IRC_INCCLASSIFOTHER As String
    ''' <summary>
    ''' String.Empty and "" are the same value, so this field and the others initialized with
    ''' String.Empty are non-Nothing from construction.
    ''' </summary>
    Private _IRC_INCIDENTCLASSFOTHERS As String = String.Empty
    Private _IRC_INCIDENTCLASSFREMARKS As String = String.Empty
    ''' <summary>
    ''' Starts at Date.MinValue, as do _IRD_RCADATE and _IRD_VERIFIEDDATE below. The class has four
    ''' such fields, matching the four set from Date.Now.
    ''' </summary>
    Private _IRD_EVENTDATE As Date
    Private _IRC_REFERENCE As String = String.Empty
    Private _IRD_RCADATE As Date
    Private _IRC_EVENTDETAIL As String = String.Empty
    Private _IRC_SEQUENCEOFEVENT As String = String.Empty
    ''' <summary>
    ''' Starts as Nothing, while the next field, _IRC_DEVIATION, starts as "". Setting one does not
    ''' change the other.
    ''' </summary>
    Private _IRC_ISDEVIATION As String
    Private _IRC_DEVIATION As String = String.Empty
    Private _IRC_CAUSEEFFECTDIA As String = String.Empty
    ''' <summary>
    ''' _IRC_VERIFIEDBY and _IRC_VERIFIEDBYEMPCODE start as Nothing, while _IRC_VERIFIEDREMARKS and
    ''' _IRC_VERIFIEDEMPDESIG start as "". A caller that fills only some of these fields leaves a
    ''' mix of both states.
    ''' </summary>
    Private _IRC_VERIFIEDBY As String
    Private _IRC_VERIFIEDBYEMPCODE As String
    Private _IRD_VERIFIEDDATE As Date
    Private _IRC_VERIFIEDREMARKS As String = String.Empty
    Private _IRC_VERIFIEDEMPDESIG As String = String.Empty
    ''' <summary>
    ''' Each instance gets its own empty list, so callers can Add rows at once without creating a
    ''' list first. The property setter can still replace the list, including with Nothing.
    ''' </summary>
    Private _lstPrevActions As New List(Of PREVACTIONS)
    Private _lstTeamMembers As New List(Of RCATEAMMEMBERS)

    Property IRC_SLNO() As String
        Get
            Return _IRC_SLNO
        End Get
        Set(ByVal Value As String)
            _IRC_SLNO = Value
        End Set
    End Property

    Property IRC_INCIDNO() As String
        Get
            Return _IRC_INCIDNO
        End Get
        Set(ByVal Value As String)
            _IRC_INCIDNO = Value
        End Set
    End Property

    ''' <summary>
    ''' Each date property is independent. Setting this one does not update _IRD_REPORTEDDATE or any
    ''' other date, and any Date value, including Date.MinValue, is accepted as given.
    ''' </summary>
    Property IRD_DATE() As Date
        Get
            Return _IRD_DATE
        End Get
        Set(ByVal Value As Date)
            _IRD_DATE = Value
        End Set
    End Property

    Property HL_CODE() As String
        Get
            Return _HL_CODE
        End Get
        Set(ByVal Value As String)
            _HL_CODE = Value
        End Set
    End Property

    Property HLC_LOCATION() As String
        Get
            Return _HLC_LOCATION
        End Get
        Set(ByVal Value As String)
            _HLC_LOCATION = Value
        End Set
    End Property

    Property IRC_PERINVOLVED() As String
        Get
            Return _IRC_PERINVOLVED
        End Get
        Set(ByVal Value As String)
            _IRC_PERINVOLVED = Value
        End Set
    End Property

    Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal Value As String)
            _PT_NO = Value
        End Set
    End Property

    Property IRC_PERSONDETAILS() As String
        Get
            Return _IRC_PERSONDETAILS
        End Get
        Set(ByVal Value As String)
            _IRC_PERSONDETAILS = Value
        End Set
    End Property

    Property EM_CODE() As String
        Get
            Return _EM_CODE
        End Get
        Set(ByVal Value As String)
            _EM_CODE = Value
        End Set
    End Property

    Property IRC_EMPALIAS() As String
        Get
            Return _IRC_EMPALIAS
        End Get
        Set(ByVal Value As String)
            _IRC_EMPALIAS = Value
        End Set
    End Property

    Property IRC_EMPNAME() As String
        Get
            Return _IRC_EMPNAME
        End Get
        Set(ByVal Value As String)
            _IRC_EMPNAME = Value
        End Set
    End Property

    Property IRC_EMPDESIG() As String
        Get
            Return _IRC_EMPDESIG
        End Get
        Set(ByVal Value As String)
            _IRC_EMPDESIG = Value
        End Set
    End Property

    Property IRC_OTHRDETAIL() As String
        Get
            Return _IRC_OTHRDETAIL
        End Get
        Set(ByVal Value As String)
            _IRC_OTHRDETAIL = Value
        End Set
    End Property

    Property IRC_INCIDENTCODES() As String
        Get
            Return _IRC_INCIDENTCODES
        End Get
        Set(ByVal Value As String)
            _IRC_INCIDENTCODES = Value
        End Set
    End Property

    Property IRC_INCIDENTDESC() As String
        Get
            Return _IRC_INCIDENTDESC
        End Get
        Set(ByVal Value As String)
            _IRC_INCIDENTDESC = Value
        End Set
    End Property

    Property IRC_REPORTEMCODE() As String
        Get
            Return _IRC_REPORTEMCODE
        End Get
        Set(ByVal Value As String)
            _IRC_REPORTEMCODE = Value
        End Set
    End Property

    Property IRC_REPORTEMPNAME() As String
        Get
            Return _IRC_REPORTEMPNAME
        End Get
        Set(ByVal Value As String)
            _IRC_REPORTEMPNAME = Value
        End Set
    End Property

    Property IRC_REPORTHLCODE() As String
        Get
            Return _IRC_REPORTHLCODE
        End Get
        Set(ByVal Value As String)
            _IRC_REPORTHLCODE = Value
        End Set
    End Property

    Property IRC_REPORTHLLOCATION() As String
        Get
            Return _IRC_REPORTHLLOCATION
        End Get
        Set(ByVal Value As String)
            _IRC_REPORTHLLOCATION = Value
        End Set
    End Property

    Property IRC_REPEMPDESIG() As String
        Get
            Return _IRC_REPEMPDESIG
        End Get
        Set(ByVal Value As String)
            _IRC_REPEMPDESIG = Value
        End Set
    End Property

    Property IRD_REPORTEDDATE() As Date
        Get
            Return _IRD_REPORTEDDATE
        End Get
        Set(ByVal Value As Date)
            _IRD_REPORTEDDATE = Value
        End Set
    End Property

    Property IRC_REPORTUSCODE() As String
        Get
            Return _IRC_REPORTUSCODE
        End Get
        Set(ByVal Value As String)
            _IRC_REPORTUSCODE = Value
        End Set
    End Property

    Property IRC_IMMEDIATECORRECTION() As String
        Get
            Return _IRC_IMMEDIATECORRECTION
        End Get
        Set(ByVal Value As String)
            _IRC_IMMEDIATECORRECTION = Value
        End Set
    End Property

    Property IRC_HODEMCODE() As String
        Get
            Return _IRC_HODEMCODE
        End Get
        Set(ByVal Value As String)
            _IRC_HODEMCODE = Value
        End Set
    End Property

    Property IRC_HODNAME() As String
        Get
            Return _IRC_HODNAME
        End Get
        Set(ByVal Value As String)
            _IRC_HODNAME = Value
        End Set
    End Property

    Property IRC_HODHLCODE() As String
        Get
            Return _IRC_HODHLCODE
        End Get
        Set(ByVal Value As String)
            _IRC_HODHLCODE = Value
        End Set
    End Property

    Property IRC_HODHLLOCATION() As String
        Get
            Return _IRC_HODHLLOCATION
        End Get
        Set(ByVal Value As String)
            _IRC_HODHLLOCATION = Value
        End Set
    End Property

    Property IRC_HODDESIG() As String
        Get
            Return _IRC_HODDESIG
        End Get
        Set(ByVal Value As String)
            _IRC_HODDESIG = Value
        End Set
    End Property

    Property IRD_HODDATE() As Date
        Get
            Return _IRD_HODDATE
        End Get
        Set(ByVal Value As Date)
            _IRD_HODDATE = Value
        End Set
    End Property

    Property IRC_HODUSCODE() As String
        Get
            Return _IRC_HODUSCODE
        End Get
        Set(ByVal Value As String)
            _IRC_HODUSCODE = Value
        End Set
    End Property

    Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal Value As String)
            _US_CODE = Value
        End Set
    End Property

    Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal Value As String)
            _MH_CODE = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as free text. Nothing here limits it to a set of values or changes it when the date or
    ''' verification fields are filled.
    ''' </summary>
    Property IRC_INCDSTATUS() As String
        Get
            Return _IRC_INCDSTATUS
        End Get
        Set(ByVal Value As String)
            _IRC_INCDSTATUS = Value
        End Set
    End Property

    Property IRC_EDITEMPNAME() As String
        Get
            Return _IRC_EDITEMPNAME
        End Get
        Set(ByVal Value As String)
            _IRC_EDITEMPNAME = Value
        End Set
    End Property

    Property IRC_EDITEMPCODE() As String
        Get
            Return _IRC_EDITEMPCODE
        End Get
        Set(ByVal Value As String)
            _IRC_EDITEMPCODE = Value
        End Set
    End Property

    Property IRC_EDITEMPDESIG() As String
        Get
            Return _IRC_EDITEMPDESIG
        End Get
        Set(ByVal Value As String)
            _IRC_EDITEMPDESIG = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Date.MinValue on an object whose edit fields were never assigned, because
    ''' _IRD_EDITDATE has no initializer.
    ''' </summary>
    Property IRD_EDITDATE() As Date
        Get
            Return _IRD_EDITDATE
        End Get
        Set(ByVal Value As Date)
            _IRD_EDITDATE = Value
        End Set
    End Property

    Property IRC_RECEIVEDEMCODE() As String
        Get
            Return _IRC_RECEIVEDEMCODE
        End Get
        Set(ByVal Value As String)
            _IRC_RECEIVEDEMCODE = Value
        End Set
    End Property

    Property IRC_RECEIVEDEMPNAME() As String
        Get
            Return _IRC_RECEIVEDEMPNAME
        End Get
        Set(ByVal Value As String)
            _IRC_RECEIVEDEMPNAME = Value
        End Set
    End Property

    Property IRC_RECVDEMPDESIG() As String
        Get
            Return _IRC_RECVDEMPDESIG
        End Get
        Set(ByVal Value As String)
            _IRC_RECVDEMPDESIG = Value
        End Set
    End Property

    Property IRD_RECVDDATETIME() As Date
        Get
            Return _IRD_RECVDDATETIME
        End Get
        Set(ByVal Value As Date)
            _IRD_RECVDDATETIME = Value
        End Set
    End Property

    Property IRC_ADVERSEEVENT() As String
        Get
            Return _IRC_ADVERSEEVENT
        End Get
        Set(ByVal Value As String)
            _IRC_ADVERSEEVENT = Value
        End Set
    End Property

    Property IRC_NEARMISS() As String
        Get
            Return _IRC_NEARMISS
        End Get
        Set(ByVal Value As String)
            _IRC_NEARMISS = Value
        End Set
    End Property

    Property IRC_SENTIENIELEVENT() As String
        Get
            Return _IRC_SENTIENIELEVENT
        End Get
        Set(ByVal Value As String)
            _IRC_SENTIENIELEVENT = Value
        End Set
    End Property

    Property IRC_NOHARMERROR() As String
        Get
            Return _IRC_NOHARMERROR
        End Get
        Set(ByVal Value As String)
            _IRC_NOHARMERROR = Value
        End Set
    End Property

    Property IRC_MEDICATIONERROR() As String
        Get
            Return _IRC_MEDICATIONERROR
        End Get
        Set(ByVal Value As String)
            _IRC_MEDICATIONERROR = Value
        End Set
    End Property

    Property IRC_INCCLASSIFOTHER() As String
        Get
            Return _IRC_INCCLASSIFOTHER
        End Get
        Set(ByVal Value As String)
            _IRC_INCCLASSIFOTHER = Value
        End Set
    End Property

    Property IRC_INCIDENTCLASSFOTHERS() As String
        Get
            Return _IRC_INCIDENTCLASSFOTHERS
        End Get
        Set(ByVal Value As String)
            _IRC_INCIDENTCLASSFOTHERS = Value
        End Set
    End Property

    Property IRC_INCIDENTCLASSFREMARKS() As String
        Get
            Return _IRC_INCIDENTCLASSFREMARKS
        End Get
        Set(ByVal Value As String)
            _IRC_INCIDENTCLASSFREMARKS = Value
        End Set
    End Property

    Property IRD_EVENTDATE() As Date
        Get
            Return _IRD_EVENTDATE
        End Get
        Set(ByVal Value As Date)
            _IRD_EVENTDATE = Value
        End Set
    End Property

    Property IRC_REFERENCE() As String
        Get
            Return _IRC_REFERENCE
        End Get
        Set(ByVal Value As String)
            _IRC_REFERENCE = Value
        End Set
    End Property

    Property IRD_RCADATE() As Date
        Get
            Return _IRD_RCADATE
        End Get
        Set(ByVal Value As Date)
            _IRD_RCADATE = Value
        End Set
    End Property

    Property IRC_EVENTDETAIL() As String
        Get
            Return _IRC_EVENTDETAIL
        End Get
        Set(ByVal Value As String)
            _IRC_EVENTDETAIL = Value
        End Set
    End Property

    Property IRC_SEQUENCEOFEVENT() As String
        Get
            Return _IRC_SEQUENCEOFEVENT
        End Get
        Set(ByVal Value As String)
            _IRC_SEQUENCEOFEVENT = Value
        End Set
    End Property

    Property IRC_ISDEVIATION() As String
        Get
            Return _IRC_ISDEVIATION
        End Get
        Set(ByVal Value As String)
            _IRC_ISDEVIATION = Value
        End Set
    End Property

    Property IRC_DEVIATION() As String
        Get
            Return _IRC_DEVIATION
        End Get
        Set(ByVal Value As String)
            _IRC_DEVIATION = Value
        End Set
    End Property

    Property IRC_CAUSEEFFECTDIA() As String
        Get
            Return _IRC_CAUSEEFFECTDIA
        End Get
        Set(ByVal Value As String)
            _IRC_CAUSEEFFECTDIA = Value
        End Set
    End Property

    Property IRC_VERIFIEDBY() As String
        Get
            Return _IRC_VERIFIEDBY
        End Get
        Set(ByVal Value As String)
            _IRC_VERIFIEDBY = Value
        End Set
    End Property

    Property IRC_VERIFIEDBYEMPCODE() As String
        Get
            Return _IRC_VERIFIEDBYEMPCODE
        End Get
        Set(ByVal Value As String)
            _IRC_VERIFIEDBYEMPCODE = Value
        End Set
    End Property

    Property IRD_VERIFIEDDATE() As Date
        Get
            Return _IRD_VERIFIEDDATE
        End Get
        Set(ByVal Value As Date)
            _IRD_VERIFIEDDATE = Value
        End Set
    End Property

    Property IRC_VERIFIEDREMARKS() As String
        Get
            Return _IRC_VERIFIEDREMARKS
        End Get
        Set(ByVal Value As String)
            _IRC_VERIFIEDREMARKS = Value
        End Set
    End Property

    Property IRC_VERIFIEDEMPDESIG() As String
        Get
            Return _IRC_VERIFIEDEMPDESIG
        End Get
        Set(ByVal Value As String)
            _IRC_VERIFIEDEMPDESIG = Value
        End Set
    End Property


    ''' <summary>
    ''' The getter returns the field's own List reference, not a copy, so Add, Remove or Clear on
    ''' the returned list changes this object directly. Assigning a new list replaces the reference
    ''' and discards the one built at construction.
    ''' </summary>
    Property lstPrevActions() As List(Of PREVACTIONS)
        Get
            Return _lstPrevActions
        End Get
        Set(ByVal value As List(Of PREVACTIONS))
            _lstPrevActions = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same sharing rule as lstPrevActions. The list keeps rows in insertion order;
    ''' nothing here sorts them by IRN_ORDER or rejects two members with the same code.
    ''' </summary>
    Property lstTeamMembers() As List(Of RCATEAMMEMBERS)
        Get
            Return _lstTeamMembers
        End Get
        Set(ByVal value As List(Of RCATEAMMEMBERS))
            _lstTeamMembers = value
        End Set
    End Property


    ''' <summary>
    ''' Declared after the other members, which VB allows. Its position has no effect on
    ''' initialization or on how the property below reads it, and it starts as Nothing.
    ''' </summary>
    Private _IRC_CONCERNEDHOD As String

    Property IRC_CONCERNEDHOD() As String
        Get
            Return _IRC_CONCERNEDHOD
        End Get
        Set(ByVal Value As String)
            _IRC_CONCERNEDHOD = Value
        End Set
    End Property
End Class

''' <summary>
''' One row of IncidentReportDto.lstPrevActions, with no base class. On a new row _IPN_SLNO is 0,
''' three strings are "", _IPC_STATUS is Nothing and the due date is Date.MinValue.
''' </summary>
Public Class PREVACTIONS

    ''' <summary>
    ''' Integer defaults to 0, so a row nobody numbered reads 0. Nothing here assigns sequential
    ''' values, so two rows in the same list can carry the same number.
    ''' </summary>
    Private _IPN_SLNO As Integer
    Private _IPC_ACTIONS As String = String.Empty
    Private _IPC_RESPONSIBILITY As String = String.Empty
    ''' <summary>
    ''' With no initializer, an unset due date reads Date.MinValue, 1 January 0001. Any date
    ''' comparison against today treats such a row as far in the past.
    ''' </summary>
    Private _IPD_DUEDATE As Date
    Private _IPC_REMARKS As String = String.Empty
    ''' <summary>
    ''' The only string in this class without an initializer, so it reads Nothing until assigned
    ''' while the other three strings read "".
    ''' </summary>
    Private _IPC_STATUS As String

    Property IPN_SLNO() As Integer
        Get
            Return _IPN_SLNO
        End Get
        Set(ByVal Value As Integer)
            _IPN_SLNO = Value
        End Set
    End Property

    Property IPC_ACTIONS() As String
        Get
            Return _IPC_ACTIONS
        End Get
        Set(ByVal Value As String)
            _IPC_ACTIONS = Value
        End Set
    End Property

    Property IPC_RESPONSIBILITY() As String
        Get
            Return _IPC_RESPONSIBILITY
        End Get
        Set(ByVal Value As String)
            _IPC_RESPONSIBILITY = Value
        End Set
    End Property

    Property IPD_DUEDATE() As Date
        Get
            Return _IPD_DUEDATE
        End Get
        Set(ByVal Value As Date)
            _IPD_DUEDATE = Value
        End Set
    End Property

    Property IPC_REMARKS() As String
        Get
            Return _IPC_REMARKS
        End Get
        Set(ByVal Value As String)
            _IPC_REMARKS = Value
        End Set
    End Property

    Property IPC_STATUS() As String
        Get
            Return _IPC_STATUS
        End Get
        Set(ByVal Value As String)
            _IPC_STATUS = Value
        End Set
    End Property

End Class

''' <summary>
''' One row of IncidentReportDto.lstTeamMembers, with no base class. Its three string fields start
''' as Nothing and IRN_ORDER starts at 0.
''' </summary>
Public Class RCATEAMMEMBERS
    ''' <summary>
    ''' A plain Integer with no range check, so negative values, gaps and repeats are stored exactly
    ''' as given. Any ordering must be applied by the code that reads the list.
    ''' </summary>
    Private _IRN_ORDER As Integer
    Private _IRC_TEAMMEMBERCODE As String
    Private _IRC_TEAMMEMBERNAME As String
    Private _IRC_MEMBERDESG As String

    Property IRN_ORDER() As Integer
        Get
            Return _IRN_ORDER
        End Get
        Set(ByVal Value As Integer)
            _IRN_ORDER = Value
        End Set
    End Property

    Property IRC_TEAMMEMBERCODE() As String
        Get
            Return _IRC_TEAMMEMBERCODE
        End Get
        Set(ByVal Value As String)
            _IRC_TEAMMEMBERCODE = Value
        End Set
    End Property

    Property IRC_TEAMMEMBERNAME() As String
        Get
            Return _IRC_TEAMMEMBERNAME
        End Get
        Set(ByVal Value As String)
            _IRC_TEAMMEMBERNAME = Value
        End Set
    End Property

    Property IRC_MEMBERDESG() As String
        Get
            Return _IRC_MEMBERDESG
        End Get
        Set(ByVal Value As String)
            _IRC_MEMBERDESG = Value
        End Set
    End Property
End Class

''' <summary>
''' Wraps a single list and has no other state. Unlike IncidentReportDto, it does not inherit from
''' DTO.
''' </summary>
Public Class DamageMedicineDto
    ''' <summary>
    ''' Created empty for each instance. The getter below returns this same reference, so rows added
    ''' through it are stored in this object; the setter may replace the list with another list or
    ''' with Nothing.
    ''' </summary>
    Private _DamageMedicne As New List(Of DamageMedicineItemList)
    Property DamageMedicne() As List(Of DamageMedicineItemList)
        Get
            Return _DamageMedicne
        End Get
        Set(ByVal value As List(Of DamageMedicineItemList))
            _DamageMedicne = value
        End Set
    End Property
End Class

''' <summary>
''' Despite its name, this class is one row rather than a list: it holds no collection, and each
''' instance is one element of DamageMedicineDto.DamageMedicne.
''' </summary>
Public Class DamageMedicineItemList
    ''' <summary>
    ''' Every string field in this class starts as "" except _Breakable.
    ''' </summary>
    Private _ImcSlno As String = ""
    Private _Imno As String = ""
    Private _Itcode As String = ""
    Private _Doctype As String = ""
    Private _Docno As String = ""
    Private _ItcSlno As String = ""
    ''' <summary>
    ''' Double fields start at 0. They are binary floating point, so a decimal fraction such as 0.1
    ''' is stored approximately, and sums built from these values can differ slightly from an exact
    ''' decimal total. No property here derives ItAmount or GrandAmount from a quantity, price or
    ''' rate.
    ''' </summary>
    Private _ItAmount As Double
    Private _GrandAmount As Double
    ''' <summary>
    ''' The only string field in this class without an initializer, so it reads Nothing until set.
    ''' Code that calls string members on it must handle that case.
    ''' </summary>
    Private _Breakable As String
    ''' <summary>
    ''' BreakQty, PhyQty, LooseQty, ItnStrip, ItnPack, QOH and QOHLoose are stored independently.
    ''' Changing one never recomputes another, so a caller that changes one value must update any
    ''' related values itself.
    ''' </summary>
    Private _BreakQty As Double
    Private _MrpType As String = ""
    Private _PhyQty As Double
    Private _LooseQty As Double
    Private _ItnStrip As Double
    Private _ItnPack As Double
    Private _QOH As Double
    Private _QOHLoose As Double
    Private _ItnMrp As Double
    Private _ImcOuCode As String = ""
    Private _McCode As String = ""
    Private _MccStockable As String = ""
    Private _Mcc_batchrqd As String = ""
    Private _TxCode As String = ""
    Private _Txn_Salper As Double
    ''' <summary>
    ''' Integer default 0, so rows that were never numbered all share order 0. Nothing here assigns
    ''' or checks distinct values.
    ''' </summary>
    Private _ImnOrder As Integer
    Private _ItcBatchNo As String = ""

    Property ImcSlno() As String
        Get
            Return _ImcSlno
        End Get
        Set(ByVal value As String)
            _ImcSlno = value
        End Set
    End Property

    Property Imno() As String
        Get
            Return _Imno
        End Get
        Set(ByVal value As String)
            _Imno = value
        End Set
    End Property

    Property Itcode() As String
        Get
            Return _Itcode
        End Get
        Set(ByVal value As String)
            _Itcode = value
        End Set
    End Property

    Property Doctype() As String
        Get
            Return _Doctype
        End Get
        Set(ByVal value As String)
            _Doctype = value
        End Set
    End Property

    Property Docno() As String
        Get
            Return _Docno
        End Get
        Set(ByVal value As String)
            _Docno = value
        End Set
    End Property

    Property ItcSlno() As String
        Get
            Return _ItcSlno
        End Get
        Set(ByVal value As String)
            _ItcSlno = value
        End Set
    End Property

    Property ItAmount() As Double
        Get
            Return _ItAmount
        End Get
        Set(ByVal value As Double)
            _ItAmount = value
        End Set
    End Property

    Property GrandAmount() As Double
        Get
            Return _GrandAmount
        End Get
        Set(ByVal value As Double)
            _GrandAmount = value
        End Set
    End Property

    Property Breakable() As String
        Get
            Return _Breakable
        End Get
        Set(ByVal value As String)
            _Breakable = value
        End Set
    End Property

    Property BreakQty() As Double
        Get
            Return _BreakQty
        End Get
        Set(ByVal value As Double)
            _BreakQty = value
        End Set
    End Property

    Property MrpType() As String
        Get
            Return _MrpType
        End Get
        Set(ByVal value As String)
            _MrpType = value
        End Set
    End Property

    Property PhyQty() As Double
        Get
            Return _PhyQty
        End Get
        Set(ByVal value As Double)
            _PhyQty = value
        End Set
    End Property

    Property LooseQty() As Double
        Get
            Return _LooseQty
        End Get
        Set(ByVal value As Double)
            _LooseQty = value
        End Set
    End Property

    Property ItnStrip() As Double
        Get
            Return _ItnStrip
        End Get
        Set(ByVal value As Double)
            _ItnStrip = value
        End Set
    End Property

    Property ItnPack() As Double
        Get
            Return _ItnPack
        End Get
        Set(ByVal value As Double)
            _ItnPack = value
        End Set
    End Property

    Property QOH() As Double
        Get
            Return _QOH
        End Get
        Set(ByVal value As Double)
            _QOH = value
        End Set
    End Property

    Property QOHLoose() As Double
        Get
            Return _QOHLoose
        End Get
        Set(ByVal value As Double)
            _QOHLoose = value
        End Set
    End Property

    Property ItnMrp() As Double
        Get
            Return _ItnMrp
        End Get
        Set(ByVal value As Double)
            _ItnMrp = value
        End Set
    End Property

    Property ImcOuCode() As String
        Get
            Return _ImcOuCode
        End Get
        Set(ByVal value As String)
            _ImcOuCode = value
        End Set
    End Property

    Property McCode() As String
        Get
            Return _McCode
        End Get
        Set(ByVal value As String)
            _McCode = value
        End Set
    End Property

    Property MccStockable() As String
        Get
            Return _MccStockable
        End Get
        Set(ByVal value As String)
            _MccStockable = value
        End Set
    End Property

    Property Mcc_batchrqd() As String
        Get
            Return _Mcc_batchrqd
        End Get
        Set(ByVal value As String)
            _Mcc_batchrqd = value
        End Set
    End Property

    Property TxCode() As String
        Get
            Return _TxCode
        End Get
        Set(ByVal value As String)
            _TxCode = value
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as assigned, with no rounding and no range check. A caller may store a
    ''' negative value or one above 100, and nothing here applies it to ItAmount.
    ''' </summary>
    Property Txn_Salper() As Double
        Get
            Return _Txn_Salper
        End Get
        Set(ByVal value As Double)
            _Txn_Salper = value
        End Set
    End Property

    Property ImnOrder() As Integer
        Get
            Return _ImnOrder
        End Get
        Set(ByVal value As Integer)
            _ImnOrder = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "" for every row, whatever the other fields hold. No property here requires a
    ''' value or checks it against Mcc_batchrqd.
    ''' </summary>
    Property ItcBatchNo() As String
        Get
            Return _ItcBatchNo
        End Get
        Set(ByVal value As String)
            _ItcBatchNo = value
        End Set
    End Property
End Class
