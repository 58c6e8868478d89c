' Forwards sample collection, acceptance, barcode and print requests to SampleCollectionDAL. Each
' public method creates a new DAL instance, passes its arguments in the same order and returns the
' DAL result unchanged, so this class adds no checks and keeps no state between calls. Any rule on
' these values, such as which codes are valid, is applied by the DAL or whatever it calls.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class SampleCollectionBLL


    ''' <summary>
    ''' All fifteen parameters are optional. String filters left out reach the DAL as empty strings,
    ''' NewQuery as "N", and an omitted date as Date's default value, because Nothing converts to
    ''' 1/1/0001 00:00 for a Date. The arguments are passed by position, so the order here must
    ''' match the DAL signature.
    ''' </summary>
    Public Function GetCurrentDayBill(Optional ByVal PatientNo As String = "", Optional ByVal MhCode As String = "", Optional ByVal _SFilter As String = "", Optional ByVal NS_CODES As String = "", Optional ByVal PG_CODES As String = "", Optional ByVal dFrmDate As Date = Nothing, Optional ByVal dToDate As Date = Nothing, Optional ByVal NewQuery As String = "N", Optional ByVal BMNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal ipop As String = "", Optional ByVal ServiceNo As String = "", Optional ByVal mobileno As String = "", Optional ByVal sPickUpBy As String = "", Optional ByVal sRhCode As String = "") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetCurrentDayBill(PatientNo, MhCode, _SFilter, NS_CODES, PG_CODES, dFrmDate, dToDate, NewQuery, BMNo, PatientName, ipop, ServiceNo, mobileno, sPickUpBy, sRhCode)
    End Function
    ''' <summary>
    ''' BillSlno, MhCode and PgCoeds default to empty and IsgroupwiseView to "N", the same defaults
    ''' used by GetBillDetailsByBillNos further down.
    ''' </summary>
    Public Function GetBillDetailsByBillNo(ByVal BillNo As String, Optional ByVal BillSlno As String = "", Optional ByVal MhCode As String = "", Optional ByVal PgCoeds As String = "", Optional ByVal IsgroupwiseView As String = "N") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetBillDetailsByBillNo(BillNo, BillSlno, MhCode, PgCoeds, IsgroupwiseView)
    End Function
    ''' <summary>
    ''' With no arguments, both sWord and MhCode reach the DAL as empty strings.
    ''' </summary>
    Public Function GetLabOutelts(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetLabOutelts(sWord, MhCode)
    End Function
    ''' <summary>
    ''' The whole list goes to the DAL in one call, so the Boolean returned covers the entire list
    ''' rather than any single item.
    ''' </summary>
    Public Function GenerateSampleNumber(ByVal SamplcollectionArray As List(Of SampleCollectionDto)) As Boolean
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GenerateSampleNumber(SamplcollectionArray)
    End Function
    ''' <summary>
    ''' Takes the same list type as GenerateSampleNumber, so a caller can pass the list it used
    ''' there.
    ''' </summary>
    Public Function DeleteSampleNumber(ByVal SamplcollectionArray As List(Of SampleCollectionDto)) As Boolean
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.DeleteSampleNumber(SamplcollectionArray)
    End Function
    Public Function GetSampleCollectionData(ByVal BmcSlno As String, Optional ByVal lbcode As String = "", Optional ByVal type As String = "") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetSampleCollectionData(BmcSlno, lbcode, type)
    End Function
    ''' <summary>
    ''' OutletCode is typed Object, so any value, including Nothing, goes to the DAL without
    ''' conversion here.
    ''' </summary>
    Public Function GetSampleCollectionDataForAcceptance(ByVal bmcslno As String, ByVal OutletCode As Object, Optional ByVal MhCode As String = "") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetSampleCollectionDataForAcceptance(bmcslno, OutletCode, MhCode)
    End Function
    Public Function GetWorkGroupDetails(ByVal MhCode As String, ByVal Outlet As String) As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetWorkGroupDetails(MhCode, Outlet)
    End Function

    Public Function GetWorkNo(ByVal MhCode As String, ByVal Outlet As String) As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetWorkNo(MhCode, Outlet)
    End Function
    Public Function GetSampleAcceptAutorization(ByVal MhCode As String) As String
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetSampleAcceptAutorization(MhCode)
    End Function
    ''' <summary>
    ''' No return type is declared, so callers receive the DAL result as Object and must convert it
    ''' themselves.
    ''' </summary>
    Public Function AcceptSample(ByVal SamplAcceptList As List(Of SampleCollectionDto))
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.AcceptSample(SamplAcceptList)
    End Function
    ''' <summary>
    ''' The returned String comes straight from the DAL. The PrintId taken by GetBarcodeData and
    ''' DeleteBarcodeData is a String of the same kind.
    ''' </summary>
    Public Function SaveBarCodeData(ByVal ListSampleCollectionBarcode As List(Of SampleCollectionPrintDto)) As String
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.SaveBarCodeData(ListSampleCollectionBarcode)
    End Function
    Public Function GetBarcodeData(ByVal PrintId As String) As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetBarcodeData(PrintId)
    End Function
    ''' <summary>
    ''' Like AcceptSample, this declares no return type, so the result reaches callers as Object.
    ''' </summary>
    Public Function DeleteBarcodeData(ByVal PrintId As String)
        Dim _SampleCollectionDAL As New SampleCollectionDAL
        Return _SampleCollectionDAL.DeleteBarcodeData(PrintId)
    End Function
    ''' <summary>
    ''' Has no access modifier, and a method in a Visual Basic class without one is Public, so it is
    ''' callable like the others.
    ''' </summary>
    Function GetSamplesForBarcodePrint(ByVal SearchValue As String, ByVal FrmDate As Date, ByVal toDate As Date, ByVal SearchType As String) As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetSamplesForBarcodePrint(SearchValue, FrmDate, toDate, SearchType)
    End Function
    Public Function GetProcedureForSample(ByVal smcslno As String, ByVal bmcslno As String) As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetProcedureForSample(smcslno, bmcslno)
    End Function
    ''' <summary>
    ''' BmcSlno is optional and defaults to an empty string when only ptno is given.
    ''' </summary>
    Public Function ExecuteLabProcedure(ByVal ptno As String, Optional ByVal BmcSlno As String = "") As Boolean
        Dim _SampleCollectionDAL As New SampleCollectionDAL
        Return _SampleCollectionDAL.ExecuteLabProcedure(ptno, BmcSlno)
    End Function
    ''' <summary>
    ''' Takes the same list type as AcceptSample and also returns Object, so a caller can route a
    ''' selection to either one.
    ''' </summary>
    Public Function RejectSample(ByVal SamplAcceptList As List(Of SampleCollectionDto))
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.RejectSample(SamplAcceptList)
    End Function

    Public Function GetBillDetailsParam(ByVal billSlno As String, ByVal MhCode As String) As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetBillDetailsParam(billSlno, MhCode)
    End Function
    ''' <summary>
    ''' hocode defaults to an empty string when left out.
    ''' </summary>
    Public Function IpPrinterHead(Optional ByVal hocode As String = "") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.IpPrinterHead(hocode)
    End Function
    Public Function GetTokenNumber() As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetTokenNumber()
    End Function

    Public Function GetHospitalHolidays(Optional ByVal MhCode As String = "") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetHospitalHolidays(MhCode)
    End Function
    ''' <summary>
    ''' The multi-sample variant takes the same list type as GenerateSampleNumber and also returns
    ''' the DAL's Boolean for the whole list.
    ''' </summary>
    Public Function GenerateMutliSampleNumber(ByVal SamplcollectionArray As List(Of SampleCollectionDto)) As Boolean
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GenerateMutliSampleNumber(SamplcollectionArray)
    End Function
    ''' <summary>
    ''' Has the same parameters and defaults as GetBillDetailsByBillNo, but calls a different DAL
    ''' method.
    ''' </summary>
    Public Function GetBillDetailsByBillNos(ByVal BillNo As String, Optional ByVal BillSlno As String = "", Optional ByVal MhCode As String = "", Optional ByVal PgCoeds As String = "", Optional ByVal IsgroupwiseView As String = "N") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetBillDetailsByBillNos(BillNo, BillSlno, MhCode, PgCoeds, IsgroupwiseView)
    End Function
    Public Function GetMutliSampleCollectionData(ByVal BmcSlno As String) As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetMutliSampleCollectionData(BmcSlno)
    End Function
    ''' <summary>
    ''' Mirrors GetSampleCollectionDataForAcceptance, including the Object-typed OutletCode, for the
    ''' multi-sample path.
    ''' </summary>
    Public Function GetMultiSampleCollectionDataForAcceptance(ByVal bmcslno As String, ByVal OutletCode As Object, Optional ByVal MhCode As String = "") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetMultiSampleCollectionDataForAcceptance(bmcslno, OutletCode, MhCode)
    End Function
    Public Function SavDosPrintDtlData(ByVal ListSampleCollectionDosPrint As List(Of DOSPrintDetlDto)) As String
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.SavDosPrintDtlData(ListSampleCollectionDosPrint)
    End Function
    ''' <summary>
    ''' DPC_PRINTCODE defaults to an empty string when no print code is given.
    ''' </summary>
    Public Function GetDosPrintdetlData(Optional ByVal DPC_PRINTCODE As String = "") As DataTable
        Dim _Sample As New SampleCollectionDAL
        Return _Sample.GetDosPrintdetlData(DPC_PRINTCODE)
    End Function

End Class
