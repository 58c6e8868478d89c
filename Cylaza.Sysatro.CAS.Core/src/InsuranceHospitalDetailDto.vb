''' <summary>
''' Carries one detail row as auto-properties. Every string property starts as an empty string, so
''' reading an unset one never gives Nothing. The single Date property, HDD_DOB, starts at the Date
''' default until assigned.
''' </summary>
Public Class InsuranceHospitalDetailDto
    Public Property INS_SLNO As String = ""
    Public Property HDN_SLNO As String = ""
    Public Property PT_NO As String = ""
    Public Property HDC_MEMBERNAME As String = ""
    Public Property HDC_DEPENDENT As String = ""
    Public Property HDC_GENDER As String = ""
    Public Property HDD_DOB As Date
    Public Property RE_CODE As String = ""
    Public Property HDC_CANCEL As String = ""
    Public Property MH_CODE As String = ""
    Public Property INS_DELETE As String = ""
    Public Property INS_SAVE As String = ""
End Class
