' Handles dietary billing by passing calls to DietaryBillingDAL: item, customer and staff lookups,
' bill numbers, rates, saving and cancelling bills, and billed-status checks. Each method creates
' a new DAL instance per call and returns its result unchanged. Between getting a bill number and
' saving, the class itself holds nothing.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class DietaryBillingBLL


    Public Function GetItemList(Optional _fltrval As String = "") As DataTable
        Dim objData = New DietaryBillingDAL()
        Return objData.GetItemList(_fltrval)
    End Function

    Public Function LoadCustomer(Optional _fltrval As String = "") As DataTable
        Dim objData = New DietaryBillingDAL()
        Return objData.LoadCustomer(_fltrval)
    End Function
    Public Function LoadStaff(Optional sFilterConditions As String = "") As DataTable
        Dim objData = New DietaryBillingDAL()
        Return objData.LoadStaff(sFilterConditions)
    End Function
    Public Function LoadBill(Optional sFilterConditions As String = "", Optional type As String = "") As DataTable
        Dim objData = New DietaryBillingDAL()
        Return objData.LoadBill(sFilterConditions, type)
    End Function
    ''' <summary>
    ''' Returns the bill number as a String straight from the data layer.
    ''' </summary>
    Public Function GetBillno() As String
        Dim objData = New DietaryBillingDAL()
        Return objData.GetBillno()
    End Function
    ''' <summary>
    ''' The bill header and its detail lines go to the data layer in one call, and one Boolean comes
    ''' back for both.
    ''' </summary>
    Public Function SaveDietryBill(_Dtdata As DietaryBillingDto, _BillDetailsList As List(Of DietaryBillingDetlDto)) As Boolean
        Dim objData = New DietaryBillingDAL()
        Return objData.SaveDietryBill(_Dtdata, _BillDetailsList)
    End Function

    ''' <summary>
    ''' _ficode and _type are required. _Sccode and _Ipno default to empty strings when left out.
    ''' </summary>
    Public Function GetItemRate(_ficode As String, _type As String, Optional _Sccode As String = "", Optional _Ipno As String = "") As DataTable
        Dim objData = New DietaryBillingDAL()
        Return objData.GetItemRate(_ficode, _type, _Sccode, _Ipno)
    End Function
    Public Function GetItemListMarking(Optional _fltrval As String = "", Optional _SplyCode As String = "", Optional _DBCTYPE As String = "", Optional _billno As String = "") As DataTable
        Dim objData = New DietaryBillingDAL()
        Return objData.GetItemListMarking(_fltrval, _SplyCode, _DBCTYPE, _billno)
    End Function
    Public Function GetCustomer(Optional _cuName As String = "") As String
        Dim objData = New DietaryBillingDAL()
        Return objData.GetCustomer(_cuName)
    End Function
    Public Function LoadBillCancel(Optional slno As String = "") As DataTable
        Dim objData = New DietaryBillingDAL()
        Return objData.LoadBillCancel(slno)
    End Function
    Public Function LoadStaffbill(Optional sFilterConditions As String = "") As DataTable
        Dim objData = New DietaryBillingDAL()
        Return objData.LoadStaffbill(sFilterConditions)
    End Function

    ''' <summary>
    ''' This CancelBill takes a type along with the bill number; the credit collection class has its
    ''' own CancelBill that takes only the number.
    ''' </summary>
    Public Function CancelBill(_billno As String, type As String) As Boolean
        Dim objData = New DietaryBillingDAL()
        Return objData.CancelBill(_billno, type)
    End Function

    ''' <summary>
    ''' Returns a String, not a Boolean, keyed by three required values. CheckBilled below gives a
    ''' Boolean from one key.
    ''' </summary>
    Public Function GetBilled(dmslno As String, dtcode As String, SUPTIME As String) As String
        Dim objData = New DietaryBillingDAL()
        Return objData.GetBilled(dmslno, dtcode, SUPTIME)
    End Function

    Public Function CheckBilled(cmcslno As String) As Boolean
        Dim objData = New DietaryBillingDAL()
        Return objData.CheckBilled(cmcslno)
    End Function
End Class
