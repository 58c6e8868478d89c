' Bill-edit data for a patient's lab, pharmacy, advance and surgery charges is read and saved
' through a single billEditDAL. One billEditDAL is created in the constructor and reused by every
' call on the same instance. Most methods forward their arguments unchanged. GetLabData converts
' its date string and calls the lab query with an empty dmcSlno.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Collections.Generic

Public Class billEditBLL
    ''' <summary>
    ''' The field is set once in the constructor and never replaced, so every method shares this one
    ''' instance.
    ''' </summary>
    Private _BillEditDAL As billEditDAL = Nothing
    Public Sub New()
        _BillEditDAL = New billEditDAL
    End Sub
    Public Function findIpno(ByVal ptno As String) As String
        Return _BillEditDAL.findIpno(ptno)
    End Function

    ''' <summary>
    ''' With no declared return type, the bill amount is returned as Object.
    ''' </summary>
    Public Function GetBillAmount(ByVal BillNo As String)
        Return _BillEditDAL.GetBillAmount(BillNo)
    End Function
    Public Function GetBillEditPatientData(ByVal ipNo As String) As DataTable
        Return _BillEditDAL.GetBillEditPatientData(ipNo)
    End Function

    Public Function GetScCode(ByVal ipno As String) As String
        Return _BillEditDAL.GetScCode(ipno)
    End Function
    Public Function GetBillEditAdvanceData(ByVal ipno As String) As DataTable
        Return _BillEditDAL.GetBillEditAdvanceData(ipno)
    End Function

    ''' <summary>
    ''' dmcSlno defaults to an empty string, and GetLabData below also passes an empty string.
    ''' </summary>
    Public Function GetBillEditLabData(ByVal ipno As String, ByVal admDate As Date, Optional ByVal dmcSlno As String = "") As DataTable
        Return _BillEditDAL.GetBillEditLabData(ipno, admDate, dmcSlno)
    End Function
    Public Function GetBillEditLabTopData(ByVal ipno As String, ByVal DmcSlNo As String) As DataTable
        Return _BillEditDAL.GetBillEditLabTopData(ipno, DmcSlNo)
    End Function
    Public Function GetBillEditLabDetlData(ByVal BmcSlNo As String) As DataTable
        Return _BillEditDAL.GetBillEditLabDetlData(BmcSlNo)
    End Function
    Public Function GetBillEditInsuraceCopay(ByVal ptno As String) As String
        Return _BillEditDAL.GetBillEditInsuraceCopay(ptno)
    End Function
    ''' <summary>
    ''' The log DTO and the whole list of bill lines go to the data layer in one call, which returns
    ''' a single Boolean.
    ''' </summary>
    Public Function SaveBillEditLabBill(ByVal _AppLogDto As ApplogDto, ByVal _BillEditDtoList As List(Of BillEditDto)) As Boolean
        Return _BillEditDAL.SaveBillEditLabBill(_AppLogDto, _BillEditDtoList)
    End Function
    ''' <summary>
    ''' UpToDate is passed as a string, unlike the lab query, which takes a Date.
    ''' </summary>
    Public Function GetBillEditPharmacyData(ByVal ipNo As String, ByVal UpToDate As String)
        Return _BillEditDAL.GetBillEditPharmacyData(ipNo, UpToDate)
    End Function
    ''' <summary>
    ''' CDate converts UpToDate using the current culture and throws InvalidCastException if the
    ''' string is not a date. GetBillEditLabData is then called with an empty dmcSlno.
    ''' </summary>
    Public Function GetLabData(ByVal ipNo As String, ByVal UpToDate As String)
        Return _BillEditDAL.GetBillEditLabData(ipNo, CDate(UpToDate), "")
    End Function
    Public Function GetAdvanceData(ByVal ipNo As String) As DataTable
        Return _BillEditDAL.GetAdvanceData(ipNo)
    End Function
    Public Function GETpatsurgDATA(ByVal ipno As String, ByVal UpTodate As String) As DataTable
        Return _BillEditDAL.GETpatsurgDATA(ipno, UpTodate)
    End Function

    Public Function GetProcedureCodeSurg() As DataTable
        Return _BillEditDAL.GetProcedureCodeSurg()
    End Function

End Class
