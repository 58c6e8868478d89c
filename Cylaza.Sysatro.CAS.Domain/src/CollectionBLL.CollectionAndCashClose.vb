' Handles user collections, cash-close shifts, excess and suspense bills, bill collection and
' cancellation. Every method creates a new CollectionDAL, makes one call and returns its value
' unchanged, so no state is kept between calls. Optional filters default to empty strings, and a
' few type codes default to fixed letters. This part of CollectionBLL joins with the other Partial
' declaration to form one class.
Imports System
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Partial Public Class CollectionBLL
    ''' <summary>
    ''' detlFlag defaults to an empty string. The String returned comes straight from
    ''' InsertUserCollectionDetails.
    ''' </summary>
    Public Function InsertUserCollectionDetails(ByVal _usColDto As UserCollectionDto, Optional ByVal detlFlag As String = "") As String
        Return New CollectionDAL().InsertUserCollectionDetails(_usColDto, detlFlag)
    End Function
    ''' <summary>
    ''' Returns the UserCollectionDto that CollectionDAL hands back; the wrapper does not copy it.
    ''' </summary>
    Public Function GetDoc_No(ByVal _usColDto As UserCollectionDto) As UserCollectionDto
        Return New CollectionDAL().GetDoc_No(_usColDto)
    End Function
    Public Function GetUserDailyCollectionDetails(ByVal _ucolDto As UserCollectionDto) As DataTable
        Return New CollectionDAL().GetUserDailyCollectionDetails(_ucolDto)
    End Function
    Public Function CancelUserCollectionDetails(ByVal _usColDto As UserCollectionDto) As Boolean
        Return New CollectionDAL().CancelUserCollectionDetails(_usColDto)
    End Function
    ''' <summary>
    ''' The Integer result is the data layer's value, passed through without mapping.
    ''' </summary>
    Public Function CheckEditRights(ByVal _usColDto As UserCollectionDto) As Integer
        Return New CollectionDAL().CheckEditRights(_usColDto)
    End Function
    ''' <summary>
    ''' fdate and tdate are required. The five text filters each default to an empty string and are
    ''' forwarded in declaration order.
    ''' </summary>
    Public Function GetDailyCollectionDetails(ByVal fdate As Date, ByVal tdate As Date,
                                              Optional ByVal docno As String = "", Optional ByVal pUsname As String = "",
                                              Optional ByVal cUsCode As String = "",
                                              Optional ByVal cUsname As String = "",
                                              Optional ByVal cancelFlag As String = ""
                                              ) As DataTable
        Return New CollectionDAL().GetDailyCollectionDetails(fdate, tdate, docno, pUsname, cUsCode, cUsname, cancelFlag)
    End Function
    Public Function GetCashColseBills(ByVal _usColDto As UserCollectionDto) As DataTable
        ' Passes the whole DTO to the GetUserCashCloseBills overload that takes a
        ' UserCollectionDto, unlike the method of that name below, which passes a user code and a
        ' filter.
        Return New CollectionDAL().GetUserCashCloseBills(_usColDto)

    End Function

    Public Function ExcessBills(ByVal BillFrom As Date, ByVal BillTo As Date, Optional ByVal Type As String = "E", Optional ByVal PtNo As String = "") As DataTable
        ' Type defaults to "E". The last two data-layer arguments are always sent as empty
        ' strings, so callers cannot set them through this method.
        Return New CollectionDAL().ExcessBills(BillFrom, BillTo, Type, PtNo, "", "")
    End Function

    Public Function UpdateSuspense(ByVal _usColDto As ExcessCollection, Optional ByVal Type As String = "E") As Boolean
        ' Type defaults to "E", the same default as ExcessBills.
        Return New CollectionDAL().UpdateSuspense(_usColDto, Type)
    End Function

    Public Function UserCashCloseShift_Open(ByVal _usColDto As UserCashCloseShift, Optional ByVal Type As String = "O") As Boolean
        ' Type defaults to "O" when the caller omits it.
        Return New CollectionDAL().UserCashCloseShift_Open(_usColDto, Type)
    End Function
    Public Function Get_UserCashCloseShift(ByVal us_code As String) As DataTable
        Return New CollectionDAL().Get_UserCashCloseShift(us_code)
    End Function
    Public Function GetUserCashCloseBills(ByVal us_code As String, Optional ByVal Sfilter As String = "") As DataTable
        ' Sfilter defaults to an empty string; the user code and filter go to the two-argument
        ' overload.
        Return New CollectionDAL().GetUserCashCloseBills(us_code, Sfilter)
    End Function
    Public Function GetSysdate() As String
        Return New CollectionDAL().GetSysdate()
    End Function
    Public Function GetRecipient(ByVal sMode As String, ByVal sWord As String, Optional ByVal MhCode As String = "") As DataTable
        Return New CollectionDAL().GetRecipient(sMode, sWord, MhCode)
    End Function
    Public Function SendCommonEmailSms(ByVal _CommonSMSEMAILDto As CommonSMSEMAILDto)
        ' No return type is declared, so this function returns Object, holding whatever
        ' SendCommonEmailSms yields.
        Return New CollectionDAL().SendCommonEmailSms(_CommonSMSEMAILDto)
    End Function

    Public Function GetBills(ByVal fdate As DateTime, ByVal tdate As DateTime, ByVal mdl As String, Optional ByVal billno As String = "", Optional ByVal ptname As String = "", Optional ByVal bmcslno As String = "", Optional sfiltercondition As String = "", Optional ptno As String = "") As DataTable
        ' mdl and the two dates are required. The five optional filters default to empty strings
        ' and are passed in the order declared here.
        Return New CollectionDAL().GetBills(fdate, tdate, mdl, billno, ptname, bmcslno, sfiltercondition, ptno)
    End Function
    Public Function SaveCollectionEntry(ByVal mdl As String, ByVal billCollectionDto As BillCollectionDto) As Boolean
        Return New CollectionDAL().SaveCollectionEntry(mdl, billCollectionDto)
    End Function

    Public Function GetCounter(ByVal MHoCode As String, Optional ByVal cntrCode As String = "") As DataTable
        Return New CollectionDAL().GetCounter(MHoCode, cntrCode)
    End Function

    Public Function GetCollectedBills(ByVal fdate As DateTime, ByVal tdate As DateTime, ByVal mdl As String, Optional ByVal billno As String = "", Optional ByVal ptname As String = "", Optional ByVal COUNTERCODE As String = "", Optional ByVal sfiltercondition As String = "") As DataTable
        Return New CollectionDAL().GetCollectedBills(fdate, tdate, mdl, billno, ptname, COUNTERCODE, sfiltercondition)
    End Function

    Public Function GetCashCloseStatus(ByVal uscode As String, ByVal dte As DateTime) As Integer
        ' Returns the Integer status from the data layer for the given user and date, unchanged.
        Return New CollectionDAL().GetCashCloseStatus(uscode, dte)
    End Function

    Public Function CancelCollection(ByVal bmcslno As String, ByVal modul As String, ByVal reason As String) As Boolean
        Return New CollectionDAL().CancelCollection(bmcslno, modul, reason)
    End Function
    Public Function GetCancelCollectionEligibility(ByVal bmcslno As String, ByVal modul As String) As String
        ' The returned String comes straight from the data layer; this method does not interpret
        ' it.
        Return New CollectionDAL().GetCancelCollectionEligibility(bmcslno, modul)
    End Function

    Public Function GetUserCashCloseDetails(ByVal uscode As String, ByVal dDate As DateTime) As DataTable
        Return New CollectionDAL().GetUserCashCloseDetails(uscode, dDate)
    End Function

End Class
