''' <summary>
''' Holds one periodontal examination as 160 Long readings plus GISlno and three strings. The count
''' comes from four prefixed groups (UBUC, UPAL, LLING, LBUC), each with POC and REC for R and L at
''' positions 1 to 8: 4 × 2 × 2 × 8 = 128. The two MOB groups add 2 × 2 × 8 = 32. No member
''' validates, converts or raises a change event, so every rule on allowed values belongs to the
''' code that fills or reads an instance.
''' </summary>
Public Class DentalExamDto
    ''' <summary>
    ''' GISlno is a Long and starts at 0. This class alone cannot tell an instance that was never
    ''' given a GISlno from one whose value is 0.
    ''' </summary>
    Private _GISlno As Long
    ''' <summary>
    ''' Every reading field is a Long that defaults to 0, so a position that was never recorded
    ''' reads the same as one recorded as 0. Any caller that needs "not measured" must track it
    ''' outside these fields. Negative values and values far beyond any clinical scale are stored
    ''' unchanged.
    ''' </summary>
    Private _UBUC_RPOC1 As Long
    ''' <summary>
    ''' Each field backs exactly one public property, whose name is the field name without the
    ''' leading underscore. UBUC_RPOC2 reads and writes _UBUC_RPOC2 and no other field. Declaration
    ''' order has no effect on behaviour.
    ''' </summary>
    Private _UBUC_RPOC2 As Long
    Private _UBUC_RPOC3 As Long
    Private _UBUC_RPOC4 As Long
    Private _UBUC_RPOC5 As Long
    Private _UBUC_RPOC6 As Long
    Private _UBUC_RPOC7 As Long
    Private _UBUC_RPOC8 As Long
    ''' <summary>
    ''' The UBUC L POC run starts here. Only the names pair _UBUC_LPOC3 with _UBUC_RPOC3, since
    ''' nothing in the class links their values.
    ''' </summary>
    Private _UBUC_LPOC1 As Long
    Private _UBUC_LPOC2 As Long
    Private _UBUC_LPOC3 As Long
    Private _UBUC_LPOC4 As Long
    Private _UBUC_LPOC5 As Long
    Private _UBUC_LPOC6 As Long
    Private _UBUC_LPOC7 As Long
    Private _UBUC_LPOC8 As Long
    ''' <summary>
    ''' R REC values for UBUC are kept in their own run, separate from the POC runs above. The UBUC
    ''' block ends at _UBUC_LREC8 with four runs of eight, 32 fields in all.
    ''' </summary>
    Private _UBUC_RREC1 As Long
    Private _UBUC_RREC2 As Long
    Private _UBUC_RREC3 As Long
    Private _UBUC_RREC4 As Long
    Private _UBUC_RREC5 As Long
    Private _UBUC_RREC6 As Long
    Private _UBUC_RREC7 As Long
    Private _UBUC_RREC8 As Long
    ''' <summary>
    ''' Last run of the UBUC block holds eight L REC values, one per position. No field exists for
    ''' any side letter other than R or L.
    ''' </summary>
    Private _UBUC_LREC1 As Long
    Private _UBUC_LREC2 As Long
    Private _UBUC_LREC3 As Long
    Private _UBUC_LREC4 As Long
    Private _UBUC_LREC5 As Long
    Private _UBUC_LREC6 As Long
    Private _UBUC_LREC7 As Long
    Private _UBUC_LREC8 As Long
    ''' <summary>
    ''' The UPAL block mirrors the UBUC block field for field. It has the same four runs of eight (R
    ''' POC, L POC, R REC, L REC), so the two prefixes give the same 32 name combinations.
    ''' </summary>
    Private _UPAL_RPOC1 As Long
    ''' <summary>
    ''' UPAL R POC positions 2 to 8 follow position 1 with no gap. A name built as "UPAL_RPOC" &amp;
    ''' n therefore matches a member for each n from 1 to 8.
    ''' </summary>
    Private _UPAL_RPOC2 As Long
    Private _UPAL_RPOC3 As Long
    Private _UPAL_RPOC4 As Long
    Private _UPAL_RPOC5 As Long
    Private _UPAL_RPOC6 As Long
    Private _UPAL_RPOC7 As Long
    Private _UPAL_RPOC8 As Long
    ''' <summary>
    ''' These UPAL L POC values are independent of the UBUC L POC values at the same positions. For
    ''' example, _UPAL_LPOC4 and _UBUC_LPOC4 may hold different numbers.
    ''' </summary>
    Private _UPAL_LPOC1 As Long
    Private _UPAL_LPOC2 As Long
    Private _UPAL_LPOC3 As Long
    Private _UPAL_LPOC4 As Long
    Private _UPAL_LPOC5 As Long
    Private _UPAL_LPOC6 As Long
    Private _UPAL_LPOC7 As Long
    Private _UPAL_LPOC8 As Long
    ''' <summary>
    ''' The UPAL R REC run is stored apart from UPAL R POC at the same position, as under UBUC.
    ''' </summary>
    Private _UPAL_RREC1 As Long
    Private _UPAL_RREC2 As Long
    Private _UPAL_RREC3 As Long
    Private _UPAL_RREC4 As Long
    Private _UPAL_RREC5 As Long
    Private _UPAL_RREC6 As Long
    Private _UPAL_RREC7 As Long
    Private _UPAL_RREC8 As Long
    ''' <summary>
    ''' The UPAL L REC run closes the UPAL block. Together with UBUC it gives 2 × 32 = 64 POC/REC
    ''' fields before the MOB fields that follow.
    ''' </summary>
    Private _UPAL_LREC1 As Long
    Private _UPAL_LREC2 As Long
    Private _UPAL_LREC3 As Long
    Private _UPAL_LREC4 As Long
    Private _UPAL_LREC5 As Long
    Private _UPAL_LREC6 As Long
    Private _UPAL_LREC7 As Long
    Private _UPAL_LREC8 As Long
    ''' <summary>
    ''' MOB has no POC/REC split and no per-prefix copy. The combined UBUCPAL prefix gives one value
    ''' per side and position, which is 16 values here against the 64 POC/REC values across UBUC and
    ''' UPAL.
    ''' </summary>
    Private _UBUCPAL_RMOB1 As Long
    ''' <summary>
    ''' UBUCPAL R MOB positions 2 to 8 have no counterpart under UBUC or UPAL. Code that walks only
    ''' the UBUC and UPAL name patterns never reaches them.
    ''' </summary>
    Private _UBUCPAL_RMOB2 As Long
    Private _UBUCPAL_RMOB3 As Long
    Private _UBUCPAL_RMOB4 As Long
    Private _UBUCPAL_RMOB5 As Long
    Private _UBUCPAL_RMOB6 As Long
    Private _UBUCPAL_RMOB7 As Long
    Private _UBUCPAL_RMOB8 As Long
    ''' <summary>
    ''' The UBUCPAL L MOB run completes the group at 2 sides × 8 positions = 16 fields.
    ''' </summary>
    Private _UBUCPAL_LMOB1 As Long
    Private _UBUCPAL_LMOB2 As Long
    Private _UBUCPAL_LMOB3 As Long
    Private _UBUCPAL_LMOB4 As Long
    Private _UBUCPAL_LMOB5 As Long
    Private _UBUCPAL_LMOB6 As Long
    Private _UBUCPAL_LMOB7 As Long
    Private _UBUCPAL_LMOB8 As Long
    ''' <summary>
    ''' LLING and LBUC below repeat the same R/L × POC/REC × 1–8 layout, with 32 fields each.
    ''' </summary>
    Private _LLING_RPOC1 As Long
    ''' <summary>
    ''' LLING R POC positions 2 to 8 start here. The suffix list (RPOC, RREC, LPOC, LREC with 1 to
    ''' 8) is the same as under UBUC and UPAL, so only the prefix changes.
    ''' </summary>
    Private _LLING_RPOC2 As Long
    Private _LLING_RPOC3 As Long
    Private _LLING_RPOC4 As Long
    Private _LLING_RPOC5 As Long
    Private _LLING_RPOC6 As Long
    Private _LLING_RPOC7 As Long
    Private _LLING_RPOC8 As Long
    ''' <summary>
    ''' LLING L POC run, eight fields paired by position number with the R POC run above.
    ''' </summary>
    Private _LLING_LPOC1 As Long
    Private _LLING_LPOC2 As Long
    Private _LLING_LPOC3 As Long
    Private _LLING_LPOC4 As Long
    Private _LLING_LPOC5 As Long
    Private _LLING_LPOC6 As Long
    Private _LLING_LPOC7 As Long
    Private _LLING_LPOC8 As Long
    ''' <summary>
    ''' LLING R REC run, eight fields held apart from LLING R POC.
    ''' </summary>
    Private _LLING_RREC1 As Long
    Private _LLING_RREC2 As Long
    Private _LLING_RREC3 As Long
    Private _LLING_RREC4 As Long
    Private _LLING_RREC5 As Long
    Private _LLING_RREC6 As Long
    Private _LLING_RREC7 As Long
    Private _LLING_RREC8 As Long
    ''' <summary>
    ''' The LLING L REC run ends the LLING block at 32 fields.
    ''' </summary>
    Private _LLING_LREC1 As Long
    Private _LLING_LREC2 As Long
    Private _LLING_LREC3 As Long
    Private _LLING_LREC4 As Long
    Private _LLING_LREC5 As Long
    Private _LLING_LREC6 As Long
    Private _LLING_LREC7 As Long
    Private _LLING_LREC8 As Long
    ''' <summary>
    ''' LBUC begins here without its own summary. It has 32 fields from _LBUC_RPOC1 to _LBUC_LREC8,
    ''' so LLING plus LBUC make 64 POC/REC fields, matching UBUC plus UPAL.
    ''' </summary>
    Private _LBUC_RPOC1 As Long
    Private _LBUC_RPOC2 As Long
    Private _LBUC_RPOC3 As Long
    Private _LBUC_RPOC4 As Long
    Private _LBUC_RPOC5 As Long
    Private _LBUC_RPOC6 As Long
    Private _LBUC_RPOC7 As Long
    Private _LBUC_RPOC8 As Long
    ''' <summary>
    ''' LBUC L POC run, eight fields.
    ''' </summary>
    Private _LBUC_LPOC1 As Long
    Private _LBUC_LPOC2 As Long
    Private _LBUC_LPOC3 As Long
    Private _LBUC_LPOC4 As Long
    Private _LBUC_LPOC5 As Long
    Private _LBUC_LPOC6 As Long
    Private _LBUC_LPOC7 As Long
    Private _LBUC_LPOC8 As Long
    ''' <summary>
    ''' LBUC R REC run, separate from LBUC R POC at each position.
    ''' </summary>
    Private _LBUC_RREC1 As Long
    Private _LBUC_RREC2 As Long
    Private _LBUC_RREC3 As Long
    Private _LBUC_RREC4 As Long
    Private _LBUC_RREC5 As Long
    Private _LBUC_RREC6 As Long
    Private _LBUC_RREC7 As Long
    Private _LBUC_RREC8 As Long
    ''' <summary>
    ''' LBUC L REC run, the last POC/REC fields in the class.
    ''' </summary>
    Private _LBUC_LREC1 As Long
    Private _LBUC_LREC2 As Long
    Private _LBUC_LREC3 As Long
    Private _LBUC_LREC4 As Long
    Private _LBUC_LREC5 As Long
    Private _LBUC_LREC6 As Long
    Private _LBUC_LREC7 As Long
    Private _LBUC_LREC8 As Long
    ''' <summary>
    ''' LLINGBUC mirrors UBUCPAL: 16 MOB values for R and L at positions 1 to 8. They are shared
    ''' across LLING and LBUC rather than split between them.
    ''' </summary>
    Private _LLINGBUC_RMOB1 As Long
    ''' <summary>
    ''' LLINGBUC R MOB positions 2 to 8. Like UBUCPAL, these sit outside the LLING and LBUC name
    ''' patterns.
    ''' </summary>
    Private _LLINGBUC_RMOB2 As Long
    Private _LLINGBUC_RMOB3 As Long
    Private _LLINGBUC_RMOB4 As Long
    Private _LLINGBUC_RMOB5 As Long
    Private _LLINGBUC_RMOB6 As Long
    Private _LLINGBUC_RMOB7 As Long
    Private _LLINGBUC_RMOB8 As Long
    ''' <summary>
    ''' The LLINGBUC L MOB run brings the MOB fields to 16 + 16 = 32 across both MOB groups.
    ''' </summary>
    Private _LLINGBUC_LMOB1 As Long
    Private _LLINGBUC_LMOB2 As Long
    Private _LLINGBUC_LMOB3 As Long
    Private _LLINGBUC_LMOB4 As Long
    Private _LLINGBUC_LMOB5 As Long
    Private _LLINGBUC_LMOB6 As Long
    Private _LLINGBUC_LMOB7 As Long
    Private _LLINGBUC_LMOB8 As Long
    ''' <summary>
    ''' These three strings start as Nothing, not as an empty string, so readers must handle Nothing
    ''' before calling string members on them. No length, format or content is enforced.
    ''' </summary>
    Private _PCC_TREATMENTPLAN As String
    ''' <summary>
    ''' PCC_COORDINATEID has no tie in this class to GISlno, and setting one leaves the other
    ''' unchanged.
    ''' </summary>
    Private _PCC_COORDINATEID As String
    ''' <summary>
    ''' These three String fields are the only reference-type fields. The other 161 fields (160
    ''' readings plus GISlno) are all Long.
    ''' </summary>
    Private _PCC_PREVTREATMENTPLAN As String

    ''' <summary>
    ''' The getter and setter pass the value straight through, as every property below does. A read
    ''' returns exactly what was last assigned, or the type's default if nothing was.
    ''' </summary>
    Public Property GISlno() As Long
        Get
            ' Long is a value type, so the caller receives a copy. Changing that copy leaves
            ' _GISlno as it was until the setter is called.
            Return _GISlno
        End Get
        Set(ByVal value As Long)
            ' The setter has no branch, so 0, negative numbers and anything up to Long.MaxValue
            ' are stored exactly as passed.
            _GISlno = value
        End Set
    End Property
    ''' <summary>
    ''' Position suffixes run from 1 to 8 only, with no 0 or 9 member. A property name built from a
    ''' position outside 1–8 matches nothing in this class.
    ''' </summary>
    Public Property UBUC_RPOC1() As Long
        Get
            Return _UBUC_RPOC1
        End Get
        Set(ByVal value As Long)
            ' ByVal copies the incoming Long into value, so the caller's variable is not tied to
            ' this field after the call returns.
            _UBUC_RPOC1 = value
        End Set
    End Property

    ''' <summary>
    ''' Each position property is declared with empty parentheses and takes no argument, so it is
    ''' not indexed. Position 2 is reached only through the name UBUC_RPOC2, never as UBUC_RPOC(2).
    ''' </summary>
    Public Property UBUC_RPOC2() As Long
        Get
            Return _UBUC_RPOC2
        End Get
        Set(ByVal value As Long)
            _UBUC_RPOC2 = value
        End Set
    End Property

    ''' <summary>
    ''' Positions are separate properties rather than an array. Code that needs all eight values of
    ''' a run must name each one, from UBUC_RPOC1 through UBUC_RPOC8.
    ''' </summary>
    Public Property UBUC_RPOC3() As Long
        Get
            Return _UBUC_RPOC3
        End Get
        Set(ByVal value As Long)
            _UBUC_RPOC3 = value
        End Set
    End Property

    ''' <summary>
    ''' The getter has no side effect, so reading UBUC_RPOC4 any number of times returns the same
    ''' value until the setter runs again.
    ''' </summary>
    Public Property UBUC_RPOC4() As Long
        Get
            Return _UBUC_RPOC4
        End Get
        Set(ByVal value As Long)
            _UBUC_RPOC4 = value
        End Set
    End Property

    Public Property UBUC_RPOC5() As Long
        Get
            Return _UBUC_RPOC5
        End Get
        Set(ByVal value As Long)
            ' The assignment replaces the old value outright. Setting 3 and then 5 leaves 5, with
            ' no record of the 3.
            _UBUC_RPOC5 = value
        End Set
    End Property

    Public Property UBUC_RPOC6() As Long
        Get
            Return _UBUC_RPOC6
        End Get
        Set(ByVal value As Long)
            _UBUC_RPOC6 = value
        End Set
    End Property

    Public Property UBUC_RPOC7() As Long
        Get
            Return _UBUC_RPOC7
        End Get
        Set(ByVal value As Long)
            _UBUC_RPOC7 = value
        End Set
    End Property

    ''' <summary>
    ''' UBUC_RPOC8 is the last R POC position. The class moves on to the L side rather than to a
    ''' ninth position.
    ''' </summary>
    Public Property UBUC_RPOC8() As Long
        Get
            Return _UBUC_RPOC8
        End Get
        Set(ByVal value As Long)
            _UBUC_RPOC8 = value
        End Set
    End Property

    ''' <summary>
    ''' This L run pairs with the R run above by position number, with the same type and the same 0
    ''' default. Setting one side never changes the other.
    ''' </summary>
    Public Property UBUC_LPOC1() As Long
        Get
            Return _UBUC_LPOC1
        End Get
        Set(ByVal value As Long)
            _UBUC_LPOC1 = value
        End Set
    End Property

    Public Property UBUC_LPOC2() As Long
        Get
            Return _UBUC_LPOC2
        End Get
        Set(ByVal value As Long)
            _UBUC_LPOC2 = value
        End Set
    End Property

    Public Property UBUC_LPOC3() As Long
        Get
            Return _UBUC_LPOC3
        End Get
        Set(ByVal value As Long)
            _UBUC_LPOC3 = value
        End Set
    End Property

    Public Property UBUC_LPOC4() As Long
        Get
            Return _UBUC_LPOC4
        End Get
        Set(ByVal value As Long)
            _UBUC_LPOC4 = value
        End Set
    End Property

    Public Property UBUC_LPOC5() As Long
        Get
            Return _UBUC_LPOC5
        End Get
        Set(ByVal value As Long)
            _UBUC_LPOC5 = value
        End Set
    End Property

    Public Property UBUC_LPOC6() As Long
        Get
            Return _UBUC_LPOC6
        End Get
        Set(ByVal value As Long)
            _UBUC_LPOC6 = value
        End Set
    End Property

    Public Property UBUC_LPOC7() As Long
        Get
            Return _UBUC_LPOC7
        End Get
        Set(ByVal value As Long)
            _UBUC_LPOC7 = value
        End Set
    End Property

    ''' <summary>
    ''' UBUC_LPOC8 closes the POC half of UBUC, which holds 16 POC values, 8 per side.
    ''' </summary>
    Public Property UBUC_LPOC8() As Long
        Get
            Return _UBUC_LPOC8
        End Get
        Set(ByVal value As Long)
            _UBUC_LPOC8 = value
        End Set
    End Property

    ''' <summary>
    ''' REC values are stored apart from POC for the same side and position, and setting one never
    ''' touches the other. Any figure that combines the two must be computed by the reader. For
    ''' example, POC 5 and REC 2 at one position stay as 5 and 2 here, with nothing derived from
    ''' them.
    ''' </summary>
    Public Property UBUC_RREC1() As Long
        Get
            Return _UBUC_RREC1
        End Get
        Set(ByVal value As Long)
            ' A REC value larger than the POC value at the same position, such as REC 6 with POC
            ' 4, is stored without complaint because the two runs are never compared here.
            _UBUC_RREC1 = value
        End Set
    End Property

    Public Property UBUC_RREC2() As Long
        Get
            Return _UBUC_RREC2
        End Get
        Set(ByVal value As Long)
            _UBUC_RREC2 = value
        End Set
    End Property

    Public Property UBUC_RREC3() As Long
        Get
            Return _UBUC_RREC3
        End Get
        Set(ByVal value As Long)
            _UBUC_RREC3 = value
        End Set
    End Property

    Public Property UBUC_RREC4() As Long
        Get
            Return _UBUC_RREC4
        End Get
        Set(ByVal value As Long)
            _UBUC_RREC4 = value
        End Set
    End Property

    ''' <summary>
    ''' UBUC_RREC5 shares position 5 with UBUC_RPOC5 and UBUC_LREC5 by name only. The three
    ''' properties share no storage.
    ''' </summary>
    Public Property UBUC_RREC5() As Long
        Get
            Return _UBUC_RREC5
        End Get
        Set(ByVal value As Long)
            _UBUC_RREC5 = value
        End Set
    End Property

    Public Property UBUC_RREC6() As Long
        Get
            Return _UBUC_RREC6
        End Get
        Set(ByVal value As Long)
            _UBUC_RREC6 = value
        End Set
    End Property

    Public Property UBUC_RREC7() As Long
        Get
            Return _UBUC_RREC7
        End Get
        Set(ByVal value As Long)
            _UBUC_RREC7 = value
        End Set
    End Property

    Public Property UBUC_RREC8() As Long
        Get
            Return _UBUC_RREC8
        End Get
        Set(ByVal value As Long)
            _UBUC_RREC8 = value
        End Set
    End Property

    ''' <summary>
    ''' UBUC_LREC1 starts the last UBUC run, mirroring the R REC properties by position.
    ''' </summary>
    Public Property UBUC_LREC1() As Long
        Get
            Return _UBUC_LREC1
        End Get
        Set(ByVal value As Long)
            _UBUC_LREC1 = value
        End Set
    End Property

    Public Property UBUC_LREC2() As Long
        Get
            Return _UBUC_LREC2
        End Get
        Set(ByVal value As Long)
            _UBUC_LREC2 = value
        End Set
    End Property

    Public Property UBUC_LREC3() As Long
        Get
            Return _UBUC_LREC3
        End Get
        Set(ByVal value As Long)
            _UBUC_LREC3 = value
        End Set
    End Property

    Public Property UBUC_LREC4() As Long
        Get
            Return _UBUC_LREC4
        End Get
        Set(ByVal value As Long)
            _UBUC_LREC4 = value
        End Set
    End Property

    Public Property UBUC_LREC5() As Long
        Get
            Return _UBUC_LREC5
        End Get
        Set(ByVal value As Long)
            _UBUC_LREC5 = value
        End Set
    End Property

    Public Property UBUC_LREC6() As Long
        Get
            Return _UBUC_LREC6
        End Get
        Set(ByVal value As Long)
            _UBUC_LREC6 = value
        End Set
    End Property

    Public Property UBUC_LREC7() As Long
        Get
            Return _UBUC_LREC7
        End Get
        Set(ByVal value As Long)
            _UBUC_LREC7 = value
        End Set
    End Property

    ''' <summary>
    ''' UBUC_LREC8 is the 32nd and last UBUC property, and the next property begins the UPAL block.
    ''' </summary>
    Public Property UBUC_LREC8() As Long
        Get
            Return _UBUC_LREC8
        End Get
        Set(ByVal value As Long)
            _UBUC_LREC8 = value
        End Set
    End Property

    ''' <summary>
    ''' UPAL follows the UBUC naming exactly. A name built from prefix, side, measure and position
    ''' finds the same 32 combinations here as under UBUC.
    ''' </summary>
    Public Property UPAL_RPOC1() As Long
        Get
            Return _UPAL_RPOC1
        End Get
        Set(ByVal value As Long)
            ' Writing UPAL_RPOC1 leaves UBUC_RPOC1 unchanged. Each prefix has its own field for
            ' the same side, measure and position.
            _UPAL_RPOC1 = value
        End Set
    End Property

    Public Property UPAL_RPOC2() As Long
        Get
            Return _UPAL_RPOC2
        End Get
        Set(ByVal value As Long)
            _UPAL_RPOC2 = value
        End Set
    End Property

    Public Property UPAL_RPOC3() As Long
        Get
            Return _UPAL_RPOC3
        End Get
        Set(ByVal value As Long)
            _UPAL_RPOC3 = value
        End Set
    End Property

    Public Property UPAL_RPOC4() As Long
        Get
            Return _UPAL_RPOC4
        End Get
        Set(ByVal value As Long)
            _UPAL_RPOC4 = value
        End Set
    End Property

    Public Property UPAL_RPOC5() As Long
        Get
            Return _UPAL_RPOC5
        End Get
        Set(ByVal value As Long)
            _UPAL_RPOC5 = value
        End Set
    End Property

    Public Property UPAL_RPOC6() As Long
        Get
            Return _UPAL_RPOC6
        End Get
        Set(ByVal value As Long)
            _UPAL_RPOC6 = value
        End Set
    End Property

    Public Property UPAL_RPOC7() As Long
        Get
            Return _UPAL_RPOC7
        End Get
        Set(ByVal value As Long)
            _UPAL_RPOC7 = value
        End Set
    End Property

    ''' <summary>
    ''' UPAL_RPOC8 ends the UPAL R POC run.
    ''' </summary>
    Public Property UPAL_RPOC8() As Long
        Get
            Return _UPAL_RPOC8
        End Get
        Set(ByVal value As Long)
            _UPAL_RPOC8 = value
        End Set
    End Property

    ''' <summary>
    ''' UPAL_LPOC1 starts the UPAL L POC run, which has eight properties for positions 1 to 8.
    ''' </summary>
    Public Property UPAL_LPOC1() As Long
        Get
            Return _UPAL_LPOC1
        End Get
        Set(ByVal value As Long)
            _UPAL_LPOC1 = value
        End Set
    End Property

    Public Property UPAL_LPOC2() As Long
        Get
            Return _UPAL_LPOC2
        End Get
        Set(ByVal value As Long)
            _UPAL_LPOC2 = value
        End Set
    End Property

    Public Property UPAL_LPOC3() As Long
        Get
            Return _UPAL_LPOC3
        End Get
        Set(ByVal value As Long)
            _UPAL_LPOC3 = value
        End Set
    End Property

    Public Property UPAL_LPOC4() As Long
        Get
            Return _UPAL_LPOC4
        End Get
        Set(ByVal value As Long)
            _UPAL_LPOC4 = value
        End Set
    End Property

    Public Property UPAL_LPOC5() As Long
        Get
            Return _UPAL_LPOC5
        End Get
        Set(ByVal value As Long)
            _UPAL_LPOC5 = value
        End Set
    End Property

    Public Property UPAL_LPOC6() As Long
        Get
            Return _UPAL_LPOC6
        End Get
        Set(ByVal value As Long)
            _UPAL_LPOC6 = value
        End Set
    End Property

    Public Property UPAL_LPOC7() As Long
        Get
            Return _UPAL_LPOC7
        End Get
        Set(ByVal value As Long)
            _UPAL_LPOC7 = value
        End Set
    End Property

    Public Property UPAL_LPOC8() As Long
        Get
            Return _UPAL_LPOC8
        End Get
        Set(ByVal value As Long)
            _UPAL_LPOC8 = value
        End Set
    End Property

    ''' <summary>
    ''' UPAL_RREC1 starts the UPAL R REC run, which is kept apart from POC at the same position, as
    ''' under UBUC.
    ''' </summary>
    Public Property UPAL_RREC1() As Long
        Get
            Return _UPAL_RREC1
        End Get
        Set(ByVal value As Long)
            _UPAL_RREC1 = value
        End Set
    End Property

    Public Property UPAL_RREC2() As Long
        Get
            Return _UPAL_RREC2
        End Get
        Set(ByVal value As Long)
            _UPAL_RREC2 = value
        End Set
    End Property

    Public Property UPAL_RREC3() As Long
        Get
            Return _UPAL_RREC3
        End Get
        Set(ByVal value As Long)
            _UPAL_RREC3 = value
        End Set
    End Property

    Public Property UPAL_RREC4() As Long
        Get
            Return _UPAL_RREC4
        End Get
        Set(ByVal value As Long)
            _UPAL_RREC4 = value
        End Set
    End Property

    Public Property UPAL_RREC5() As Long
        Get
            Return _UPAL_RREC5
        End Get
        Set(ByVal value As Long)
            _UPAL_RREC5 = value
        End Set
    End Property

    Public Property UPAL_RREC6() As Long
        Get
            Return _UPAL_RREC6
        End Get
        Set(ByVal value As Long)
            _UPAL_RREC6 = value
        End Set
    End Property

    Public Property UPAL_RREC7() As Long
        Get
            Return _UPAL_RREC7
        End Get
        Set(ByVal value As Long)
            _UPAL_RREC7 = value
        End Set
    End Property

    Public Property UPAL_RREC8() As Long
        Get
            Return _UPAL_RREC8
        End Get
        Set(ByVal value As Long)
            _UPAL_RREC8 = value
        End Set
    End Property

    ''' <summary>
    ''' UPAL_LREC1 starts the last UPAL run.
    ''' </summary>
    Public Property UPAL_LREC1() As Long
        Get
            Return _UPAL_LREC1
        End Get
        Set(ByVal value As Long)
            _UPAL_LREC1 = value
        End Set
    End Property

    Public Property UPAL_LREC2() As Long
        Get
            Return _UPAL_LREC2
        End Get
        Set(ByVal value As Long)
            _UPAL_LREC2 = value
        End Set
    End Property

    Public Property UPAL_LREC3() As Long
        Get
            Return _UPAL_LREC3
        End Get
        Set(ByVal value As Long)
            _UPAL_LREC3 = value
        End Set
    End Property

    Public Property UPAL_LREC4() As Long
        Get
            Return _UPAL_LREC4
        End Get
        Set(ByVal value As Long)
            _UPAL_LREC4 = value
        End Set
    End Property

    Public Property UPAL_LREC5() As Long
        Get
            Return _UPAL_LREC5
        End Get
        Set(ByVal value As Long)
            _UPAL_LREC5 = value
        End Set
    End Property

    Public Property UPAL_LREC6() As Long
        Get
            Return _UPAL_LREC6
        End Get
        Set(ByVal value As Long)
            _UPAL_LREC6 = value
        End Set
    End Property

    Public Property UPAL_LREC7() As Long
        Get
            Return _UPAL_LREC7
        End Get
        Set(ByVal value As Long)
            _UPAL_LREC7 = value
        End Set
    End Property

    ''' <summary>
    ''' UPAL_LREC8 closes the UPAL block, so UBUC and UPAL now expose 64 POC/REC properties between
    ''' them.
    ''' </summary>
    Public Property UPAL_LREC8() As Long
        Get
            Return _UPAL_LREC8
        End Get
        Set(ByVal value As Long)
            _UPAL_LREC8 = value
        End Set
    End Property

    ''' <summary>
    ''' Each MOB property covers one side and position for the combined prefix. No separate UBUC or
    ''' UPAL MOB value exists that would have to be kept in step with it.
    ''' </summary>
    Public Property UBUCPAL_RMOB1() As Long
        Get
            Return _UBUCPAL_RMOB1
        End Get
        Set(ByVal value As Long)
            ' In MOB names the measure letters follow the side letter (R then MOB), in the same
            ' place POC and REC take elsewhere. A name split into prefix, side, measure and
            ' position therefore parses the same way here.
            _UBUCPAL_RMOB1 = value
        End Set
    End Property

    Public Property UBUCPAL_RMOB2() As Long
        Get
            Return _UBUCPAL_RMOB2
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_RMOB2 = value
        End Set
    End Property

    Public Property UBUCPAL_RMOB3() As Long
        Get
            Return _UBUCPAL_RMOB3
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_RMOB3 = value
        End Set
    End Property

    Public Property UBUCPAL_RMOB4() As Long
        Get
            Return _UBUCPAL_RMOB4
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_RMOB4 = value
        End Set
    End Property

    Public Property UBUCPAL_RMOB5() As Long
        Get
            Return _UBUCPAL_RMOB5
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_RMOB5 = value
        End Set
    End Property

    Public Property UBUCPAL_RMOB6() As Long
        Get
            Return _UBUCPAL_RMOB6
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_RMOB6 = value
        End Set
    End Property

    Public Property UBUCPAL_RMOB7() As Long
        Get
            Return _UBUCPAL_RMOB7
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_RMOB7 = value
        End Set
    End Property

    Public Property UBUCPAL_RMOB8() As Long
        Get
            Return _UBUCPAL_RMOB8
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_RMOB8 = value
        End Set
    End Property

    ''' <summary>
    ''' UBUCPAL_LMOB1 starts the L MOB run, whose eight properties mirror UBUCPAL_RMOB1 to
    ''' UBUCPAL_RMOB8.
    ''' </summary>
    Public Property UBUCPAL_LMOB1() As Long
        Get
            Return _UBUCPAL_LMOB1
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_LMOB1 = value
        End Set
    End Property

    Public Property UBUCPAL_LMOB2() As Long
        Get
            Return _UBUCPAL_LMOB2
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_LMOB2 = value
        End Set
    End Property

    Public Property UBUCPAL_LMOB3() As Long
        Get
            Return _UBUCPAL_LMOB3
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_LMOB3 = value
        End Set
    End Property

    Public Property UBUCPAL_LMOB4() As Long
        Get
            Return _UBUCPAL_LMOB4
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_LMOB4 = value
        End Set
    End Property

    Public Property UBUCPAL_LMOB5() As Long
        Get
            Return _UBUCPAL_LMOB5
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_LMOB5 = value
        End Set
    End Property

    Public Property UBUCPAL_LMOB6() As Long
        Get
            Return _UBUCPAL_LMOB6
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_LMOB6 = value
        End Set
    End Property

    Public Property UBUCPAL_LMOB7() As Long
        Get
            Return _UBUCPAL_LMOB7
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_LMOB7 = value
        End Set
    End Property

    ''' <summary>
    ''' UBUCPAL_LMOB8 is the last UBUCPAL property, and the next property begins the LLING block.
    ''' </summary>
    Public Property UBUCPAL_LMOB8() As Long
        Get
            Return _UBUCPAL_LMOB8
        End Get
        Set(ByVal value As Long)
            _UBUCPAL_LMOB8 = value
        End Set
    End Property

    ''' <summary>
    ''' LLING uses the same four runs of eight as the other surface prefixes. Each property stores
    ''' its value unchanged, and its default is 0.
    ''' </summary>
    Public Property LLING_RPOC1() As Long
        Get
            ' The getter hands back a copy of the Long. A caller that wants to change the stored
            ' value must assign it back, as in LLING_RPOC1 = LLING_RPOC1 + 1, which reads once and
            ' then writes once.
            Return _LLING_RPOC1
        End Get
        Set(ByVal value As Long)
            _LLING_RPOC1 = value
        End Set
    End Property

    Public Property LLING_RPOC2() As Long
        Get
            Return _LLING_RPOC2
        End Get
        Set(ByVal value As Long)
            _LLING_RPOC2 = value
        End Set
    End Property

    Public Property LLING_RPOC3() As Long
        Get
            Return _LLING_RPOC3
        End Get
        Set(ByVal value As Long)
            _LLING_RPOC3 = value
        End Set
    End Property

    Public Property LLING_RPOC4() As Long
        Get
            Return _LLING_RPOC4
        End Get
        Set(ByVal value As Long)
            _LLING_RPOC4 = value
        End Set
    End Property

    Public Property LLING_RPOC5() As Long
        Get
            Return _LLING_RPOC5
        End Get
        Set(ByVal value As Long)
            _LLING_RPOC5 = value
        End Set
    End Property

    Public Property LLING_RPOC6() As Long
        Get
            Return _LLING_RPOC6
        End Get
        Set(ByVal value As Long)
            _LLING_RPOC6 = value
        End Set
    End Property

    Public Property LLING_RPOC7() As Long
        Get
            Return _LLING_RPOC7
        End Get
        Set(ByVal value As Long)
            _LLING_RPOC7 = value
        End Set
    End Property

    ''' <summary>
    ''' LLING_RPOC8 ends the LLING R POC run.
    ''' </summary>
    Public Property LLING_RPOC8() As Long
        Get
            Return _LLING_RPOC8
        End Get
        Set(ByVal value As Long)
            _LLING_RPOC8 = value
        End Set
    End Property

    ''' <summary>
    ''' LLING_LPOC1 starts the LLING L POC run.
    ''' </summary>
    Public Property LLING_LPOC1() As Long
        Get
            Return _LLING_LPOC1
        End Get
        Set(ByVal value As Long)
            _LLING_LPOC1 = value
        End Set
    End Property

    Public Property LLING_LPOC2() As Long
        Get
            Return _LLING_LPOC2
        End Get
        Set(ByVal value As Long)
            _LLING_LPOC2 = value
        End Set
    End Property

    Public Property LLING_LPOC3() As Long
        Get
            Return _LLING_LPOC3
        End Get
        Set(ByVal value As Long)
            _LLING_LPOC3 = value
        End Set
    End Property

    Public Property LLING_LPOC4() As Long
        Get
            Return _LLING_LPOC4
        End Get
        Set(ByVal value As Long)
            _LLING_LPOC4 = value
        End Set
    End Property

    Public Property LLING_LPOC5() As Long
        Get
            Return _LLING_LPOC5
        End Get
        Set(ByVal value As Long)
            _LLING_LPOC5 = value
        End Set
    End Property

    Public Property LLING_LPOC6() As Long
        Get
            Return _LLING_LPOC6
        End Get
        Set(ByVal value As Long)
            _LLING_LPOC6 = value
        End Set
    End Property

    Public Property LLING_LPOC7() As Long
        Get
            Return _LLING_LPOC7
        End Get
        Set(ByVal value As Long)
            _LLING_LPOC7 = value
        End Set
    End Property

    Public Property LLING_LPOC8() As Long
        Get
            Return _LLING_LPOC8
        End Get
        Set(ByVal value As Long)
            _LLING_LPOC8 = value
        End Set
    End Property

    ''' <summary>
    ''' REC here is independent of LLING POC at the same side and position, as in the UBUC and UPAL
    ''' blocks.
    ''' </summary>
    Public Property LLING_RREC1() As Long
        Get
            Return _LLING_RREC1
        End Get
        Set(ByVal value As Long)
            _LLING_RREC1 = value
        End Set
    End Property

    Public Property LLING_RREC2() As Long
        Get
            Return _LLING_RREC2
        End Get
        Set(ByVal value As Long)
            _LLING_RREC2 = value
        End Set
    End Property

    Public Property LLING_RREC3() As Long
        Get
            Return _LLING_RREC3
        End Get
        Set(ByVal value As Long)
            _LLING_RREC3 = value
        End Set
    End Property

    Public Property LLING_RREC4() As Long
        Get
            Return _LLING_RREC4
        End Get
        Set(ByVal value As Long)
            _LLING_RREC4 = value
        End Set
    End Property

    Public Property LLING_RREC5() As Long
        Get
            Return _LLING_RREC5
        End Get
        Set(ByVal value As Long)
            _LLING_RREC5 = value
        End Set
    End Property

    Public Property LLING_RREC6() As Long
        Get
            Return _LLING_RREC6
        End Get
        Set(ByVal value As Long)
            _LLING_RREC6 = value
        End Set
    End Property

    Public Property LLING_RREC7() As Long
        Get
            Return _LLING_RREC7
        End Get
        Set(ByVal value As Long)
            _LLING_RREC7 = value
        End Set
    End Property

    Public Property LLING_RREC8() As Long
        Get
            Return _LLING_RREC8
        End Get
        Set(ByVal value As Long)
            _LLING_RREC8 = value
        End Set
    End Property

    ''' <summary>
    ''' LLING_LREC1 starts the last LLING run, and LLING_LREC8 below is its 32nd property.
    ''' </summary>
    Public Property LLING_LREC1() As Long
        Get
            Return _LLING_LREC1
        End Get
        Set(ByVal value As Long)
            _LLING_LREC1 = value
        End Set
    End Property

    Public Property LLING_LREC2() As Long
        Get
            Return _LLING_LREC2
        End Get
        Set(ByVal value As Long)
            _LLING_LREC2 = value
        End Set
    End Property

    Public Property LLING_LREC3() As Long
        Get
            Return _LLING_LREC3
        End Get
        Set(ByVal value As Long)
            _LLING_LREC3 = value
        End Set
    End Property

    Public Property LLING_LREC4() As Long
        Get
            Return _LLING_LREC4
        End Get
        Set(ByVal value As Long)
            _LLING_LREC4 = value
        End Set
    End Property

    Public Property LLING_LREC5() As Long
        Get
            Return _LLING_LREC5
        End Get
        Set(ByVal value As Long)
            _LLING_LREC5 = value
        End Set
    End Property

    Public Property LLING_LREC6() As Long
        Get
            Return _LLING_LREC6
        End Get
        Set(ByVal value As Long)
            _LLING_LREC6 = value
        End Set
    End Property

    Public Property LLING_LREC7() As Long
        Get
            Return _LLING_LREC7
        End Get
        Set(ByVal value As Long)
            _LLING_LREC7 = value
        End Set
    End Property

    ''' <summary>
    ''' LLING_LREC8 closes the LLING block, so the next property belongs to LBUC.
    ''' </summary>
    Public Property LLING_LREC8() As Long
        Get
            Return _LLING_LREC8
        End Get
        Set(ByVal value As Long)
            _LLING_LREC8 = value
        End Set
    End Property

    ''' <summary>
    ''' LBUC repeats the LLING layout field for field, so the two give the same 32 name combinations
    ''' with only the prefix swapped.
    ''' </summary>
    Public Property LBUC_RPOC1() As Long
        Get
            Return _LBUC_RPOC1
        End Get
        Set(ByVal value As Long)
            ' This setter writes only _LBUC_RPOC1. LLING_RPOC1 keeps its own value even though the
            ' two names differ only in prefix, so assigning to the wrong one leaves the intended
            ' field at its old value.
            _LBUC_RPOC1 = value
        End Set
    End Property

    Public Property LBUC_RPOC2() As Long
        Get
            Return _LBUC_RPOC2
        End Get
        Set(ByVal value As Long)
            _LBUC_RPOC2 = value
        End Set
    End Property

    Public Property LBUC_RPOC3() As Long
        Get
            Return _LBUC_RPOC3
        End Get
        Set(ByVal value As Long)
            _LBUC_RPOC3 = value
        End Set
    End Property

    Public Property LBUC_RPOC4() As Long
        Get
            Return _LBUC_RPOC4
        End Get
        Set(ByVal value As Long)
            _LBUC_RPOC4 = value
        End Set
    End Property

    Public Property LBUC_RPOC5() As Long
        Get
            Return _LBUC_RPOC5
        End Get
        Set(ByVal value As Long)
            _LBUC_RPOC5 = value
        End Set
    End Property

    Public Property LBUC_RPOC6() As Long
        Get
            Return _LBUC_RPOC6
        End Get
        Set(ByVal value As Long)
            _LBUC_RPOC6 = value
        End Set
    End Property

    Public Property LBUC_RPOC7() As Long
        Get
            Return _LBUC_RPOC7
        End Get
        Set(ByVal value As Long)
            _LBUC_RPOC7 = value
        End Set
    End Property

    Public Property LBUC_RPOC8() As Long
        Get
            Return _LBUC_RPOC8
        End Get
        Set(ByVal value As Long)
            _LBUC_RPOC8 = value
        End Set
    End Property

    ''' <summary>
    ''' LBUC_LPOC1 starts the LBUC L POC run.
    ''' </summary>
    Public Property LBUC_LPOC1() As Long
        Get
            Return _LBUC_LPOC1
        End Get
        Set(ByVal value As Long)
            _LBUC_LPOC1 = value
        End Set
    End Property

    Public Property LBUC_LPOC2() As Long
        Get
            Return _LBUC_LPOC2
        End Get
        Set(ByVal value As Long)
            _LBUC_LPOC2 = value
        End Set
    End Property

    Public Property LBUC_LPOC3() As Long
        Get
            Return _LBUC_LPOC3
        End Get
        Set(ByVal value As Long)
            _LBUC_LPOC3 = value
        End Set
    End Property

    Public Property LBUC_LPOC4() As Long
        Get
            Return _LBUC_LPOC4
        End Get
        Set(ByVal value As Long)
            _LBUC_LPOC4 = value
        End Set
    End Property

    Public Property LBUC_LPOC5() As Long
        Get
            Return _LBUC_LPOC5
        End Get
        Set(ByVal value As Long)
            _LBUC_LPOC5 = value
        End Set
    End Property

    Public Property LBUC_LPOC6() As Long
        Get
            Return _LBUC_LPOC6
        End Get
        Set(ByVal value As Long)
            _LBUC_LPOC6 = value
        End Set
    End Property

    Public Property LBUC_LPOC7() As Long
        Get
            Return _LBUC_LPOC7
        End Get
        Set(ByVal value As Long)
            _LBUC_LPOC7 = value
        End Set
    End Property

    ''' <summary>
    ''' LBUC_LPOC8 closes the POC half of LBUC.
    ''' </summary>
    Public Property LBUC_LPOC8() As Long
        Get
            Return _LBUC_LPOC8
        End Get
        Set(ByVal value As Long)
            _LBUC_LPOC8 = value
        End Set
    End Property

    ''' <summary>
    ''' REC here is independent of LBUC POC at the same side and position. Setting one leaves the
    ''' other as it was.
    ''' </summary>
    Public Property LBUC_RREC1() As Long
        Get
            Return _LBUC_RREC1
        End Get
        Set(ByVal value As Long)
            _LBUC_RREC1 = value
        End Set
    End Property

    Public Property LBUC_RREC2() As Long
        Get
            Return _LBUC_RREC2
        End Get
        Set(ByVal value As Long)
            _LBUC_RREC2 = value
        End Set
    End Property

    Public Property LBUC_RREC3() As Long
        Get
            Return _LBUC_RREC3
        End Get
        Set(ByVal value As Long)
            _LBUC_RREC3 = value
        End Set
    End Property

    Public Property LBUC_RREC4() As Long
        Get
            Return _LBUC_RREC4
        End Get
        Set(ByVal value As Long)
            _LBUC_RREC4 = value
        End Set
    End Property

    Public Property LBUC_RREC5() As Long
        Get
            Return _LBUC_RREC5
        End Get
        Set(ByVal value As Long)
            _LBUC_RREC5 = value
        End Set
    End Property

    Public Property LBUC_RREC6() As Long
        Get
            Return _LBUC_RREC6
        End Get
        Set(ByVal value As Long)
            _LBUC_RREC6 = value
        End Set
    End Property

    Public Property LBUC_RREC7() As Long
        Get
            Return _LBUC_RREC7
        End Get
        Set(ByVal value As Long)
            _LBUC_RREC7 = value
        End Set
    End Property

    Public Property LBUC_RREC8() As Long
        Get
            Return _LBUC_RREC8
        End Get
        Set(ByVal value As Long)
            _LBUC_RREC8 = value
        End Set
    End Property

    ''' <summary>
    ''' LBUC_LREC1 starts the final LBUC run.
    ''' </summary>
    Public Property LBUC_LREC1() As Long
        Get
            Return _LBUC_LREC1
        End Get
        Set(ByVal value As Long)
            _LBUC_LREC1 = value
        End Set
    End Property

    Public Property LBUC_LREC2() As Long
        Get
            Return _LBUC_LREC2
        End Get
        Set(ByVal value As Long)
            _LBUC_LREC2 = value
        End Set
    End Property

    Public Property LBUC_LREC3() As Long
        Get
            Return _LBUC_LREC3
        End Get
        Set(ByVal value As Long)
            _LBUC_LREC3 = value
        End Set
    End Property

    Public Property LBUC_LREC4() As Long
        Get
            Return _LBUC_LREC4
        End Get
        Set(ByVal value As Long)
            _LBUC_LREC4 = value
        End Set
    End Property

    Public Property LBUC_LREC5() As Long
        Get
            Return _LBUC_LREC5
        End Get
        Set(ByVal value As Long)
            _LBUC_LREC5 = value
        End Set
    End Property

    Public Property LBUC_LREC6() As Long
        Get
            Return _LBUC_LREC6
        End Get
        Set(ByVal value As Long)
            _LBUC_LREC6 = value
        End Set
    End Property

    Public Property LBUC_LREC7() As Long
        Get
            Return _LBUC_LREC7
        End Get
        Set(ByVal value As Long)
            _LBUC_LREC7 = value
        End Set
    End Property

    ''' <summary>
    ''' LBUC_LREC8 is the last POC/REC property in the class. Only MOB and String properties follow.
    ''' </summary>
    Public Property LBUC_LREC8() As Long
        Get
            Return _LBUC_LREC8
        End Get
        Set(ByVal value As Long)
            _LBUC_LREC8 = value
        End Set
    End Property

    ''' <summary>
    ''' LLINGBUC MOB holds one value per side and position, not one per LLING or LBUC surface, with
    ''' 16 values in all.
    ''' </summary>
    Public Property LLINGBUC_RMOB1() As Long
        Get
            Return _LLINGBUC_RMOB1
        End Get
        Set(ByVal value As Long)
            ' Writing here changes only _LLINGBUC_RMOB1. No LLING or LBUC property reads it.
            _LLINGBUC_RMOB1 = value
        End Set
    End Property

    Public Property LLINGBUC_RMOB2() As Long
        Get
            Return _LLINGBUC_RMOB2
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_RMOB2 = value
        End Set
    End Property

    Public Property LLINGBUC_RMOB3() As Long
        Get
            Return _LLINGBUC_RMOB3
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_RMOB3 = value
        End Set
    End Property

    Public Property LLINGBUC_RMOB4() As Long
        Get
            Return _LLINGBUC_RMOB4
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_RMOB4 = value
        End Set
    End Property

    Public Property LLINGBUC_RMOB5() As Long
        Get
            Return _LLINGBUC_RMOB5
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_RMOB5 = value
        End Set
    End Property

    Public Property LLINGBUC_RMOB6() As Long
        Get
            Return _LLINGBUC_RMOB6
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_RMOB6 = value
        End Set
    End Property

    Public Property LLINGBUC_RMOB7() As Long
        Get
            Return _LLINGBUC_RMOB7
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_RMOB7 = value
        End Set
    End Property

    Public Property LLINGBUC_RMOB8() As Long
        Get
            Return _LLINGBUC_RMOB8
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_RMOB8 = value
        End Set
    End Property

    ''' <summary>
    ''' LLINGBUC_LMOB1 starts the L MOB run for this group.
    ''' </summary>
    Public Property LLINGBUC_LMOB1() As Long
        Get
            Return _LLINGBUC_LMOB1
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_LMOB1 = value
        End Set
    End Property

    Public Property LLINGBUC_LMOB2() As Long
        Get
            Return _LLINGBUC_LMOB2
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_LMOB2 = value
        End Set
    End Property

    Public Property LLINGBUC_LMOB3() As Long
        Get
            Return _LLINGBUC_LMOB3
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_LMOB3 = value
        End Set
    End Property

    Public Property LLINGBUC_LMOB4() As Long
        Get
            Return _LLINGBUC_LMOB4
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_LMOB4 = value
        End Set
    End Property

    Public Property LLINGBUC_LMOB5() As Long
        Get
            Return _LLINGBUC_LMOB5
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_LMOB5 = value
        End Set
    End Property

    Public Property LLINGBUC_LMOB6() As Long
        Get
            Return _LLINGBUC_LMOB6
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_LMOB6 = value
        End Set
    End Property

    Public Property LLINGBUC_LMOB7() As Long
        Get
            Return _LLINGBUC_LMOB7
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_LMOB7 = value
        End Set
    End Property

    ''' <summary>
    ''' LLINGBUC_LMOB8 is the last Long property, and the three properties that follow are Strings.
    ''' </summary>
    Public Property LLINGBUC_LMOB8() As Long
        Get
            Return _LLINGBUC_LMOB8
        End Get
        Set(ByVal value As Long)
            _LLINGBUC_LMOB8 = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a new treatment plan does not move the old value into PCC_PREVTREATMENTPLAN,
    ''' because the two are separate fields. Whoever replaces the plan must set the previous one
    ''' explicitly if the old plan is to be kept.
    ''' </summary>
    Public Property PCC_TREATMENTPLAN() As String
        Get
            ' The getter returns the reference last assigned. .NET strings are immutable, so a
            ' caller holding it cannot change what this property returns later.
            Return _PCC_TREATMENTPLAN
        End Get
        Set(ByVal value As String)
            ' Any string is stored, including Nothing. Assigning Nothing later clears a plan that
            ' was set before.
            _PCC_TREATMENTPLAN = value
        End Set
    End Property

    ''' <summary>
    ''' PCC_COORDINATEID is a String, unlike the Long GISlno, so leading zeros and non-digit
    ''' characters are kept exactly as assigned. It is Nothing until set.
    ''' </summary>
    Public Property PCC_COORDINATEID() As String
        Get
            ' The text comes back exactly as assigned. Comparisons made by callers therefore
            ' depend on case and surrounding spaces, because no normalisation happens here.
            Return _PCC_COORDINATEID
        End Get
        Set(ByVal value As String)
            ' The setter neither trims nor parses, so " 12" and "12" are stored as two different
            ' values.
            _PCC_COORDINATEID = value
        End Set
    End Property

    ''' <summary>
    ''' This class never compares or copies between this field and PCC_TREATMENTPLAN. Both may be
    ''' Nothing, equal or unrelated, and any rule linking them belongs to the code that sets them.
    ''' </summary>
    Public Property PCC_PREVTREATMENTPLAN() As String
        Get
            ' Reading this property never consults PCC_TREATMENTPLAN and returns only its own
            ' field.
            Return _PCC_PREVTREATMENTPLAN
        End Get
        Set(ByVal value As String)
            ' Assigning here leaves PCC_TREATMENTPLAN untouched. To carry a plan forward, a caller
            ' sets this property from the current plan first and only then overwrites the current
            ' plan, since the reverse order loses the old text.
            _PCC_PREVTREATMENTPLAN = value
        End Set
    End Property
End Class
