''' <summary>
''' Holds one flat record of 161 Long values and one String. Each value is a read-write property
''' over its own private backing field, with nothing in between. Apart from GISlno and
''' PCC_COORDINATEID, the Long properties come in runs of eight numbered 1 to 8. Each run is grouped
''' by a prefix (UBUCEXAM, UPALEXAM, UBUCPALEXAM, LLINGEXAM, LBUCEXAM, LLINGBUCEXAM) and by a suffix
''' that starts with R or L. Nothing is validated, computed or linked, so setting one property never
''' changes another. A fresh instance reads 0 for every Long and Nothing for the String, and callers
''' may fill and read members in any order.
''' </summary>
Public Class ExmEntryDentalExamDto
    ''' <summary>
    ''' Pass-through to _GISlno, the only Long here that sits outside the numbered runs. A new
    ''' instance already returns 0 from it, so a reader cannot tell an unset value from an explicit
    ''' 0 by looking at this property alone.
    ''' </summary>
    Public Property GISlno() As Long
        Get
            Return _GISlno
        End Get
        Set(ByVal value As Long)
            ' Stores the incoming value exactly as given: zero, negative and Long.MaxValue are all
            ' accepted, because no setter in this class checks a range.
            _GISlno = value
        End Set
    End Property
    ''' <summary>
    ''' Declared after the property that reads it, as every backing field here is. VB resolves class
    ''' members regardless of their textual order, so this layout only affects reading. Each field
    ''' belongs to exactly one property, and no field is shared.
    ''' </summary>
    Private _GISlno As Long
    ''' <summary>
    ''' First of eight properties, PCN_UBUCEXAM_RPOC1 to RPOC8, each with its own field. The index
    ''' is spelled into the name rather than held in an array, so code that wants entry n must name
    ''' the property for n. For example, n = 3 maps to PCN_UBUCEXAM_RPOC3, and writing 5 there
    ''' leaves RPOC2 and RPOC4 at whatever they held.
    ''' </summary>
    Public Property PCN_UBUCEXAM_RPOC1() As Long
        Get
            Return _PCN_UBUCEXAM_RPOC1
        End Get
        Set(ByVal value As Long)
            ' Like every setter in the runs, this touches only its own field. Writing RPOC2 = 7
            ' after RPOC1 = 7 stores two separate copies of 7, not a shared value.
            _PCN_UBUCEXAM_RPOC1 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RPOC1 As Long
    Public Property PCN_UBUCEXAM_RPOC2() As Long
        Get
            Return _PCN_UBUCEXAM_RPOC2
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RPOC2 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RPOC2 As Long
    Public Property PCN_UBUCEXAM_RPOC3() As Long
        Get
            Return _PCN_UBUCEXAM_RPOC3
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RPOC3 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RPOC3 As Long
    Public Property PCN_UBUCEXAM_RPOC4() As Long
        Get
            Return _PCN_UBUCEXAM_RPOC4
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RPOC4 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RPOC4 As Long
    Public Property PCN_UBUCEXAM_RPOC5() As Long
        Get
            Return _PCN_UBUCEXAM_RPOC5
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RPOC5 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RPOC5 As Long
    Public Property PCN_UBUCEXAM_RPOC6() As Long
        Get
            Return _PCN_UBUCEXAM_RPOC6
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RPOC6 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RPOC6 As Long
    Public Property PCN_UBUCEXAM_RPOC7() As Long
        Get
            Return _PCN_UBUCEXAM_RPOC7
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RPOC7 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RPOC7 As Long
    Public Property PCN_UBUCEXAM_RPOC8() As Long
        Get
            Return _PCN_UBUCEXAM_RPOC8
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RPOC8 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RPOC8 As Long
    ''' <summary>
    ''' The L run mirrors the R run above, index for index: LPOC1 to LPOC8 pair with RPOC1 to RPOC8
    ''' only through the matching digit. Nothing in the class keeps the two sides in step, so each
    ''' side has to be set on its own.
    ''' </summary>
    Public Property PCN_UBUCEXAM_LPOC1() As Long
        Get
            Return _PCN_UBUCEXAM_LPOC1
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LPOC1 = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0 like every Long field in this class. An object where only the RPOC run was
    ''' filled still returns 0 from all eight LPOC properties.
    ''' </summary>
    Private _PCN_UBUCEXAM_LPOC1 As Long
    Public Property PCN_UBUCEXAM_LPOC2() As Long
        Get
            Return _PCN_UBUCEXAM_LPOC2
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LPOC2 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LPOC2 As Long
    Public Property PCN_UBUCEXAM_LPOC3() As Long
        Get
            Return _PCN_UBUCEXAM_LPOC3
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LPOC3 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LPOC3 As Long
    Public Property PCN_UBUCEXAM_LPOC4() As Long
        Get
            Return _PCN_UBUCEXAM_LPOC4
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LPOC4 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LPOC4 As Long
    Public Property PCN_UBUCEXAM_LPOC5() As Long
        Get
            Return _PCN_UBUCEXAM_LPOC5
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LPOC5 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LPOC5 As Long
    Public Property PCN_UBUCEXAM_LPOC6() As Long
        Get
            Return _PCN_UBUCEXAM_LPOC6
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LPOC6 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LPOC6 As Long
    Public Property PCN_UBUCEXAM_LPOC7() As Long
        Get
            Return _PCN_UBUCEXAM_LPOC7
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LPOC7 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LPOC7 As Long
    Public Property PCN_UBUCEXAM_LPOC8() As Long
        Get
            Return _PCN_UBUCEXAM_LPOC8
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LPOC8 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LPOC8 As Long
    ''' <summary>
    ''' Third run of the UBUCEXAM block, RREC1 to RREC8, using the same one-field-per-property
    ''' storage. With POC and REC runs on both the R and L sides, the UBUCEXAM block totals 4 runs ×
    ''' 8 = 32 Long properties.
    ''' </summary>
    Public Property PCN_UBUCEXAM_RREC1() As Long
        Get
            Return _PCN_UBUCEXAM_RREC1
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RREC1 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RREC1 As Long
    Public Property PCN_UBUCEXAM_RREC2() As Long
        Get
            Return _PCN_UBUCEXAM_RREC2
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RREC2 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RREC2 As Long
    Public Property PCN_UBUCEXAM_RREC3() As Long
        Get
            Return _PCN_UBUCEXAM_RREC3
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RREC3 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RREC3 As Long
    Public Property PCN_UBUCEXAM_RREC4() As Long
        Get
            Return _PCN_UBUCEXAM_RREC4
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RREC4 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RREC4 As Long
    Public Property PCN_UBUCEXAM_RREC5() As Long
        Get
            Return _PCN_UBUCEXAM_RREC5
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RREC5 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RREC5 As Long
    Public Property PCN_UBUCEXAM_RREC6() As Long
        Get
            Return _PCN_UBUCEXAM_RREC6
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RREC6 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RREC6 As Long
    Public Property PCN_UBUCEXAM_RREC7() As Long
        Get
            Return _PCN_UBUCEXAM_RREC7
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RREC7 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RREC7 As Long
    Public Property PCN_UBUCEXAM_RREC8() As Long
        Get
            Return _PCN_UBUCEXAM_RREC8
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_RREC8 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_RREC8 As Long
    ''' <summary>
    ''' Closes the UBUCEXAM block with LREC1 to LREC8. The suffix letter again selects R or L and
    ''' the digit selects the index, so LREC8 is the last of the 32 properties in this block.
    ''' </summary>
    Public Property PCN_UBUCEXAM_LREC1() As Long
        Get
            Return _PCN_UBUCEXAM_LREC1
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LREC1 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LREC1 As Long
    Public Property PCN_UBUCEXAM_LREC2() As Long
        Get
            Return _PCN_UBUCEXAM_LREC2
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LREC2 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LREC2 As Long
    Public Property PCN_UBUCEXAM_LREC3() As Long
        Get
            Return _PCN_UBUCEXAM_LREC3
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LREC3 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LREC3 As Long
    Public Property PCN_UBUCEXAM_LREC4() As Long
        Get
            Return _PCN_UBUCEXAM_LREC4
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LREC4 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LREC4 As Long
    Public Property PCN_UBUCEXAM_LREC5() As Long
        Get
            Return _PCN_UBUCEXAM_LREC5
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LREC5 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LREC5 As Long
    Public Property PCN_UBUCEXAM_LREC6() As Long
        Get
            Return _PCN_UBUCEXAM_LREC6
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LREC6 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LREC6 As Long
    Public Property PCN_UBUCEXAM_LREC7() As Long
        Get
            Return _PCN_UBUCEXAM_LREC7
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LREC7 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LREC7 As Long
    Public Property PCN_UBUCEXAM_LREC8() As Long
        Get
            Return _PCN_UBUCEXAM_LREC8
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCEXAM_LREC8 = value
        End Set
    End Property
    Private _PCN_UBUCEXAM_LREC8 As Long
    ''' <summary>
    ''' Starts the UPALEXAM block, laid out exactly like UBUCEXAM: RPOC, LPOC, RREC and LREC runs of
    ''' eight each, 32 in all. The two blocks share suffixes but not storage, so PCN_UPALEXAM_RPOC1
    ''' and PCN_UBUCEXAM_RPOC1 are independent values.
    ''' </summary>
    Public Property PCN_UPALEXAM_RPOC1() As Long
        Get
            Return _PCN_UPALEXAM_RPOC1
        End Get
        Set(ByVal value As Long)
            ' Assignment goes straight to the field. Setting the same property twice keeps only
            ' the second value; for example, 2 then 6 leaves 6 with no record of the 2.
            _PCN_UPALEXAM_RPOC1 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RPOC1 As Long
    Public Property PCN_UPALEXAM_RPOC2() As Long
        Get
            Return _PCN_UPALEXAM_RPOC2
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RPOC2 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RPOC2 As Long
    Public Property PCN_UPALEXAM_RPOC3() As Long
        Get
            Return _PCN_UPALEXAM_RPOC3
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RPOC3 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RPOC3 As Long
    Public Property PCN_UPALEXAM_RPOC4() As Long
        Get
            Return _PCN_UPALEXAM_RPOC4
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RPOC4 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RPOC4 As Long
    Public Property PCN_UPALEXAM_RPOC5() As Long
        Get
            Return _PCN_UPALEXAM_RPOC5
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RPOC5 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RPOC5 As Long
    Public Property PCN_UPALEXAM_RPOC6() As Long
        Get
            Return _PCN_UPALEXAM_RPOC6
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RPOC6 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RPOC6 As Long
    Public Property PCN_UPALEXAM_RPOC7() As Long
        Get
            Return _PCN_UPALEXAM_RPOC7
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RPOC7 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RPOC7 As Long
    Public Property PCN_UPALEXAM_RPOC8() As Long
        Get
            Return _PCN_UPALEXAM_RPOC8
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RPOC8 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RPOC8 As Long
    ''' <summary>
    ''' L side of the UPALEXAM pocket-style runs, LPOC1 to LPOC8. The R and L values are
    ''' independent, just as they are in the UBUCEXAM block.
    ''' </summary>
    Public Property PCN_UPALEXAM_LPOC1() As Long
        Get
            Return _PCN_UPALEXAM_LPOC1
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LPOC1 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LPOC1 As Long
    Public Property PCN_UPALEXAM_LPOC2() As Long
        Get
            Return _PCN_UPALEXAM_LPOC2
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LPOC2 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LPOC2 As Long
    Public Property PCN_UPALEXAM_LPOC3() As Long
        Get
            Return _PCN_UPALEXAM_LPOC3
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LPOC3 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LPOC3 As Long
    Public Property PCN_UPALEXAM_LPOC4() As Long
        Get
            Return _PCN_UPALEXAM_LPOC4
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LPOC4 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LPOC4 As Long
    Public Property PCN_UPALEXAM_LPOC5() As Long
        Get
            Return _PCN_UPALEXAM_LPOC5
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LPOC5 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LPOC5 As Long
    Public Property PCN_UPALEXAM_LPOC6() As Long
        Get
            Return _PCN_UPALEXAM_LPOC6
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LPOC6 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LPOC6 As Long
    Public Property PCN_UPALEXAM_LPOC7() As Long
        Get
            Return _PCN_UPALEXAM_LPOC7
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LPOC7 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LPOC7 As Long
    Public Property PCN_UPALEXAM_LPOC8() As Long
        Get
            Return _PCN_UPALEXAM_LPOC8
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LPOC8 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LPOC8 As Long
    ''' <summary>
    ''' UPALEXAM RREC1 to RREC8, the third run of this block. Its storage and default match every
    ''' other numbered run.
    ''' </summary>
    Public Property PCN_UPALEXAM_RREC1() As Long
        Get
            Return _PCN_UPALEXAM_RREC1
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RREC1 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RREC1 As Long
    Public Property PCN_UPALEXAM_RREC2() As Long
        Get
            Return _PCN_UPALEXAM_RREC2
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RREC2 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RREC2 As Long
    Public Property PCN_UPALEXAM_RREC3() As Long
        Get
            Return _PCN_UPALEXAM_RREC3
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RREC3 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RREC3 As Long
    Public Property PCN_UPALEXAM_RREC4() As Long
        Get
            Return _PCN_UPALEXAM_RREC4
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RREC4 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RREC4 As Long
    Public Property PCN_UPALEXAM_RREC5() As Long
        Get
            Return _PCN_UPALEXAM_RREC5
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RREC5 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RREC5 As Long
    Public Property PCN_UPALEXAM_RREC6() As Long
        Get
            Return _PCN_UPALEXAM_RREC6
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RREC6 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RREC6 As Long
    Public Property PCN_UPALEXAM_RREC7() As Long
        Get
            Return _PCN_UPALEXAM_RREC7
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RREC7 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RREC7 As Long
    Public Property PCN_UPALEXAM_RREC8() As Long
        Get
            Return _PCN_UPALEXAM_RREC8
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_RREC8 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_RREC8 As Long
    ''' <summary>
    ''' Final UPALEXAM run, LREC1 to LREC8, which brings this block to its 32 properties.
    ''' </summary>
    Public Property PCN_UPALEXAM_LREC1() As Long
        Get
            Return _PCN_UPALEXAM_LREC1
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LREC1 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LREC1 As Long
    Public Property PCN_UPALEXAM_LREC2() As Long
        Get
            Return _PCN_UPALEXAM_LREC2
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LREC2 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LREC2 As Long
    Public Property PCN_UPALEXAM_LREC3() As Long
        Get
            Return _PCN_UPALEXAM_LREC3
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LREC3 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LREC3 As Long
    Public Property PCN_UPALEXAM_LREC4() As Long
        Get
            Return _PCN_UPALEXAM_LREC4
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LREC4 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LREC4 As Long
    Public Property PCN_UPALEXAM_LREC5() As Long
        Get
            Return _PCN_UPALEXAM_LREC5
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LREC5 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LREC5 As Long
    Public Property PCN_UPALEXAM_LREC6() As Long
        Get
            Return _PCN_UPALEXAM_LREC6
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LREC6 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LREC6 As Long
    Public Property PCN_UPALEXAM_LREC7() As Long
        Get
            Return _PCN_UPALEXAM_LREC7
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LREC7 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LREC7 As Long
    Public Property PCN_UPALEXAM_LREC8() As Long
        Get
            Return _PCN_UPALEXAM_LREC8
        End Get
        Set(ByVal value As Long)
            _PCN_UPALEXAM_LREC8 = value
        End Set
    End Property
    Private _PCN_UPALEXAM_LREC8 As Long
    ''' <summary>
    ''' Begins a 16-property block that carries only RMOB and LMOB runs, with no POC or REC runs.
    ''' Its prefix joins the letters of the UBUC and PAL prefixes above, but no code here derives
    ''' its values from those blocks or combines them.
    ''' </summary>
    Public Property PCN_UBUCPALEXAM_RMOB1() As Long
        Get
            Return _PCN_UBUCPALEXAM_RMOB1
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_RMOB1 = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of every UBUCEXAM and UPALEXAM field. Setting any of those leaves this one at 0
    ''' until it is assigned directly.
    ''' </summary>
    Private _PCN_UBUCPALEXAM_RMOB1 As Long
    Public Property PCN_UBUCPALEXAM_RMOB2() As Long
        Get
            Return _PCN_UBUCPALEXAM_RMOB2
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_RMOB2 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_RMOB2 As Long
    Public Property PCN_UBUCPALEXAM_RMOB3() As Long
        Get
            Return _PCN_UBUCPALEXAM_RMOB3
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_RMOB3 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_RMOB3 As Long
    Public Property PCN_UBUCPALEXAM_RMOB4() As Long
        Get
            Return _PCN_UBUCPALEXAM_RMOB4
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_RMOB4 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_RMOB4 As Long
    Public Property PCN_UBUCPALEXAM_RMOB5() As Long
        Get
            Return _PCN_UBUCPALEXAM_RMOB5
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_RMOB5 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_RMOB5 As Long
    Public Property PCN_UBUCPALEXAM_RMOB6() As Long
        Get
            Return _PCN_UBUCPALEXAM_RMOB6
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_RMOB6 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_RMOB6 As Long
    Public Property PCN_UBUCPALEXAM_RMOB7() As Long
        Get
            Return _PCN_UBUCPALEXAM_RMOB7
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_RMOB7 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_RMOB7 As Long
    Public Property PCN_UBUCPALEXAM_RMOB8() As Long
        Get
            Return _PCN_UBUCPALEXAM_RMOB8
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_RMOB8 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_RMOB8 As Long
    ''' <summary>
    ''' L side of the UBUCPALEXAM block, LMOB1 to LMOB8, paired with RMOB1 to RMOB8 by index.
    ''' Together the two runs give this block 2 × 8 = 16 properties.
    ''' </summary>
    Public Property PCN_UBUCPALEXAM_LMOB1() As Long
        Get
            Return _PCN_UBUCPALEXAM_LMOB1
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_LMOB1 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_LMOB1 As Long
    Public Property PCN_UBUCPALEXAM_LMOB2() As Long
        Get
            Return _PCN_UBUCPALEXAM_LMOB2
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_LMOB2 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_LMOB2 As Long
    Public Property PCN_UBUCPALEXAM_LMOB3() As Long
        Get
            Return _PCN_UBUCPALEXAM_LMOB3
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_LMOB3 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_LMOB3 As Long
    Public Property PCN_UBUCPALEXAM_LMOB4() As Long
        Get
            Return _PCN_UBUCPALEXAM_LMOB4
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_LMOB4 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_LMOB4 As Long
    Public Property PCN_UBUCPALEXAM_LMOB5() As Long
        Get
            Return _PCN_UBUCPALEXAM_LMOB5
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_LMOB5 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_LMOB5 As Long
    Public Property PCN_UBUCPALEXAM_LMOB6() As Long
        Get
            Return _PCN_UBUCPALEXAM_LMOB6
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_LMOB6 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_LMOB6 As Long
    Public Property PCN_UBUCPALEXAM_LMOB7() As Long
        Get
            Return _PCN_UBUCPALEXAM_LMOB7
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_LMOB7 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_LMOB7 As Long
    Public Property PCN_UBUCPALEXAM_LMOB8() As Long
        Get
            Return _PCN_UBUCPALEXAM_LMOB8
        End Get
        Set(ByVal value As Long)
            _PCN_UBUCPALEXAM_LMOB8 = value
        End Set
    End Property
    Private _PCN_UBUCPALEXAM_LMOB8 As Long
    ''' <summary>
    ''' Starts the third 32-property block, LLINGEXAM, with the same RPOC, LPOC, RREC and LREC runs
    ''' as the UBUCEXAM and UPALEXAM blocks.
    ''' </summary>
    Public Property PCN_LLINGEXAM_RPOC1() As Long
        Get
            Return _PCN_LLINGEXAM_RPOC1
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RPOC1 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RPOC1 As Long
    Public Property PCN_LLINGEXAM_RPOC2() As Long
        Get
            Return _PCN_LLINGEXAM_RPOC2
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RPOC2 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RPOC2 As Long
    Public Property PCN_LLINGEXAM_RPOC3() As Long
        Get
            Return _PCN_LLINGEXAM_RPOC3
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RPOC3 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RPOC3 As Long
    Public Property PCN_LLINGEXAM_RPOC4() As Long
        Get
            Return _PCN_LLINGEXAM_RPOC4
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RPOC4 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RPOC4 As Long
    Public Property PCN_LLINGEXAM_RPOC5() As Long
        Get
            Return _PCN_LLINGEXAM_RPOC5
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RPOC5 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RPOC5 As Long
    Public Property PCN_LLINGEXAM_RPOC6() As Long
        Get
            Return _PCN_LLINGEXAM_RPOC6
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RPOC6 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RPOC6 As Long
    Public Property PCN_LLINGEXAM_RPOC7() As Long
        Get
            Return _PCN_LLINGEXAM_RPOC7
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RPOC7 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RPOC7 As Long
    Public Property PCN_LLINGEXAM_RPOC8() As Long
        Get
            Return _PCN_LLINGEXAM_RPOC8
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RPOC8 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RPOC8 As Long
    ''' <summary>
    ''' LLINGEXAM LPOC1 to LPOC8, mirroring RPOC1 to RPOC8 by index and stored separately from them.
    ''' </summary>
    Public Property PCN_LLINGEXAM_LPOC1() As Long
        Get
            Return _PCN_LLINGEXAM_LPOC1
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LPOC1 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LPOC1 As Long
    Public Property PCN_LLINGEXAM_LPOC2() As Long
        Get
            Return _PCN_LLINGEXAM_LPOC2
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LPOC2 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LPOC2 As Long
    Public Property PCN_LLINGEXAM_LPOC3() As Long
        Get
            Return _PCN_LLINGEXAM_LPOC3
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LPOC3 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LPOC3 As Long
    Public Property PCN_LLINGEXAM_LPOC4() As Long
        Get
            Return _PCN_LLINGEXAM_LPOC4
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LPOC4 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LPOC4 As Long
    Public Property PCN_LLINGEXAM_LPOC5() As Long
        Get
            Return _PCN_LLINGEXAM_LPOC5
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LPOC5 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LPOC5 As Long
    Public Property PCN_LLINGEXAM_LPOC6() As Long
        Get
            Return _PCN_LLINGEXAM_LPOC6
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LPOC6 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LPOC6 As Long
    Public Property PCN_LLINGEXAM_LPOC7() As Long
        Get
            Return _PCN_LLINGEXAM_LPOC7
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LPOC7 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LPOC7 As Long
    Public Property PCN_LLINGEXAM_LPOC8() As Long
        Get
            Return _PCN_LLINGEXAM_LPOC8
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LPOC8 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LPOC8 As Long
    ''' <summary>
    ''' LLINGEXAM RREC1 to RREC8. It follows the same numbering, the same 0 default and the same
    ''' lack of checks as every run.
    ''' </summary>
    Public Property PCN_LLINGEXAM_RREC1() As Long
        Get
            Return _PCN_LLINGEXAM_RREC1
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RREC1 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RREC1 As Long
    Public Property PCN_LLINGEXAM_RREC2() As Long
        Get
            Return _PCN_LLINGEXAM_RREC2
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RREC2 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RREC2 As Long
    Public Property PCN_LLINGEXAM_RREC3() As Long
        Get
            Return _PCN_LLINGEXAM_RREC3
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RREC3 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RREC3 As Long
    Public Property PCN_LLINGEXAM_RREC4() As Long
        Get
            Return _PCN_LLINGEXAM_RREC4
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RREC4 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RREC4 As Long
    Public Property PCN_LLINGEXAM_RREC5() As Long
        Get
            Return _PCN_LLINGEXAM_RREC5
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RREC5 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RREC5 As Long
    Public Property PCN_LLINGEXAM_RREC6() As Long
        Get
            Return _PCN_LLINGEXAM_RREC6
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RREC6 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RREC6 As Long
    Public Property PCN_LLINGEXAM_RREC7() As Long
        Get
            Return _PCN_LLINGEXAM_RREC7
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RREC7 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RREC7 As Long
    Public Property PCN_LLINGEXAM_RREC8() As Long
        Get
            Return _PCN_LLINGEXAM_RREC8
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_RREC8 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_RREC8 As Long
    ''' <summary>
    ''' Last LLINGEXAM run, LREC1 to LREC8, which completes 32 properties for this block.
    ''' </summary>
    Public Property PCN_LLINGEXAM_LREC1() As Long
        Get
            Return _PCN_LLINGEXAM_LREC1
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LREC1 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LREC1 As Long
    Public Property PCN_LLINGEXAM_LREC2() As Long
        Get
            Return _PCN_LLINGEXAM_LREC2
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LREC2 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LREC2 As Long
    Public Property PCN_LLINGEXAM_LREC3() As Long
        Get
            Return _PCN_LLINGEXAM_LREC3
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LREC3 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LREC3 As Long
    Public Property PCN_LLINGEXAM_LREC4() As Long
        Get
            Return _PCN_LLINGEXAM_LREC4
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LREC4 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LREC4 As Long
    Public Property PCN_LLINGEXAM_LREC5() As Long
        Get
            Return _PCN_LLINGEXAM_LREC5
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LREC5 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LREC5 As Long
    Public Property PCN_LLINGEXAM_LREC6() As Long
        Get
            Return _PCN_LLINGEXAM_LREC6
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LREC6 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LREC6 As Long
    Public Property PCN_LLINGEXAM_LREC7() As Long
        Get
            Return _PCN_LLINGEXAM_LREC7
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LREC7 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LREC7 As Long
    Public Property PCN_LLINGEXAM_LREC8() As Long
        Get
            Return _PCN_LLINGEXAM_LREC8
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGEXAM_LREC8 = value
        End Set
    End Property
    Private _PCN_LLINGEXAM_LREC8 As Long
    ''' <summary>
    ''' Starts the fourth 32-property block, LBUCEXAM, in the same run order as the three blocks
    ''' before it. A caller mapping one block onto another can therefore match properties by suffix
    ''' and digit alone.
    ''' </summary>
    Public Property PCN_LBUCEXAM_RPOC1() As Long
        Get
            Return _PCN_LBUCEXAM_RPOC1
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RPOC1 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RPOC1 As Long
    Public Property PCN_LBUCEXAM_RPOC2() As Long
        Get
            Return _PCN_LBUCEXAM_RPOC2
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RPOC2 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RPOC2 As Long
    Public Property PCN_LBUCEXAM_RPOC3() As Long
        Get
            Return _PCN_LBUCEXAM_RPOC3
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RPOC3 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RPOC3 As Long
    Public Property PCN_LBUCEXAM_RPOC4() As Long
        Get
            Return _PCN_LBUCEXAM_RPOC4
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RPOC4 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RPOC4 As Long
    Public Property PCN_LBUCEXAM_RPOC5() As Long
        Get
            Return _PCN_LBUCEXAM_RPOC5
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RPOC5 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RPOC5 As Long
    Public Property PCN_LBUCEXAM_RPOC6() As Long
        Get
            Return _PCN_LBUCEXAM_RPOC6
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RPOC6 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RPOC6 As Long
    Public Property PCN_LBUCEXAM_RPOC7() As Long
        Get
            Return _PCN_LBUCEXAM_RPOC7
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RPOC7 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RPOC7 As Long
    Public Property PCN_LBUCEXAM_RPOC8() As Long
        Get
            Return _PCN_LBUCEXAM_RPOC8
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RPOC8 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RPOC8 As Long
    ''' <summary>
    ''' LBUCEXAM LPOC1 to LPOC8, with each value held in its own Long field.
    ''' </summary>
    Public Property PCN_LBUCEXAM_LPOC1() As Long
        Get
            Return _PCN_LBUCEXAM_LPOC1
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LPOC1 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LPOC1 As Long
    Public Property PCN_LBUCEXAM_LPOC2() As Long
        Get
            Return _PCN_LBUCEXAM_LPOC2
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LPOC2 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LPOC2 As Long
    Public Property PCN_LBUCEXAM_LPOC3() As Long
        Get
            Return _PCN_LBUCEXAM_LPOC3
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LPOC3 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LPOC3 As Long
    Public Property PCN_LBUCEXAM_LPOC4() As Long
        Get
            Return _PCN_LBUCEXAM_LPOC4
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LPOC4 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LPOC4 As Long
    Public Property PCN_LBUCEXAM_LPOC5() As Long
        Get
            Return _PCN_LBUCEXAM_LPOC5
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LPOC5 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LPOC5 As Long
    Public Property PCN_LBUCEXAM_LPOC6() As Long
        Get
            Return _PCN_LBUCEXAM_LPOC6
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LPOC6 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LPOC6 As Long
    Public Property PCN_LBUCEXAM_LPOC7() As Long
        Get
            Return _PCN_LBUCEXAM_LPOC7
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LPOC7 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LPOC7 As Long
    Public Property PCN_LBUCEXAM_LPOC8() As Long
        Get
            Return _PCN_LBUCEXAM_LPOC8
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LPOC8 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LPOC8 As Long
    ''' <summary>
    ''' LBUCEXAM RREC1 to RREC8. Reading any of them before it is set returns 0.
    ''' </summary>
    Public Property PCN_LBUCEXAM_RREC1() As Long
        Get
            Return _PCN_LBUCEXAM_RREC1
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RREC1 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RREC1 As Long
    Public Property PCN_LBUCEXAM_RREC2() As Long
        Get
            Return _PCN_LBUCEXAM_RREC2
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RREC2 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RREC2 As Long
    Public Property PCN_LBUCEXAM_RREC3() As Long
        Get
            Return _PCN_LBUCEXAM_RREC3
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RREC3 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RREC3 As Long
    Public Property PCN_LBUCEXAM_RREC4() As Long
        Get
            Return _PCN_LBUCEXAM_RREC4
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RREC4 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RREC4 As Long
    Public Property PCN_LBUCEXAM_RREC5() As Long
        Get
            Return _PCN_LBUCEXAM_RREC5
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RREC5 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RREC5 As Long
    Public Property PCN_LBUCEXAM_RREC6() As Long
        Get
            Return _PCN_LBUCEXAM_RREC6
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RREC6 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RREC6 As Long
    Public Property PCN_LBUCEXAM_RREC7() As Long
        Get
            Return _PCN_LBUCEXAM_RREC7
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RREC7 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RREC7 As Long
    Public Property PCN_LBUCEXAM_RREC8() As Long
        Get
            Return _PCN_LBUCEXAM_RREC8
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_RREC8 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_RREC8 As Long
    ''' <summary>
    ''' Closes the LBUCEXAM block with LREC1 to LREC8. After this run, the four 32-property blocks
    ''' account for 128 Long properties.
    ''' </summary>
    Public Property PCN_LBUCEXAM_LREC1() As Long
        Get
            Return _PCN_LBUCEXAM_LREC1
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LREC1 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LREC1 As Long
    Public Property PCN_LBUCEXAM_LREC2() As Long
        Get
            Return _PCN_LBUCEXAM_LREC2
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LREC2 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LREC2 As Long
    Public Property PCN_LBUCEXAM_LREC3() As Long
        Get
            Return _PCN_LBUCEXAM_LREC3
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LREC3 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LREC3 As Long
    Public Property PCN_LBUCEXAM_LREC4() As Long
        Get
            Return _PCN_LBUCEXAM_LREC4
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LREC4 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LREC4 As Long
    Public Property PCN_LBUCEXAM_LREC5() As Long
        Get
            Return _PCN_LBUCEXAM_LREC5
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LREC5 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LREC5 As Long
    Public Property PCN_LBUCEXAM_LREC6() As Long
        Get
            Return _PCN_LBUCEXAM_LREC6
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LREC6 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LREC6 As Long
    Public Property PCN_LBUCEXAM_LREC7() As Long
        Get
            Return _PCN_LBUCEXAM_LREC7
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LREC7 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LREC7 As Long
    Public Property PCN_LBUCEXAM_LREC8() As Long
        Get
            Return _PCN_LBUCEXAM_LREC8
        End Get
        Set(ByVal value As Long)
            _PCN_LBUCEXAM_LREC8 = value
        End Set
    End Property
    Private _PCN_LBUCEXAM_LREC8 As Long
    ''' <summary>
    ''' RMOB run of the LLINGBUCEXAM prefix, the second 16-property block, arranged like UBUCPALEXAM
    ''' with only RMOB and LMOB runs. With this block done, the numbered Long properties total 4 ×
    ''' 32 + 2 × 16 = 160, plus GISlno for 161.
    ''' </summary>
    Public Property PCN_LLINGBUCEXAM_RMOB1() As Long
        Get
            Return _PCN_LLINGBUCEXAM_RMOB1
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_RMOB1 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_RMOB1 As Long
    Public Property PCN_LLINGBUCEXAM_RMOB2() As Long
        Get
            Return _PCN_LLINGBUCEXAM_RMOB2
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_RMOB2 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_RMOB2 As Long
    Public Property PCN_LLINGBUCEXAM_RMOB3() As Long
        Get
            Return _PCN_LLINGBUCEXAM_RMOB3
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_RMOB3 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_RMOB3 As Long
    Public Property PCN_LLINGBUCEXAM_RMOB4() As Long
        Get
            Return _PCN_LLINGBUCEXAM_RMOB4
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_RMOB4 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_RMOB4 As Long
    Public Property PCN_LLINGBUCEXAM_RMOB5() As Long
        Get
            Return _PCN_LLINGBUCEXAM_RMOB5
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_RMOB5 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_RMOB5 As Long
    Public Property PCN_LLINGBUCEXAM_RMOB6() As Long
        Get
            Return _PCN_LLINGBUCEXAM_RMOB6
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_RMOB6 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_RMOB6 As Long
    Public Property PCN_LLINGBUCEXAM_RMOB7() As Long
        Get
            Return _PCN_LLINGBUCEXAM_RMOB7
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_RMOB7 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_RMOB7 As Long
    Public Property PCN_LLINGBUCEXAM_RMOB8() As Long
        Get
            Return _PCN_LLINGBUCEXAM_RMOB8
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_RMOB8 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_RMOB8 As Long
    ''' <summary>
    ''' L side of the LLINGBUCEXAM block, LMOB1 to LMOB8, and the last of the numbered runs in
    ''' declaration order.
    ''' </summary>
    Public Property PCN_LLINGBUCEXAM_LMOB1() As Long
        Get
            Return _PCN_LLINGBUCEXAM_LMOB1
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_LMOB1 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_LMOB1 As Long
    Public Property PCN_LLINGBUCEXAM_LMOB2() As Long
        Get
            Return _PCN_LLINGBUCEXAM_LMOB2
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_LMOB2 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_LMOB2 As Long
    Public Property PCN_LLINGBUCEXAM_LMOB3() As Long
        Get
            Return _PCN_LLINGBUCEXAM_LMOB3
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_LMOB3 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_LMOB3 As Long
    Public Property PCN_LLINGBUCEXAM_LMOB4() As Long
        Get
            Return _PCN_LLINGBUCEXAM_LMOB4
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_LMOB4 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_LMOB4 As Long
    Public Property PCN_LLINGBUCEXAM_LMOB5() As Long
        Get
            Return _PCN_LLINGBUCEXAM_LMOB5
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_LMOB5 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_LMOB5 As Long
    Public Property PCN_LLINGBUCEXAM_LMOB6() As Long
        Get
            Return _PCN_LLINGBUCEXAM_LMOB6
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_LMOB6 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_LMOB6 As Long
    Public Property PCN_LLINGBUCEXAM_LMOB7() As Long
        Get
            Return _PCN_LLINGBUCEXAM_LMOB7
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_LMOB7 = value
        End Set
    End Property
    Private _PCN_LLINGBUCEXAM_LMOB7 As Long
    Public Property PCN_LLINGBUCEXAM_LMOB8() As Long
        Get
            Return _PCN_LLINGBUCEXAM_LMOB8
        End Get
        Set(ByVal value As Long)
            _PCN_LLINGBUCEXAM_LMOB8 = value
        End Set
    End Property
    ''' <summary>
    ''' Last numbered backing field. Like the others, it is private and reachable only through its
    ''' matching property.
    ''' </summary>
    Private _PCN_LLINGBUCEXAM_LMOB8 As Long
    ''' <summary>
    ''' The only String member. Unlike the Long properties, it starts as Nothing, so a caller
    ''' reading it before it is set must handle Nothing. The setter stores whatever reference it is
    ''' given, Nothing included, without trimming or checking it.
    ''' </summary>
    Public Property PCC_COORDINATEID() As String
        Get
            Return _PCC_COORDINATEID
        End Get
        Set(ByVal value As String)
            ' Keeps the caller's string reference. .NET strings are immutable, so later actions by
            ' the caller cannot change the text stored here; only another assignment can.
            _PCC_COORDINATEID = value
        End Set
    End Property
    Private _PCC_COORDINATEID As String
End Class
