' Passes dietary operations (patient lookup, NPO status, diet booking, nutrition counselling
' settings and dashboard charts) through to a DiatryDAL instance. Each method creates a new
' DiatryDAL, forwards its arguments in the order that call expects, and returns the result
' unchanged. Nothing is stored on the class, so calls share no state and can run in any order.
' Optional text arguments that the caller leaves out reach the data layer as empty strings.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DiataryBLL


    ''' <summary>
    ''' uscode comes before mhcode here and is forwarded in that order. LoadPreviousDietaryList
    ''' takes the two the other way round, so positional callers switching between the methods can
    ''' swap them by mistake; named arguments avoid this.
    ''' </summary>
    Public Function LoadPatientDetails(Optional _filter As String = "", Optional uscode As String = "", Optional mhcode As String = "") As DataTable

        Dim objData = New DiatryDAL
        Return objData.LoadPatientDetails(_filter, uscode, mhcode)

    End Function

    Public Function GetpatientNPOStatus(Optional _filter As String = "") As DataTable

        Dim objData = New DiatryDAL
        Return objData.GetpatientNPOStatus(_filter)

    End Function

    ''' <summary>
    ''' The Boolean from DiatryDAL.Save is returned as is. This layer does no checking of the DTO
    ''' first.
    ''' </summary>
    Public Function Save(ByVal dietarydto As Dietarydto) As Boolean

        Dim objData = New DiatryDAL
        Return objData.Save(dietarydto)
    End Function
    Public Function LoadPreviousDietaryList(Optional _filter As String = "", Optional mhcode As String = "", Optional uscode As String = "") As DataTable

        Dim objData = New DiatryDAL
        Return objData.LoadPreviousDietaryList(_filter, mhcode, uscode)

    End Function
    ''' <summary>
    ''' There is no As clause, so the result is typed Object and callers must cast it. The call goes
    ''' to loadpreviousdietry with the date first, then the filter, then mhcode and uscode.
    ''' </summary>
    Public Function loadpreviousdietrybydate(ddate As DateTime, _filter As String, Optional mhcode As String = "", Optional uscode As String = "")
        Dim objData = New DiatryDAL
        Return objData.loadpreviousdietry(ddate, _filter, mhcode, uscode)
    End Function
    ''' <summary>
    ''' Returns Object because no type is declared. slno is passed separately from the DTO rather
    ''' than read from it here.
    ''' </summary>
    Public Function updatedietarynotes(slno As String, dietarydto As Dietarydto)
        Dim objData = New DiatryDAL
        Return objData.updatedietarynotes(slno, dietarydto)
    End Function
    Public Function HOCautoschedule() As DataTable
        Dim objData = New DiatryDAL
        Return objData.HOCautoschedule()
    End Function
    Public Function loadDietbookingdetails(_filter As String)
        Dim objData = New DiatryDAL
        Return objData.loadDietbookingdetails(_filter)
    End Function
#Region "Diet Booking"
    ''' <summary>
    ''' Like the other untyped functions in this region, this returns Object. Called with no
    ''' argument, it forwards an empty filter.
    ''' </summary>
    Public Function loadDiettype(Optional sFilter As String = "")
        Dim objData = New DiatryDAL
        Return objData.loadDiettype(sFilter)
    End Function
    ''' <summary>
    ''' Both arguments default to empty strings, so a call with none forwards two empty strings
    ''' rather than nulls.
    ''' </summary>
    Public Function loadSupplytime(Optional sFilter As String = "", Optional diettype As String = "")
        Dim objData = New DiatryDAL
        Return objData.loadSupplytime(sFilter, diettype)
    End Function

    Public Function getAllSupplytime() As DataTable
        Dim objData = New DiatryDAL
        Return objData.getAllSupplytime()
    End Function

    Public Function loadExtraItem(Optional sFilter As String = "")
        Dim objData = New DiatryDAL
        Return objData.loadExtraItem(sFilter)
    End Function
    ''' <summary>
    ''' MH_CODE has no declared type, so it is an Object and goes to Chkdietcharge without any
    ''' conversion here.
    ''' </summary>
    Public Function Chkdietcharge(MH_CODE) As DataTable
        Dim objData = New DiatryDAL
        Return objData.Chkdietcharge(MH_CODE)
    End Function
    Public Function chkIPPatient(_filter As String)
        Dim objData = New DiatryDAL
        Return objData.chkIPPatient(_filter)
    End Function
    Public Function checkdiatebookimg(_dietarydto As Dietarydto)
        Dim objData = New DiatryDAL
        Return objData.checkdiatebookimg(_dietarydto)
    End Function
    ''' <summary>
    ''' With no access modifier, this function is Public by VB's default for class members. Leaving
    ''' out status forwards an empty string.
    ''' </summary>
    Function saveorupdatedietbookmast(_dietarydto As Dietarydto, Optional status As String = "") As Boolean
        Dim objData = New DiatryDAL
        Return objData.saveorupdatedietbookmast(_dietarydto, status)
    End Function


    Function loadPreviousdiatary(Optional slno As String = "")
        Dim objData = New DiatryDAL
        Return objData.loadPreviousdiatary(slno)
    End Function
    Function saveorupdatedietdetl(_dietarydto As Dietarydto) As Boolean
        Dim objData = New DiatryDAL
        Return objData.saveorupdatedietdetl(_dietarydto)
    End Function
#End Region

#Region "Nutrition Counselling "

    ''' <summary>
    ''' If DischargeTimeLaps is left out it is Nothing, which for a DateTime means
    ''' DateTime.MinValue, so the data layer gets that value rather than a null.
    ''' </summary>
    Public Function GetInPatientList(Optional OutletCode As String = "", Optional NSCode As String = "", Optional ShowDischargedPatient As Boolean = False, Optional ByVal DischargeTimeLaps As DateTime = Nothing) As DataTable
        Dim objData = New DiatryDAL
        Return objData.GetInPatientList(OutletCode, NSCode, ShowDischargedPatient, DischargeTimeLaps)
    End Function
    ''' <summary>
    ''' All three arguments are required. CounslDate is text and is forwarded without parsing, so
    ''' its format is whatever the caller supplies.
    ''' </summary>
    Public Function GetCounselingList(DoCode As String, reqType As String, CounslDate As String) As DataTable
        Dim objData = New DiatryDAL
        Return objData.GetCounselingList(DoCode, reqType, CounslDate)
    End Function
    ''' <summary>
    ''' Returns Object since no return type is declared.
    ''' </summary>
    Public Function LoadNS()

        Dim objData = New DiatryDAL
        Return objData.LoadNS()

    End Function
    Public Function GetInPatientInfo(InPatientCode As String) As DataTable
        Dim objData = New DiatryDAL
        Return objData.GetInPatientInfo(InPatientCode)
    End Function

    Public Function LoadParameters() As DataTable
        Dim objData = New DiatryDAL
        Return objData.LoadParameters()
    End Function
    Public Function SaveParameters(_DTSetting As Dietarydto) As Boolean
        Dim objData = New DiatryDAL
        Return objData.SaveParameters(_DTSetting)
    End Function
    Public Function GetOutlets(Optional Searchval As String = "", Optional Type As String = "", Optional Cmodule As String = "") As DataTable

        Dim objData = New DiatryDAL
        Return objData.GetOutlets(Searchval, Type, Cmodule)
    End Function
    Public Function GetBedStatus(Optional NSCode As String = "") As DataTable

        Dim objData = New DiatryDAL
        Return objData.GetBedStatus(NSCode)

    End Function
    Public Function UpdateParameters(_DTSetting As Dietarydto) As Boolean
        Dim objData = New DiatryDAL
        Return objData.UpdateParameters(_DTSetting)
    End Function
    Public Function getslno() As DataTable
        Dim objData = New DiatryDAL
        Return objData.getslno()
    End Function

    Public Function LoadParamCanteen(CuCode As String) As DataTable
        Dim objData = New DiatryDAL
        Return objData.LoadParamCanteen(CuCode)
    End Function

    Public Function LoadTodayDietBooking() As DataTable
        Dim objData = New DiatryDAL
        Return objData.LoadTodayDietBooking()
    End Function

    ''' <summary>
    ''' This and the chart methods below each forward one Type string, or none, so any difference
    ''' between calls comes only from Type.
    ''' </summary>
    Public Function DietBookingChart(Type As String) As DataTable
        Dim objData = New DiatryDAL
        Return objData.DietBookingChart(Type)
    End Function

    Public Function DietBookingCancelChart(Type As String) As DataTable
        Dim objData = New DiatryDAL
        Return objData.DietBookingCancelChart(Type)
    End Function
    Public Function DietBookingVsCancelChart(Type As String) As DataTable
        Dim objData = New DiatryDAL
        Return objData.DietBookingVsCancelChart(Type)
    End Function
    Public Function DietApprovalChart(Type As String) As DataTable
        Dim objData = New DiatryDAL
        Return objData.DietApprovalChart(Type)
    End Function
    Public Function LoadDailyDietChart() As DataTable
        Dim objData = New DiatryDAL
        Return objData.LoadDailyDietChart()
    End Function
    Public Function DietApprovalChartDetl(Type As String) As DataTable
        Dim objData = New DiatryDAL
        Return objData.DietApprovalChartDetl(Type)
    End Function
#End Region
End Class
