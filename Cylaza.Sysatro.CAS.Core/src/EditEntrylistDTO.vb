''' <summary>
''' To be used when DTOs are instantiated for DOM from the UI.
''' </summary>
Public NotInheritable Class EditEntrylistDTO
    Inherits DTO

    ''' <summary>
    ''' PDN_RATE is a Decimal while the other rate and quantity fields are Double, so storing a
    ''' Double result into it is a narrowing conversion that needs an explicit CDec under Option
    ''' Strict.
    ''' </summary>
    Public Property PDN_RATE As Decimal = 0
    Public Property ORN_FREE As Double = 0.0
    Public Property ORN_MANUAL As Double = 0.0
    Public Property IT_CODE As String = ""
    Public Property ITC_DESC As String = ""
    Public Property SU_CODE As String = ""
    Public Property ST_CODE As String = ""
    ''' <summary>
    ''' Date properties have no initializer, so an unset instance holds Date.MinValue rather than a
    ''' null, and callers can only detect "not set" by comparing against that minimum; the same
    ''' holds for APD_DATE, APD_DOCDATE and validupto.
    ''' </summary>
    Public Property OR_DATE As Date
    Public Property IN_NO As String = ""
    Public Property INN_QTY As Integer = 0
    Public Property INC_SLNO As String = ""
    Public Property ITN_SLNO As Integer = 0
    Public Property APC_MODULE As String = ""
    Public Property APD_DATE As Date
    Public Property APC_DOCNO As String = ""
    Public Property APD_DOCDATE As Date
    Public Property APC_TYPE As String = ""
    Public Property APC_BEFORE As String = ""
    Public Property APC_ACTION As String = ""
    Public Property APC_AFTER As String = ""
    Public Property PT_NO As String = ""
    Public Property US_CODE As String = ""
    Public Property APC_REASON As String = ""
    Public Property INN_RATE As Double = 0.0
    Public Property CREATED_US_CODE As String = ""
    ''' <summary>
    ''' editmode and deletemode are free-form strings defaulting to empty; nothing in this class
    ''' limits them to particular values, so any check of their meaning lives with the code that
    ''' reads them.
    ''' </summary>
    Public Property editmode As String = ""
    Public Property deletemode As String = ""
    Public Property MHCODE As String = ""
    Public Property QUNO As String = ""
    Public Property TAXCODE As String = ""
    Public Property itn_strip As Integer = 0
    Public Property itc_purtype As String = ""
    Public Property itc_fretype As String = ""
    Public Property itn_mrp As Double = 0.0

    Public Property itn_originalmrp As Double = 0.0
    Public Property itn_pack As Integer = 0
    Public Property validupto As Date
    Public Property CancelRemarks As String = ""
End Class
