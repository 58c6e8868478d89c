' Business layer for stores, pharmacies and outlets: stock lists, reorder levels, serialized-item
' return marking data, outlet medicine lists and batch details. Each result is read through a new
' GeneralStoreDAL and returned as a DataTable, with no method filtering or changing it. DamageBLL
' calls the last two methods while validating damage items and reads named columns from their
' first rows, so the column sets are relied on there.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data
Imports System.Data.SqlClient
Public Class GeneralStoreBLL

    ''' <summary>
    ''' This method and GetAllPharmacies always pass an empty string to the DAL, so callers cannot
    ''' pass a filter through them.
    ''' </summary>
    Public Function GetAllStores() As DataTable
        Dim oGeneralStore As GeneralStoreDAL
        oGeneralStore = New GeneralStoreDAL
        Return oGeneralStore.GetAllStores("")
    End Function
    Public Function GetAllPharmacies() As DataTable
        Dim oGeneralStore As GeneralStoreDAL
        oGeneralStore = New GeneralStoreDAL
        Return oGeneralStore.GetAllPharmacies("")
    End Function

    'P2-3 Serialized Item Return To Supplier
    Public Function GetMasterDataForSRMarking(Optional ByVal Ou_Code As String = "") As DataTable
        Dim oGeneralStore As GeneralStoreDAL
        oGeneralStore = New GeneralStoreDAL
        Return oGeneralStore.GetMasterDataForSRMarking(Ou_Code)
    End Function

    ''' <summary>
    ''' Child rows are chosen by the serial number alone, with no outlet argument.
    ''' </summary>
    Public Function GetChildDataForSRMarkingBySlNo(ByVal SIC_SLNO As String) As DataTable
        Dim oGeneralStore As GeneralStoreDAL
        oGeneralStore = New GeneralStoreDAL
        Return oGeneralStore.GetChildDataForSRMarkingBySlNo(SIC_SLNO)
    End Function


    ''' <summary>
    ''' sWord is optional and forwarded as given, as it is in the pharmacy variant below.
    ''' </summary>
    Public Function MedStockFromStore(ByVal Str_StoreCode As String, Optional ByVal sWord As String = "") As DataTable
        Dim oGeneralStore As GeneralStoreDAL
        oGeneralStore = New GeneralStoreDAL
        Return oGeneralStore.MedStockFromStore(Str_StoreCode, sWord)
    End Function

    Public Function MedStockFromPharmecy(ByVal Str_PhCode As String, Optional ByVal sWord As String = "") As DataTable
        Dim oGeneralStore As GeneralStoreDAL
        oGeneralStore = New GeneralStoreDAL
        Return oGeneralStore.MedStockFromPharmecy(Str_PhCode, sWord)
    End Function

    Public Function GetOutlets(Optional ByVal outletCode As String = "") As DataTable
        Dim oGeneralStore As GeneralStoreDAL
        oGeneralStore = New GeneralStoreDAL
        Return oGeneralStore.GetOutlets(outletCode)


    End Function
    Public Function GetReorderLevel(ByVal itemCode As String, ByVal outletCode As String) As DataTable
        Dim oGeneralStore As GeneralStoreDAL
        oGeneralStore = New GeneralStoreDAL
        Return oGeneralStore.GetReorderLevel(itemCode, outletCode)

    End Function

    ''' <summary>
    ''' DamageBLL calls this with InStock True and one medicine code, then reads MCC_STOCKABLE and
    ''' MCC_BATCHRQD from the first row.
    ''' </summary>
    Public Function GetMedicineListForOutlet(ByVal PharmCode As String, ByVal Searchval As String, Optional ByVal InStock As Boolean = False, Optional ByVal MedCode As String = "") As DataTable
        Dim _GeneralStoreDAL As New GeneralStoreDAL
        Return _GeneralStoreDAL.GetMedicineListForOutlet(PharmCode, Searchval, InStock, MedCode)
    End Function

    ''' <summary>
    ''' Every argument is optional. DamageBLL supplies medicine, outlet and batch number and reads
    ''' many batch columns from the first row, so renaming or dropping a returned column breaks that
    ''' caller.
    ''' </summary>
    Public Function GetBatchDetailsForMedicine(Optional ByVal MedCode As String = "", Optional ByVal OuCode As String = "", Optional ByVal BatchCode As String = "", Optional ByVal BatchDesc As String = "") As DataTable
        Dim _GeneralStoreDAL As New GeneralStoreDAL
        Return _GeneralStoreDAL.GetBatchDetailsForMedicine(MedCode, OuCode, BatchCode, BatchDesc)
    End Function
End Class
