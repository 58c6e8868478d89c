''' <summary>
''' Flat record of many String fields plus a nested list of ActfeeDTO items, so one instance carries
''' a header together with its related entries. It does not inherit DTO. Most Strings default to
''' empty, but PT_NO, PT_CODE, PTC_TYPE and SA_CODE have no initializer and start as Nothing.
''' </summary>
Public Class OldpatDto

    ''' <summary>
    ''' Like the next three String properties without = "", this one is Nothing until set, so
    ''' calling members such as Length on it needs a null check first.
    ''' </summary>
    Public Property PT_NO As String
    Public Property PTD_DATE As Date
    Public Property PT_CODE As String
    Public Property PTC_TYPE As String
    Public Property SA_CODE As String
    Public Property PTC_PTNAME As String = ""
    Public Property PTC_LOADD1 As String = ""
    Public Property PTC_LOADD2 As String = ""
    Public Property PTC_LOADD3 As String = ""
    Public Property PTC_LOADD4 As String = ""
    Public Property RG_CODE As String = ""
    Public Property PTC_SEX As String = ""
    ''' <summary>
    ''' PTD_DOB is a String, unlike the Date-typed PTD_DATE, so its text format is whatever the
    ''' caller supplies.
    ''' </summary>
    Public Property PTD_DOB As String = ""
    ''' <summary>
    ''' The three age parts are Strings too, so any arithmetic on them needs parsing first, and
    ''' empty values will not parse as numbers.
    ''' </summary>
    Public Property PTN_YEARAGE As String = ""
    Public Property PTN_MONTHAGE As String = ""
    Public Property PTN_DAYAGE As String = ""
    Public Property RE_CODE As String = ""
    Public Property PTC_RELATION As String = ""
    Public Property OC_CODE As String = ""
    Public Property PTC_PRADD4 As String = ""
    Public Property PTC_FILETYPE As String = ""
    Public Property RL_CODE As String = ""
    Public Property MS_CODE As String = ""
    Public Property CU_CODE As String = ""
    Public Property PTD_RENW As String = ""
    Public Property PTC_EMAIL As String = ""
    Public Property PTC_MOBILE As String = ""
    Public Property DO_CODE As String = ""
    Public Property RK_CODE As String = ""
    Public Property PTC_ENT As String = ""
    Public Property PT_GRPNO As String = ""
    Public Property PTC_LADOCODE As String = ""
    ''' <summary>
    ''' Defaults to Date.MinValue, the same as the VSD_DATE property on ActfeeDTO.
    ''' </summary>
    Public Property VSD_DATE As Date
    Public Property US_CODE As String = ""
    Public Property PTC_PATIENT As String = ""
    Public Property CT_CODE As String = ""
    Public Property PTN_RELAGE As String = ""
    Public Property PTC_OCCODE As String = ""
    Public Property PTC_DOCNAME As String = ""
    Public Property PTC_HOSNAME As String = ""
    Public Property PTC_HOSADD1 As String = ""
    Public Property PTC_HOSADD2 As String = ""
    Public Property PTC_KIOSKVIEW As String = ""
    Public Property PTC_LOPIN As String = ""
    Public Property PTC_LOPHONE As String = ""
    Public Property PTC_PRADD1 As String = ""
    Public Property PTC_PRADD2 As String = ""
    Public Property PTC_PRADD3 As String = ""
    Public Property PTC_PRPIN As String = ""
    Public Property PTC_PRPHONE As String = ""
    Public Property OR_CODE As String = ""
    Public Property mhcode As String = ""
    Public Property SC_CODE As String = ""
    ''' <summary>
    ''' A new empty list per instance; its ActfeeDTO items reuse the names DO_CODE, PT_NO and
    ''' VSD_DATE found on this class.
    ''' </summary>
    Public Property listoldpat As List(Of ActfeeDTO) = New List(Of ActfeeDTO)()

End Class
