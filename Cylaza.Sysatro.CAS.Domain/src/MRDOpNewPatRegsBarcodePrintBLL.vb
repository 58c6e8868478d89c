' Supports barcode and card printing for newly registered patients by forwarding list queries,
' patient lookups and print-flag updates to MRDOpNewPatRegsBarcodePrintDAL. Each method creates
' its own DAL, so the class keeps no state between calls. Any ordering between fetching patient
' details and marking a patient as printed is left to the caller.
#Region "Imports"

Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

#End Region

Public Class MRDOpNewPatRegsBarcodePrintBLL

#Region "Get New Registered Patient List"

    ''' <summary>
    ''' Every parameter is optional. Omitted strings arrive at the DAL as "". Omitted dates arrive
    ''' as Nothing, which for a Date is DateTime.MinValue rather than a null.
    ''' </summary>
    Function GetNewRegisteredPatientList(Optional ByVal _mhCode As String = "", Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal ptno As String = "", Optional ByVal type As String = "") As DataTable

        Dim OpNewPatRegsBarcodePrintDAL As MRDOpNewPatRegsBarcodePrintDAL = New MRDOpNewPatRegsBarcodePrintDAL()
        Return OpNewPatRegsBarcodePrintDAL.GetNewRegisteredPatientList(_mhCode, Fromdate, Todate, ptno, type)

    End Function

#End Region

#Region "Get Patient Insurance"

    Public Function GetPatInsurance(ByVal _ptno As String) As DataTable
        Dim OpNewPatRegsBarcodePrintDAL As MRDOpNewPatRegsBarcodePrintDAL = New MRDOpNewPatRegsBarcodePrintDAL()
        Return OpNewPatRegsBarcodePrintDAL.GetPatInsurance(_ptno)
    End Function

#End Region

#Region "Get Patient Name"
    Public Function GetPatName(ByVal _ptno As String) As String
        Dim OpNewPatRegsBarcodePrintDAL As MRDOpNewPatRegsBarcodePrintDAL = New MRDOpNewPatRegsBarcodePrintDAL()
        Return OpNewPatRegsBarcodePrintDAL.GetPatName(_ptno)
    End Function
#End Region

#Region " Get PatientDetail For BarCode "

    ''' <summary>
    ''' Only the patient number is required. The five optional strings default to "" and are
    ''' forwarded in the same order.
    ''' </summary>
    Public Function GetPatientDetlBarcode(ByVal _PtNo As String, Optional ByVal _vscslno As String = "", Optional ByVal _docode As String = "", Optional ByVal _mhCode As String = "", Optional ByVal _type As String = "", Optional ByVal _insno As String = "") As DataTable
        Dim OpNewPatRegsBarcodePrintDAL As MRDOpNewPatRegsBarcodePrintDAL = New MRDOpNewPatRegsBarcodePrintDAL()
        Return OpNewPatRegsBarcodePrintDAL.GetPatientDetlBarcode(_PtNo, _vscslno, _docode, _mhCode, _type, _insno)
    End Function

#End Region

#Region "Update Barcode Print Flag"
    ''' <summary>
    ''' Returns the DAL's Boolean result for setting the barcode flag of one patient number.
    ''' </summary>
    Public Function UpdateBarcodeFlag(ByVal _ptno As String) As Boolean
        Dim OpNewPatRegsBarcodePrintDAL As MRDOpNewPatRegsBarcodePrintDAL = New MRDOpNewPatRegsBarcodePrintDAL()
        Return OpNewPatRegsBarcodePrintDAL.UpdateBarcodeFlag(_ptno)
    End Function

#End Region

#Region "Update Card Print Flag"
    ''' <summary>
    ''' Same pattern as UpdateBarcodeFlag, but it calls the DAL's card-print flag update.
    ''' </summary>
    Public Function UpdateCardPrintFlag(ByVal _ptno As String) As Boolean
        Dim OpNewPatRegsBarcodePrintDAL As MRDOpNewPatRegsBarcodePrintDAL = New MRDOpNewPatRegsBarcodePrintDAL()
        Return OpNewPatRegsBarcodePrintDAL.UpdateCardPrintFlag(_ptno)
    End Function

#End Region

End Class
