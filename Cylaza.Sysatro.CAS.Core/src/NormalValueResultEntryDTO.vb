''' <summary>
''' Carries one test result on top of what DTO provides: units, normal and panic ranges, remarks,
''' method, interpretation and checking fields. Every String field starts as an empty string, except
''' TSC_PANIC, which starts as "N". Because of this, a new instance holds no Nothing text. The two
''' Date fields have no initializer, so they start at the default DateTime value.
''' </summary>
Public Class NormalValueResultEntryDTO
	Inherits DTO
	Public Property TSC_UNITS As String = ""
	Public Property TSC_RESULT As String = ""
	Public Property TSN_RESULT As Double = 0
	Public Property TSC_NORMAL As String = ""
	''' <summary>
	''' The normal-range bounds are Strings, while PANIC_FROM and PANIC_TO below are Doubles.
	''' Comparing a numeric result with the normal range therefore needs a conversion that the panic
	''' range does not.
	''' </summary>
	Public Property TSN_FROM_NORM As String = ""
	Public Property TSN_TO_NORM As String = ""
	Public Property LT_CODE As String = ""
	Public Property TSC_PREPUSCODE As String = ""
	Public Property TSD_ENTDATE As Date
	Public Property TESTREMARKS As String = ""
	Public Property TSC_METHOD As String = ""
	Public Property PANIC_FROM As Double = 0
	Public Property PANIC_TO As Double = 0
	Public Property TSC_PANIC As String = "N"
	Public Property TSC_NORMTYPE As Char = "N"
	Public Property TSC_ADVICE As String = ""
	Public Property TSC_RESULTSYMBOL As String = ""
	Public Property TSC_RESULTHIDE As Char = "N"
	Public Property BMC_SLNO As String = ""
	Public Property BMC_CNT As String = ""
	Public Property PD_CODE As String = ""
	Public Property TSC_PDCODESUB As String = ""
	Public Property TSC_TESTGROUPREMARK As String = ""
	Public Property TSC_INTERPRETATION As String = ""
	Public Property tsc_checked As Char = "N"
	Public Property tsc_chekuscode As String = ""
	Public Property tsc_provresult_uscode As String = ""
	Public Property TM_CODE As String = ""
	Public Property TSC_ENTERED As Char = ""
    Public Property Defaultmethod As Boolean = False
    Public Property SProcedureInterpretation As String = ""
    Public Property ProIntrpretation As Char = "N"
    Public Property SProcedureGroupInterpretation As String = ""
    Public Property TSC_ABNORMAL As Char = "N"
    Public Property ProGroupIntrpretation As Char = "N"
    Public Property TSD_PANICINFODATE As Date
    Public Property TSC_PANICTOWHOM As String = ""
    Public Property EQ_CODE As String = ""
End Class
