' Handles credit bill collection through DietaryCrBillCollectionDAL: loading bills, getting
' receipt numbers, saving collections with detail lines, and cancelling. Every method makes a new
' DAL instance and returns its result unchanged.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class DietaryCrBillCollectionBLL


    Public Function LoadCanbill(Optional _fltrval As String = "") As DataTable
        Dim objData = New DietaryCrBillCollectionDAL()
        Return objData.LoadCanbill(_fltrval)
    End Function
    Public Function GetReceiptNo() As String
        Dim objData = New DietaryCrBillCollectionDAL()
        Return objData.GetReceiptNo()
    End Function

    ''' <summary>
    ''' The collection header and its detail list are forwarded together, and one Boolean comes
    ''' back.
    ''' </summary>
    Public Function SaveCrBillColl(_Dtdata As DietaryCrBillCollectionDto, _BillDetailsList As List(Of DietaryCrBillCollectionDetlDto)) As Boolean
        Dim objData = New DietaryCrBillCollectionDAL()
        Return objData.SaveCrBillColl(_Dtdata, _BillDetailsList)
    End Function
    Public Function Loadbill(Optional _fltrval As String = "") As DataTable
        Dim objData = New DietaryCrBillCollectionDAL()
        Return objData.Loadbill(_fltrval)
    End Function

    ''' <summary>
    ''' Both the customer code and the bill number are required and are forwarded in that order.
    ''' </summary>
    Public Function GetBillDetails(_cucode As String, _billno As String) As DataTable
        Dim objData = New DietaryCrBillCollectionDAL()
        Return objData.GetBillDetails(_cucode, _billno)
    End Function
    ''' <summary>
    ''' Only the bill number is passed here; there is no type argument as in
    ''' DietaryBillingBLL.CancelBill.
    ''' </summary>
    Public Function CancelBill(_billno As String) As Boolean
        Dim objData = New DietaryCrBillCollectionDAL()
        Return objData.CancelBill(_billno)
    End Function

    Public Function GetcustomerDetail(emcode As String) As DataTable
        Dim objData = New DietaryCrBillCollectionDAL()
        Return objData.GetcustomerDetail(emcode)
    End Function
End Class
