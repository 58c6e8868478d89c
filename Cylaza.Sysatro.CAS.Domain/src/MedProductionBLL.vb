' Business layer for medicine production and CSSD kits: product numbers, product lists, ingredient
' and kit sub-item lookups, saving productions and returns, and listing kits and batches by
' sterilization status. Each method creates a new MedProductionDAL and forwards its arguments, so
' results, messages and failures all come straight from the data layer.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data
Imports System.Data.SqlClient
Public Class MedProductionBLL

    Public Function GetProductNo() As String
        Dim _MedProductionDAL As New MedProductionDAL
        Return _MedProductionDAL.GetProductNo
    End Function
    Public Function GetProducts(sFilter As String) As DataTable
        Dim _MedProductionDAL As New MedProductionDAL
        Return _MedProductionDAL.GetProducts(sFilter)
    End Function
    ''' <summary>
    ''' sMessage is ByRef and is not set here, so any text the caller gets back comes from the DAL
    ''' call. The production quantity is carried as a string.
    ''' </summary>
    Public Function GetProductIngredients(sMedCode As String, sOutlet As String, nProdQuantity As String, ByRef sMessage As String) As DataTable
        Dim _MedProductionDAL As New MedProductionDAL
        Return _MedProductionDAL.GetProductIngredients(sMedCode, sOutlet, nProdQuantity, sMessage)
    End Function

    ''' <summary>
    ''' cssdProdCode defaults to an empty string and is forwarded on every save.
    ''' </summary>
    Public Function Save(_medProductionDto As MedProductionDto, Optional ByVal cssdProdCode As String = "") As Boolean
        Dim _MedProductionDAL As New MedProductionDAL
        Return _MedProductionDAL.Save(_medProductionDto, cssdProdCode)
    End Function
    Public Function SaveReturn(MedProductMast As MedProductionDto) As Boolean
        Dim _MedProductionDAL As New MedProductionDAL
        Return _MedProductionDAL.SaveReturn(MedProductMast)
    End Function

    ''' <summary>
    ''' Message handling is the same as in GetProductIngredients, with an added optional document
    ''' number.
    ''' </summary>
    Public Function GetSubItemsForKit(sMedCode As String, sOutlet As String, nProdQuantity As String, ByRef sMessage As String, Optional ByVal docno As String = "") As DataTable
        Dim _MedProductionDAL As New MedProductionDAL
        Return _MedProductionDAL.GetSubItemsForKit(sMedCode, sOutlet, nProdQuantity, sMessage, docno)
    End Function

    Public Function GetCSSDKitDetails(ByVal Kitcode As String, ByVal DocNo As String, Oucode As String) As DataTable
        Dim _MedProductionDAL As New MedProductionDAL
        Return _MedProductionDAL.GetCSSDKitDetails(Kitcode, DocNo, Oucode)

    End Function

    ''' <summary>
    ''' kitstatus defaults to "N" in both the kit and the batch listing; callers pass another status
    ''' to list other kits.
    ''' </summary>
    Public Function GetNonSteriliazedCSSDKits(sFilter As String, Optional ByVal kitstatus As String = "N") As DataTable
        Dim _MedProductionDAL As New MedProductionDAL
        Return _MedProductionDAL.GetNonSteriliazedCSSDKits(sFilter, kitstatus)
    End Function
    Public Function GetNonSteriliazedCSSDBatches(Kit As String, Outlet As String, sFilter As String, Optional ByVal kitstatus As String = "N") As DataTable
        Dim _MedProductionDAL As New MedProductionDAL
        Return _MedProductionDAL.GetNonSteriliazedCSSDBatches(Kit, Outlet, sFilter, kitstatus)
    End Function


End Class
