''' <summary>
''' A DTO-derived bag of keys, result values, user codes, dates, range bounds and a cancel reason
''' for one record, with no logic of its own, so callers fill and read it directly.
''' </summary>
Public Class ApprovedResultCancelationDTO
  Inherits DTO

  ''' <summary>
  ''' Every String property here starts as an empty string, so it is never Nothing unless a caller
  ''' assigns Nothing.
  ''' </summary>
  Public Property BmcSlno As String = ""
  Public Property BmcCnt As String = ""
  Public Property BmNo As String = ""
  ''' <summary>
  ''' The dates are Nullable, so an unset date stays Nothing rather than DateTime.MinValue; check
  ''' HasValue before reading Value.
  ''' </summary>
  Public Property BillDate As Nullable(Of DateTime)
  Public Property BofreCancelationResultVal As String = ""
  Public Property Pt_No As String = ""
  Public Property Pd_Code As String = ""
  Public Property Pd_CodeSub As String = ""
  Public Property TscResult As String = ""
  Public Property TsnResult As String = ""
  Public Property TsdEditDate As Nullable(Of DateTime)
  Public Property TscEDitUser As String = ""
  Public Property TSC_PREPUSCODE As String = ""
  Public Property TSD_ENTDATE As Nullable(Of DateTime)
  Public Property TSC_CHECKUSCODE As String = ""
  Public Property TSD_CHECKDATE As Nullable(Of DateTime)
  Public Property TSC_FCHECKUSCODE As String = ""
  Public Property TSD_FCHECKDATE As Nullable(Of DateTime)
  Public Property TSC_NORMAL As String = ""
  ''' <summary>
  ''' The range bounds are stored as text, so any numeric comparison needs a parse by the caller.
  ''' </summary>
  Public Property TSN_FROM_NORM As String = ""
  Public Property TSN_TO_NORM As String = ""
  Public Property PANIC_FROM As String = ""
  Public Property PANIC_TO As String = ""
  Public Property CancelReason As String = ""
End Class
