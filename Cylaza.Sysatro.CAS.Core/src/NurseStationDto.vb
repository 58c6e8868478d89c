''' <summary>
''' Settings holder derived from DTO with no behaviour beyond calling the base constructor. It
''' exposes flags, codes and whole-number values as auto-properties. Most strings default to empty
''' text, but ENABLENOTIFICATION and EnableBroughtDrugSchedule start as Nothing, so callers must
''' check them before using string operations.
''' </summary>
Public Class NurseStationDto
        Inherits DTO
        Public Sub New()
            MyBase.New()
        End Sub
        Public Property NSKEY As String = ""
        Public Property OULABCODE As String = ""
        Public Property PPCODE As String = ""
        Public Property CNLABCODE As String = ""
        Public Property TCNEEDTHRATE As Boolean
        Public Property OUCODE As String = ""
        ''' <summary>
        ''' Integer properties such as this one, NSNIDLETIME and THNBACKDAYENTRY start at 0 when not
        ''' set.
        ''' </summary>
        Public Property NSSTRFORM As Integer
        Public Property OUPHCODE As String = ""
        Public Property CNPHCODE As String = ""
        Public Property NSNIDLETIME As Integer
        Public Property THNBACKDAYENTRY As Integer
        Public Property NPCHIDESECLINEVITALS As String = ""
        Public Property HIDEDRUGSCHCOLUMNS As Boolean
        Public Property SHOWSIGNIFICANTDATA As Boolean
        Public Property VERBALORDEREYEWITNESS As Boolean
        Public Property DISCHARGEDPATIENTS As Boolean
        Public Property BLOCKZEROSTOCKMEDICINE As Boolean
        ''' <summary>
        ''' OU_PHCODE and CN_PHCODE are separate from OUPHCODE and CNPHCODE above, and setting one
        ''' pair leaves the other unchanged.
        ''' </summary>
        Public Property OU_PHCODE As String = ""
        Public Property CN_PHCODE As String = ""
        ''' <summary>
        ''' This value is stored as a string rather than a number, so any numeric use has to parse
        ''' it first.
        ''' </summary>
        Public Property LMTENTRYHOURS As String = ""
        Public Property FixedNSPanel As Integer

    Public Property NSDefaultOutlet As String = ""

    Public Property QUCKRSLTAUTOVERIFCATION As Boolean
    Public Property ENABLENOTIFICATION As String

    Public Property LabtypeRequest As Boolean
    Public Property PathologyPro As Boolean

    ''' <summary>
    ''' The explicit False is the same as the Boolean default, so it changes nothing.
    ''' </summary>
    Public Property SHOWBLADDERIRRGN As Boolean = False

    Public Property TaxCode As String = ""

    Public Property ManufactCode As String = ""
    Public Property DefaultPharmacy As Boolean

    Public Property Default_OU_PHCODE As String = ""

    Public Property BlockBillAfterverify As Boolean
    Public Property SchMedRefund As Boolean
    Public Property IntakeCategory1 As String = ""
    Public Property IntakeCategory2 As String = ""
    Public Property IntakeCategory3 As String = ""
    Public Property OutPutCategory1 As String = ""
    Public Property OutPutCategory2 As String = ""
    Public Property OutPutCategory3 As String = ""
    Public Property OutPutCategory4 As String = ""
    Public Property ShowDiscInBilling As Boolean

    Public Property EnablePharmReqOnSchedule As Boolean
    Public Property EnableSampleRejectNotify As Boolean
    Public Property EnableBroughtDrugSchedule As String
    ''' <summary>
    ''' This is independent of Default_OU_PHCODE and the DefaultPharmacy flag, and nothing here
    ''' keeps them consistent.
    ''' </summary>
    Public Property DefaultPhCode As String = ""

End Class
