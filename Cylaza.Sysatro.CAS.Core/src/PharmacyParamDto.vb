''' <summary>
''' Carries one set of pharmacy settings. Most switches are held as text and are not checked here.
''' Any string, including Nothing, is accepted, and the reader compares against the values it
''' expects.
''' </summary>
Public Class PharmacyParamDto : Inherits DTO

    ''' <summary>
    ''' Ou_Code and Mh_Code start as Nothing. An object read before they are assigned carries
    ''' neither code.
    ''' </summary>
    Private _Ou_Code As String
    Private _Mh_Code As String
    ''' <summary>
    ''' Like every String field here without an initializer, this and the text settings after it
    ''' start as Nothing until a setter runs. An object that was never loaded and one loaded with
    ''' Nothing therefore look the same to a reader.
    ''' </summary>
    Private _Phc_Ptno_Req As String
    Private _Phc_Passreq As String
    Private _Phc_Cashtype As String
    Private _Phc_Phwiseadvsettlement As String
    Private _Phc_Credittype As String
    Private _Phc_Barcode As String
    Private _Phc_Complitype As String
    Private _Phc_Stockinbill As String
    Private _Phc_Ippatenttype As String
    Private _Phc_Bill_Pataddress As String
    Private _Phc_Opcredittype As String
    Private _Phc_Nameedit As String
    Private _Phc_Creditbill_Rgcode As String
    ''' <summary>
    ''' Integer settings start at 0 when never assigned, so a 0 read back can mean a stored zero or
    ''' a value that was never loaded. No range check is made, and a negative value is stored as
    ''' given.
    ''' </summary>
    Private _Phn_Salesexpirygraceday As Integer
    Private _Phc_Validinsurance_Check As String
    Private _Auto_Prescription As String
    Private _Prescription_Port As String
    Private _Psc_Prescreqfrmbill As String
    ''' <summary>
    ''' These form and direction values are plain integers with no link between them. Nothing here
    ''' requires one to be set when another is.
    ''' </summary>
    Private _Psn_Prescriptionform As Integer
    Private _Prescription_Bw As Integer
    Private _Prescription_Fw As Integer
    Private _Phn_Billform As Integer
    Private _Psn_Back As Integer
    Private _Psn_Forw As Integer
    Private _Phc_Colorprint As String
    ''' <summary>
    ''' Both token values are independent integers. Nothing here keeps the current one at or below
    ''' the total, and nothing advances either of them.
    ''' </summary>
    Private _Psn_Totbilltocken As Integer
    Private _Psn_Currentblltken As Integer
    Private _Phc_Mretmark As String
    Private _Phc_Received As String
    Private _Phc_Ret_Tobilloutletonly As String
    Private _Phc_Default_Balanceprint As String
    Private _Phc_Mretorder As String
    Private _Phc_Nonstockableret As String
    Private _Phc_Catgreq_Storreq As String
    Private _Phc_Multireq As String
    Private _Phc_Outlet As String
    Private _Phc_Directdeptissuemark As String
    Private _Phc_Purrate_Deptret As String
    Private _Psc_Reqselection As String
    Private _Autorefresh_Penreq As String
    Private _Phc_Storereqaliasentry As String
    Private _Phc_Billno As String
    Private _Psc_Bltype As String
    ''' <summary>
    ''' These numbering values are plain integers and nothing here increments any of them. In Visual
    ''' Basic, adding 1 to 2,147,483,647 with checked arithmetic raises an OverflowException rather
    ''' than wrapping.
    ''' </summary>
    Private _Psn_Lcshno As Integer
    Private _Psn_Mcshno As Integer
    Private _Psn_Lcrdno As Integer
    Private _Psn_Mcrdno As Integer
    Private _Psn_Lcmpno As Integer
    Private _Psn_Mcmpno As Integer
    Private _Psn_Linpno As Integer
    Private _Psn_Minpno As Integer
    Private _Phn_Streqno As Integer
    Private _Phn_Deptret As Integer
    Private _Psn_Issno As Integer
    Private _Phn_Medprod As Integer
    Private _Psn_Stretno As Integer
    Private _Phn_Coll As Integer
    Private _Psn_Damagno As Integer
    Private _Psn_Pettyno As Integer
    Private _Usc_Rights_Phwise As String
    Private _Phc_Single_Storeret As String
    ''' <summary>
    ''' Held as a whole number of days with no sign or upper limit enforced here.
    ''' </summary>
    Private _Phn_Expirylimitdays As Integer
    Private _Phc_Hideexpsupp As String
    Private _Psn_Cess As Integer
    Private _Phc_List_Reordlvlitem As String
    ''' <summary>
    ''' Stored as given. A value of 0 or below is accepted here, and any meaning for it is left to
    ''' the code that reads it.
    ''' </summary>
    Private _Phn_Crbilldefcopy As Integer
    Private _Psc_Print As String
    Private _Phc_Sep_Cashcollection As String
    ''' <summary>
    ''' A Date left unassigned holds Date.MinValue, 1 January 0001, not Nothing. An unset cut-off
    ''' cannot be told apart from that date unless the caller treats MinValue as unset.
    ''' </summary>
    Private _Phd_Cutoffdt As Date
    ''' <summary>
    ''' Starts at 0 until assigned and takes any Integer, including negatives. A 0 read back cannot
    ''' be told apart from a value that was never loaded.
    ''' </summary>
    Private _Phn_Advform As Integer
    Private _Phc_Footer As String
    Private _InsPrintneeded As String
    Private _Phc_Qmanagtoken As String
    ''' <summary>
    ''' These two strings start as empty rather than Nothing, unlike the other text settings. A
    ''' caller that tests them for Nothing sees False even before they are loaded.
    ''' </summary>
    Private _CreditBillForRegPat As String = ""
    Private _StickerPrint As String = ""
    ''' <summary>
    ''' No range is enforced here, and a negative value is stored as given.
    ''' </summary>
    Private _Pcn_Creditdecround As Integer

    ''' <summary>
    ''' Every property in the class is a plain pass-through. The getter returns the field and the
    ''' setter overwrites it, with no validation, trimming, change event or link to another
    ''' property. None is Overridable, so a derived class cannot replace this behaviour.
    ''' </summary>
    Public Property Ou_Code() As String
        Get
            Return _Ou_Code
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing here clears any code set earlier. Assigning the same value twice
            ' changes nothing more, because the setter only overwrites the field.
            _Ou_Code = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing ties Mh_Code to Ou_Code. Either can be set, changed or left as Nothing without
    ''' affecting the other.
    ''' </summary>
    Public Property Mh_Code() As String
        Get
            Return _Mh_Code
        End Get
        Set(ByVal value As String)
            _Mh_Code = value
        End Set
    End Property
    ''' <summary>
    ''' Readers of these text switches should know that Visual Basic's = operator treats Nothing as
    ''' equal to an empty string, while String.Equals does not. Calling a member such as Length on a
    ''' Nothing value throws NullReferenceException.
    ''' </summary>
    Public Property Phc_Ptno_Req() As String
        Get
            Return _Phc_Ptno_Req
        End Get
        Set(ByVal value As String)
            ' The value is stored exactly as given, with no trimming or case folding. So " Y" with
            ' a leading space stays distinct from "Y", and under the default Option Compare Binary
            ' a stored "y" does not match "Y".
            _Phc_Ptno_Req = value
        End Set
    End Property
    Public Property Phc_Passreq() As String
        Get
            Return _Phc_Passreq
        End Get
        Set(ByVal value As String)
            _Phc_Passreq = value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands back the stored string reference itself. Because .NET strings are
    ''' immutable, a caller cannot alter the stored setting through the returned value, only by
    ''' calling the setter.
    ''' </summary>
    Public Property Phc_Cashtype() As String
        Get
            Return _Phc_Cashtype
        End Get
        Set(ByVal value As String)
            _Phc_Cashtype = value
        End Set
    End Property
    Public Property Phc_Phwiseadvsettlement() As String
        Get
            Return _Phc_Phwiseadvsettlement
        End Get
        Set(ByVal value As String)
            _Phc_Phwiseadvsettlement = value
        End Set
    End Property
    ''' <summary>
    ''' A setter call replaces the earlier value outright. No history is kept, so the previous text
    ''' cannot be recovered from this object.
    ''' </summary>
    Public Property Phc_Credittype() As String
        Get
            Return _Phc_Credittype
        End Get
        Set(ByVal value As String)
            _Phc_Credittype = value
        End Set
    End Property
    Public Property Phc_Barcode() As String
        Get
            Return _Phc_Barcode
        End Get
        Set(ByVal value As String)
            _Phc_Barcode = value
        End Set
    End Property
    Public Property Phc_Complitype() As String
        Get
            Return _Phc_Complitype
        End Get
        Set(ByVal value As String)
            _Phc_Complitype = value
        End Set
    End Property
    Public Property Phc_Stockinbill() As String
        Get
            Return _Phc_Stockinbill
        End Get
        Set(ByVal value As String)
            _Phc_Stockinbill = value
        End Set
    End Property
    Public Property Phc_Ippatenttype() As String
        Get
            Return _Phc_Ippatenttype
        End Get
        Set(ByVal value As String)
            _Phc_Ippatenttype = value
        End Set
    End Property
    Public Property Phc_Bill_Pataddress() As String
        Get
            Return _Phc_Bill_Pataddress
        End Get
        Set(ByVal value As String)
            _Phc_Bill_Pataddress = value
        End Set
    End Property
    Public Property Phc_Opcredittype() As String
        Get
            Return _Phc_Opcredittype
        End Get
        Set(ByVal value As String)
            _Phc_Opcredittype = value
        End Set
    End Property
    Public Property Phc_Nameedit() As String
        Get
            Return _Phc_Nameedit
        End Get
        Set(ByVal value As String)
            _Phc_Nameedit = value
        End Set
    End Property
    Public Property Phc_Creditbill_Rgcode() As String
        Get
            Return _Phc_Creditbill_Rgcode
        End Get
        Set(ByVal value As String)
            _Phc_Creditbill_Rgcode = value
        End Set
    End Property
    Public Property Phn_Salesexpirygraceday() As Integer
        Get
            Return _Phn_Salesexpirygraceday
        End Get
        Set(ByVal value As Integer)
            ' When a caller converts a fractional number with CInt before assigning, Visual Basic
            ' rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4. A value outside the Integer
            ' range, such as 3,000,000,000, raises OverflowException before the setter runs.
            _Phn_Salesexpirygraceday = value
        End Set
    End Property
    Public Property Phc_Validinsurance_Check() As String
        Get
            Return _Phc_Validinsurance_Check
        End Get
        Set(ByVal value As String)
            _Phc_Validinsurance_Check = value
        End Set
    End Property
    Public Property Auto_Prescription() As String
        Get
            Return _Auto_Prescription
        End Get
        Set(ByVal value As String)
            _Auto_Prescription = value
        End Set
    End Property
    Public Property Prescription_Port() As String
        Get
            Return _Prescription_Port
        End Get
        Set(ByVal value As String)
            _Prescription_Port = value
        End Set
    End Property
    Public Property Psc_Prescreqfrmbill() As String
        Get
            Return _Psc_Prescreqfrmbill
        End Get
        Set(ByVal value As String)
            _Psc_Prescreqfrmbill = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0 when never assigned, like every Integer property here. The getter returns
    ''' whatever was last stored, including a negative number.
    ''' </summary>
    Public Property Psn_Prescriptionform() As Integer
        Get
            Return _Psn_Prescriptionform
        End Get
        Set(ByVal value As Integer)
            _Psn_Prescriptionform = value
        End Set
    End Property
    Public Property Prescription_Bw() As Integer
        Get
            Return _Prescription_Bw
        End Get
        Set(ByVal value As Integer)
            _Prescription_Bw = value
        End Set
    End Property
    Public Property Prescription_Fw() As Integer
        Get
            Return _Prescription_Fw
        End Get
        Set(ByVal value As Integer)
            _Prescription_Fw = value
        End Set
    End Property
    Public Property Phn_Billform() As Integer
        Get
            Return _Phn_Billform
        End Get
        Set(ByVal value As Integer)
            _Phn_Billform = value
        End Set
    End Property
    Public Property Psn_Back() As Integer
        Get
            Return _Psn_Back
        End Get
        Set(ByVal value As Integer)
            _Psn_Back = value
        End Set
    End Property
    Public Property Psn_Forw() As Integer
        Get
            Return _Psn_Forw
        End Get
        Set(ByVal value As Integer)
            _Psn_Forw = value
        End Set
    End Property
    Public Property Phc_Colorprint() As String
        Get
            Return _Phc_Colorprint
        End Get
        Set(ByVal value As String)
            _Phc_Colorprint = value
        End Set
    End Property
    Public Property Psn_Totbilltocken() As Integer
        Get
            Return _Psn_Totbilltocken
        End Get
        Set(ByVal value As Integer)
            _Psn_Totbilltocken = value
        End Set
    End Property
    Public Property Psn_Currentblltken() As Integer
        Get
            Return _Psn_Currentblltken
        End Get
        Set(ByVal value As Integer)
            _Psn_Currentblltken = value
        End Set
    End Property
    Public Property Phc_Mretmark() As String
        Get
            Return _Phc_Mretmark
        End Get
        Set(ByVal value As String)
            _Phc_Mretmark = value
        End Set
    End Property
    Public Property Phc_Received() As String
        Get
            Return _Phc_Received
        End Get
        Set(ByVal value As String)
            _Phc_Received = value
        End Set
    End Property
    Public Property Phc_Ret_Tobilloutletonly() As String
        Get
            Return _Phc_Ret_Tobilloutletonly
        End Get
        Set(ByVal value As String)
            _Phc_Ret_Tobilloutletonly = value
        End Set
    End Property
    Public Property Phc_Default_Balanceprint() As String
        Get
            Return _Phc_Default_Balanceprint
        End Get
        Set(ByVal value As String)
            _Phc_Default_Balanceprint = value
        End Set
    End Property
    Public Property Phc_Mretorder() As String
        Get
            Return _Phc_Mretorder
        End Get
        Set(ByVal value As String)
            _Phc_Mretorder = value
        End Set
    End Property
    Public Property Phc_Nonstockableret() As String
        Get
            Return _Phc_Nonstockableret
        End Get
        Set(ByVal value As String)
            _Phc_Nonstockableret = value
        End Set
    End Property
    Public Property Phc_Catgreq_Storreq() As String
        Get
            Return _Phc_Catgreq_Storreq
        End Get
        Set(ByVal value As String)
            _Phc_Catgreq_Storreq = value
        End Set
    End Property
    Public Property Phc_Multireq() As String
        Get
            Return _Phc_Multireq
        End Get
        Set(ByVal value As String)
            _Phc_Multireq = value
        End Set
    End Property
    Public Property Phc_Outlet() As String
        Get
            Return _Phc_Outlet
        End Get
        Set(ByVal value As String)
            _Phc_Outlet = value
        End Set
    End Property
    Public Property Phc_Directdeptissuemark() As String
        Get
            Return _Phc_Directdeptissuemark
        End Get
        Set(ByVal value As String)
            _Phc_Directdeptissuemark = value
        End Set
    End Property
    Public Property Phc_Purrate_Deptret() As String
        Get
            Return _Phc_Purrate_Deptret
        End Get
        Set(ByVal value As String)
            _Phc_Purrate_Deptret = value
        End Set
    End Property
    Public Property Psc_Reqselection() As String
        Get
            Return _Psc_Reqselection
        End Get
        Set(ByVal value As String)
            _Psc_Reqselection = value
        End Set
    End Property
    Public Property Autorefresh_Penreq() As String
        Get
            Return _Autorefresh_Penreq
        End Get
        Set(ByVal value As String)
            _Autorefresh_Penreq = value
        End Set
    End Property
    Public Property Phc_Storereqaliasentry() As String
        Get
            Return _Phc_Storereqaliasentry
        End Get
        Set(ByVal value As String)
            _Phc_Storereqaliasentry = value
        End Set
    End Property
    ''' <summary>
    ''' Held as text, unlike the Integer numbering properties below, so leading zeros survive: "007"
    ''' and "7" are different values under =. No arithmetic can be done on it without a conversion
    ''' such as CInt, which throws InvalidCastException for non-numeric text.
    ''' </summary>
    Public Property Phc_Billno() As String
        Get
            Return _Phc_Billno
        End Get
        Set(ByVal value As String)
            _Phc_Billno = value
        End Set
    End Property
    Public Property Psc_Bltype() As String
        Get
            Return _Psc_Bltype
        End Get
        Set(ByVal value As String)
            _Psc_Bltype = value
        End Set
    End Property
    ''' <summary>
    ''' Each numbering property is set on its own, so assigning Psn_Lcshno leaves the others at
    ''' their previous values. If a caller stops partway through assigning a group, the object holds
    ''' a mix of old and new numbers.
    ''' </summary>
    Public Property Psn_Lcshno() As Integer
        Get
            Return _Psn_Lcshno
        End Get
        Set(ByVal value As Integer)
            _Psn_Lcshno = value
        End Set
    End Property
    Public Property Psn_Mcshno() As Integer
        Get
            Return _Psn_Mcshno
        End Get
        Set(ByVal value As Integer)
            _Psn_Mcshno = value
        End Set
    End Property
    Public Property Psn_Lcrdno() As Integer
        Get
            Return _Psn_Lcrdno
        End Get
        Set(ByVal value As Integer)
            _Psn_Lcrdno = value
        End Set
    End Property
    Public Property Psn_Mcrdno() As Integer
        Get
            Return _Psn_Mcrdno
        End Get
        Set(ByVal value As Integer)
            _Psn_Mcrdno = value
        End Set
    End Property
    Public Property Psn_Lcmpno() As Integer
        Get
            Return _Psn_Lcmpno
        End Get
        Set(ByVal value As Integer)
            _Psn_Lcmpno = value
        End Set
    End Property
    Public Property Psn_Mcmpno() As Integer
        Get
            Return _Psn_Mcmpno
        End Get
        Set(ByVal value As Integer)
            _Psn_Mcmpno = value
        End Set
    End Property
    Public Property Psn_Linpno() As Integer
        Get
            Return _Psn_Linpno
        End Get
        Set(ByVal value As Integer)
            _Psn_Linpno = value
        End Set
    End Property
    Public Property Psn_Minpno() As Integer
        Get
            Return _Psn_Minpno
        End Get
        Set(ByVal value As Integer)
            _Psn_Minpno = value
        End Set
    End Property
    Public Property Phn_Streqno() As Integer
        Get
            Return _Phn_Streqno
        End Get
        Set(ByVal value As Integer)
            _Phn_Streqno = value
        End Set
    End Property
    Public Property Phn_Deptret() As Integer
        Get
            Return _Phn_Deptret
        End Get
        Set(ByVal value As Integer)
            _Phn_Deptret = value
        End Set
    End Property
    Public Property Psn_Issno() As Integer
        Get
            Return _Psn_Issno
        End Get
        Set(ByVal value As Integer)
            _Psn_Issno = value
        End Set
    End Property
    Public Property Phn_Medprod() As Integer
        Get
            Return _Phn_Medprod
        End Get
        Set(ByVal value As Integer)
            _Phn_Medprod = value
        End Set
    End Property
    Public Property Psn_Stretno() As Integer
        Get
            Return _Psn_Stretno
        End Get
        Set(ByVal value As Integer)
            _Psn_Stretno = value
        End Set
    End Property
    Public Property Phn_Coll() As Integer
        Get
            Return _Phn_Coll
        End Get
        Set(ByVal value As Integer)
            _Phn_Coll = value
        End Set
    End Property
    Public Property Psn_Damagno() As Integer
        Get
            Return _Psn_Damagno
        End Get
        Set(ByVal value As Integer)
            _Psn_Damagno = value
        End Set
    End Property
    Public Property Psn_Pettyno() As Integer
        Get
            Return _Psn_Pettyno
        End Get
        Set(ByVal value As Integer)
            _Psn_Pettyno = value
        End Set
    End Property
    ''' <summary>
    ''' Held as a single string. Nothing here splits or parses it, so any structure inside it is
    ''' left for the reader to interpret.
    ''' </summary>
    Public Property Usc_Rights_Phwise() As String
        Get
            Return _Usc_Rights_Phwise
        End Get
        Set(ByVal value As String)
            _Usc_Rights_Phwise = value
        End Set
    End Property
    Public Property Phc_Single_Storeret() As String
        Get
            Return _Phc_Single_Storeret
        End Get
        Set(ByVal value As String)
            _Phc_Single_Storeret = value
        End Set
    End Property
    ''' <summary>
    ''' A negative number of days is returned unchanged. Date arithmetic that subtracts this value
    ''' with AddDays therefore moves the other way: with -30 it lands 30 days ahead instead of 30
    ''' days behind.
    ''' </summary>
    Public Property Phn_Expirylimitdays() As Integer
        Get
            Return _Phn_Expirylimitdays
        End Get
        Set(ByVal value As Integer)
            _Phn_Expirylimitdays = value
        End Set
    End Property
    Public Property Phc_Hideexpsupp() As String
        Get
            Return _Phc_Hideexpsupp
        End Get
        Set(ByVal value As String)
            _Phc_Hideexpsupp = value
        End Set
    End Property
    ''' <summary>
    ''' Held as a whole number, so a fractional value such as 2.5 cannot be kept. Converting it with
    ''' CInt stores 2, because Visual Basic rounds half to even.
    ''' </summary>
    Public Property Psn_Cess() As Integer
        Get
            Return _Psn_Cess
        End Get
        Set(ByVal value As Integer)
            _Psn_Cess = value
        End Set
    End Property
    Public Property Phc_List_Reordlvlitem() As String
        Get
            Return _Phc_List_Reordlvlitem
        End Get
        Set(ByVal value As String)
            _Phc_List_Reordlvlitem = value
        End Set
    End Property
    Public Property Phn_Crbilldefcopy() As Integer
        Get
            Return _Phn_Crbilldefcopy
        End Get
        Set(ByVal value As Integer)
            _Phn_Crbilldefcopy = value
        End Set
    End Property
    Public Property Psc_Print() As String
        Get
            Return _Psc_Print
        End Get
        Set(ByVal value As String)
            _Psc_Print = value
        End Set
    End Property
    Public Property Phc_Sep_Cashcollection() As String
        Get
            Return _Phc_Sep_Cashcollection
        End Get
        Set(ByVal value As String)
            _Phc_Sep_Cashcollection = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning Nothing to this property stores Date.MinValue, the same as never assigning it.
    ''' </summary>
    Public Property Phd_Cutoffdt() As Date
        Get
            ' A never-set value is Date.MinValue, which compares earlier than every real date. A
            ' test such as someDate > Phd_Cutoffdt is therefore True for any date the caller
            ' supplies.
            Return _Phd_Cutoffdt
        End Get
        Set(ByVal value As Date)
            ' The full Date is stored, time of day included. A cut-off holding 15:30 on a day and
            ' one holding midnight on the same day compare differently, so a caller wanting whole
            ' days should assign the value's .Date.
            _Phd_Cutoffdt = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 until assigned. It is set independently of Phn_Billform and Psn_Prescriptionform,
    ''' and changing one leaves the others as they were.
    ''' </summary>
    Public Property Phn_Advform() As Integer
        Get
            Return _Phn_Advform
        End Get
        Set(ByVal value As Integer)
            _Phn_Advform = value
        End Set
    End Property
    ''' <summary>
    ''' Footer text is kept as given, with any line breaks and any length. Nothing here wraps or
    ''' truncates it.
    ''' </summary>
    Public Property Phc_Footer() As String
        Get
            Return _Phc_Footer
        End Get
        Set(ByVal value As String)
            _Phc_Footer = value
        End Set
    End Property
    ''' <summary>
    ''' Like the other text switches, this starts as Nothing. A test of InsPrintneeded = "" is True
    ''' both when it is unloaded and when it is set to an empty string.
    ''' </summary>
    Public Property InsPrintneeded() As String
        Get
            Return _InsPrintneeded
        End Get
        Set(ByVal value As String)
            _InsPrintneeded = value
        End Set
    End Property
    ''' <summary>
    ''' Held as text even though the token counts nearby are Integers. No conversion takes place
    ''' between this value and Psn_Totbilltocken or Psn_Currentblltken.
    ''' </summary>
    Public Property Phc_Qmanagtoken() As String
        Get
            Return _Phc_Qmanagtoken
        End Get
        Set(ByVal value As String)
            _Phc_Qmanagtoken = value
        End Set
    End Property
    ''' <summary>
    ''' Because the field starts as "", reading this on a fresh object returns an empty string.
    ''' Calling Length or Trim on it works until a caller assigns Nothing, after which those calls
    ''' throw NullReferenceException.
    ''' </summary>
    Public Property CreditBillForRegPat() As String
        Get
            Return _CreditBillForRegPat
        End Get
        Set(ByVal value As String)
            ' The setter does not restore the initial empty value. Assigning Nothing stores
            ' Nothing, and from then on the property behaves like the other text settings.
            _CreditBillForRegPat = value
        End Set
    End Property


    ''' <summary>
    ''' Behaves like CreditBillForRegPat: it reads as an empty string when never set. An Is Nothing
    ''' check returns False until a caller explicitly assigns Nothing.
    ''' </summary>
    Public Property StickerPrint() As String
        Get
            Return _StickerPrint
        End Get
        Set(ByVal value As String)
            _StickerPrint = value
        End Set
    End Property

    Public Property Pcn_Creditdecround() As Integer
        Get
            Return _Pcn_Creditdecround
        End Get
        Set(ByVal value As Integer)
            ' The property applies no rounding or adjustment of its own. It stores the Integer,
            ' and the getter returns it unchanged.
            _Pcn_Creditdecround = value
        End Set
    End Property
End Class
