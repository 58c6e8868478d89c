''' <summary>
''' Holds goods-receipt rows in memory as a two-level tree: each TempGRNMainData record owns its
''' TempGRNDetailData records through ListGrnDetl. Both levels carry Slno plus integer SAVED and
''' REMOVED markers starting at 0, so callers can track row state before persisting. Neither class
''' has behaviour; all defaults come from the property initializers.
''' </summary>
Public Class TempGRNMainData

    Public Property Slno As Integer
    Public Property DocNo As String = ""
    Public Property DocSlno As String = ""
    ''' <summary>
    ''' GRC_TYPE, CGSTper, SGSTper and IGSTBILL have no initializer, so they start as Nothing rather
    ''' than the empty string used by their neighbours.
    ''' </summary>
    Public Property GRC_TYPE As String
    Public Property grd_docdt As String = ""
    Public Property ITC_DESC As String = ""
    Public Property ITC_ALIAS As String = ""
    Public Property it_code As String = ""
    Public Property TXC_DESC As String = ""
    Public Property TX_CODE As String = ""
    Public Property SAVED As Integer = 0
    Public Property REMOVED As Integer = 0
    Public Property TXN_MRPPER As Double = 0.0
    Public Property TXN_PURPER As Double = 0.0
    ''' <summary>
    ''' Char flags default to "N"c and hold exactly one character, so a longer text must be reduced
    ''' before assignment.
    ''' </summary>
    Public Property MCC_BATCHRQD As Char = "N"c
    Public Property TXC_FREEQTYTAX As Char = "N"c
    Public Property ITC_MRPTYPE As Char = "N"c
    Public Property ITC_PURTYPE As Char = "N"c
    Public Property ITC_FRETYPE As Char = "N"c
    Public Property ITN_MRP As Double = 0.0
    Public Property ITN_LPRATE As Double = 0.0
    Public Property ITN_ORIGINALMRP As Double = 0.0
    Public Property TXN_SALPER As Double = 0.0
    Public Property ROWSUM As Double = 0.0
    Public Property GRN_MRKQTY As Double = 0.0
    Public Property GRN_MRKFREE As Double = 0.0
    Public Property CGSTper As String
    Public Property SGSTper As String
    Public Property IGSTBILL As String
    ''' <summary>
    ''' Each main record gets its own empty list, so detail rows can be added without a null check
    ''' unless a caller assigns Nothing.
    ''' </summary>
    Public Property ListGrnDetl As List(Of TempGRNDetailData) = New List(Of TempGRNDetailData)
End Class

Public Class TempGRNDetailData
    Public Property Slno As Integer = 0
    Public Property itc_batchno As String
    ''' <summary>
    ''' itd_expdate is text, not a Date, so parsing and its format are left to callers.
    ''' </summary>
    Public Property itd_expdate As String
    Public Property itc_purtype As Char = "N"c
    Public Property ITC_FLAG As Char = "N"c
    Public Property grn_qty As Double = 0.0
    Public Property itc_fretype As Char = "N"c
    Public Property grn_free As Double = 0.0
    Public Property grn_rate As Double = 0.0
    Public Property grn_taxamt As Double = 0.0
    Public Property grn_disper As Double = 0.0
    Public Property grn_disamt As Double = 0.0
    Public Property itn_originalmrp As Double = 0.0
    Public Property itc_mrptype As Char = "N"c
    Public Property itn_mrp As Double = 0.0
    Public Property grc_taxonmrp As String = ""
    Public Property grc_mhcode As String = ""
    Public Property minexpdays As Integer = 0
    Public Property itc_mrptypeText As String = ""
    Public Property itc_fretypeText As String = ""
    Public Property itc_purtypeText As String = ""
    Public Property ITC_SLNO As String = ""
    Public Property GRC_OFFERITEM As Char = "N"c
    Public Property value As Double = 0.0
    Public Property SAVED As Integer = 0
    Public Property REMOVED As Integer = 0
    ''' <summary>
    ''' These GST fields and BatchRequired are strings that start as Nothing, so numeric use needs
    ''' parsing and null handling.
    ''' </summary>
    Public Property CGSTratio As String
    Public Property SGSTratio As String
    Public Property CGSTper As String
    Public Property SGSTper As String
    Public Property CGSTrate As String
    Public Property SGSTrate As String
    Public Property BatchRequired As String

End Class
