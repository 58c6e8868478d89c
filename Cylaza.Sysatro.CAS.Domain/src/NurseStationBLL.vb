''' <summary>
''' Forwards nurse-station work to SqlDataLayer.NurseStationDAL, covering outlet, counter and
''' station lookups, nursing notes and charts, nurse parameters, pre-op and post-op state, relieve
''' requests, line and tube settings, and nursing assessments. Each method creates its own
''' NurseStationDAL, passes its arguments on unchanged and returns the result as is. No state is
''' shared, so the methods can be called in any order. Reads return a DataTable, a String or a
''' Core.NurseStationDto, and writes return the data layer's Boolean. Nothing here validates input
''' beyond the Optional defaults or catches exceptions.
''' </summary>
Public Class NurseStationBLL
    ''' <summary>
    ''' Type is the only parameter with a non-empty default, "N". When SearchVal, Cmodule and Oucode
    ''' are omitted, they are passed on as empty strings rather than Nothing.
    ''' </summary>
    Public Function GetOutlets(Optional ByVal SearchVal As String = "", Optional ByVal Type As String = "N", Optional ByVal Cmodule As String = "", Optional ByVal Oucode As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetOutlets(SearchVal, Type, Cmodule, Oucode)
    End Function
    Public Function GetAllOutLets(Optional ByVal _FIlter As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetAllOutLets(_FIlter)
    End Function
    Public Function GetBillOutLets(Optional ByVal _FIlter As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetBillOutLets(_FIlter)
    End Function
    ''' <summary>
    ''' The three filters go to the data layer in the order OutletCode, sword, rtCode. A caller that
    ''' sets only rtCode must use a named argument to skip the other two.
    ''' </summary>
    Public Function GetNurseStations(Optional ByVal OutletCode As String = "", Optional ByVal sword As String = "", Optional ByVal rtCode As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetNurseStations(OutletCode, sword, rtCode)
    End Function
    Public Function GetDrwiseNurseStations(ByVal docode As String) As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetDrwiseNurseStations(docode)
    End Function
    Public Function GetFullNurseStations() As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetFullNurseStations
    End Function
    Public Function GetNursingNotes(ByVal IP_No As String) As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetNursingNotes(IP_No)
    End Function
    Public Function GetNurses(ByVal SqlStr As String) As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetNurses(SqlStr)
    End Function
    ''' <summary>
    ''' Sfilter is required and TblFrom is optional with an empty default. Both are forwarded in
    ''' that order.
    ''' </summary>
    Public Function GetAnaesthasia(ByVal Sfilter As String, Optional ByVal TblFrom As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetAnaesthasia(Sfilter, TblFrom)
    End Function
    ''' <summary>
    ''' EntryDate is required even when Datecondition is left at False. Both values go to the data
    ''' layer, which decides how the flag affects the date.
    ''' </summary>
    Public Function GetBloodSugarChart(ByVal IPNo As String, ByVal EntryDate As Date, Optional ByVal Datecondition As Boolean = False) As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetBloodSugarChart(IPNo, EntryDate, Datecondition)
    End Function
    ''' <summary>
    ''' Pairs with SetNurseParam. This method reads a Core.NurseStationDto for the outlet Ou_Code,
    ''' and SetNurseParam writes such a DTO back and returns the data layer's Boolean.
    ''' </summary>
    Public Function GetNurseParam(ByVal Ou_Code As String) As Core.NurseStationDto
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetNurseParam(Ou_Code)
    End Function
    Public Function SetNurseParam(ByVal _NurseStationDto As Core.NurseStationDto) As Boolean
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.SetNurseParam(_NurseStationDto)
    End Function
    ''' <summary>
    ''' SetState is a free string forwarded as is, with no check on its value. GetPatientPreOPPostOP
    ''' reads the state back for the same ipNo as a DataTable.
    ''' </summary>
    Public Function SetPatientPreOPPostOP(ByVal ipNo As String, ByVal SetState As String) As Boolean
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.SetPatientPreOPPostOP(ipNo, SetState)
    End Function
    Public Function GetPatientPreOPPostOP(ByVal ipNo As String) As DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetPatientPreOPPostOP(ipNo)
    End Function
    Public Function GetNSWebUserRightList(ByVal sFilter As String) As DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetNSWebUserRightList(sFilter)
    End Function
    ''' <summary>
    ''' Cn_code defaults to an empty string here and in the two counter and outlet lookups that
    ''' follow.
    ''' </summary>
    Public Function GetPharmacyCounter(Optional ByVal Cn_code As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetPharmacyCounter(Cn_code)
    End Function
    Public Function GetBillCounter(Optional ByVal Cn_code As String = "") As System.Data.DataTable
        Dim Dal As New SqlDataLayer.NurseStationDAL
        Return Dal.GetBillCounter(Cn_code)
    End Function
    Public Function GetPharmacyOutlet(Optional ByVal Ph_Code As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetPharmacyOutlet(Ph_Code)
    End Function
    ''' <summary>
    ''' The next relieve request number of this year at hospital MhCode (Pt_No is not used),
    ''' unlike GeSerialNumberForRR below, which reads the request of ip_No and Pt_No.
    ''' </summary>
    Public Function GetSerialNumberForRelieveRequest(ByVal Pt_No As String, ByVal MhCode As String) As String
        ' The year comes from Now, the local clock of the machine running this code. Requests made
        ' on either side of the new year therefore ask the data layer for different years.
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetSerialNumberForRelieveRequest(Now.Year, MhCode)
    End Function
    Public Function GeSerialNumberForRR(ByVal ip_No As String, ByVal Pt_No As String) As String
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetSerialNumberForRR(ip_No, Pt_No)
    End Function
    ''' <summary>
    ''' All seven values are forwarded as given, in this order. This method calls neither
    ''' serial-number method, so any numbering has to be obtained by the caller beforehand.
    ''' </summary>
    Public Function RelieveRequestSave(ByVal IP_No As String, ByVal Pt_No As String, ByVal ipc_slno As String, ByVal PtName As String, ByVal MhCode As String, ByVal Remarks As String, ByVal dmcslno As String) As Boolean
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.RelieveRequestSave(IP_No, Pt_No, ipc_slno, PtName, MhCode, Remarks, dmcslno)
    End Function
    ''' <summary>
    ''' If Actreldate is omitted, its default of Nothing reaches the data layer as
    ''' DateTime.MinValue, not as the current date.
    ''' </summary>
    Public Function RRUpdateStatus(ByVal ip_No As String, ByVal Pt_No As String, ByVal bdcode As String, ByVal rtcode As String, Optional ByVal Actreldate As Date = Nothing) As Boolean
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.RRUpdateStatus(ip_No, Pt_No, bdcode, rtcode, Actreldate)
    End Function
    Public Function GeNSSURReschedulelIst(ByVal OutletCode As String, ByVal NSCode As String) As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GeNSSURReschedulelIst(OutletCode, NSCode)
    End Function
    ''' <summary>
    ''' Unlike most lookups in this class, this one returns a single String rather than a DataTable.
    ''' </summary>
    Public Function GetIpparamDet() As String
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetIpparamDet

    End Function
    Public Function GetNSDefaultOutlet(ByVal Oucode As String) As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetNSDefaultOutlet(Oucode)
    End Function
    Public Function GetManufacturer(Optional ByVal _FIlter As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetManufacturer(_FIlter)
    End Function
    ''' <summary>
    ''' Calls the data layer's GetTaxcode. Visual Basic names are case-insensitive, so the
    ''' difference in casing does not matter.
    ''' </summary>
    Public Function GetTaxCode(Optional ByVal _FIlter As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL
        Return _NurseStationDAL.GetTaxcode(_FIlter)
    End Function
    ''' <summary>
    ''' GetIntakeCategory, GetOutPutCategory, GetNursesList, GetDiscDetls and GetLineDesc take no
    ''' filter and return whatever DataTable the data layer builds.
    ''' </summary>
    Public Function GetIntakeCategory() As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.GetIntakeCatgory
    End Function
    Public Function GetOutPutCategory() As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.GetOutPutCatgory
    End Function
    Public Function GetNursesList() As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.GetNursesList
    End Function
    Public Function GetDiscDetls() As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.GetDiscDetls
    End Function
    Public Function GetLineDesc() As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.GetLineDesc
    End Function
    ''' <summary>
    ''' MainDesc and Activity are both required. The matching write is SaveLineTubeDe below, which
    ''' goes through the data layer's SaveLineTube.
    ''' </summary>
    Public Function GetLineTubeDetl(ByVal MainDesc As String, ByVal Activity As String) As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.GetLineTubeDetl(MainDesc, Activity)
    End Function
    ''' <summary>
    ''' The whole list goes to the data layer in one call, and a single Boolean is returned for all
    ''' of it. An empty list is passed on as is.
    ''' </summary>
    Public Function SaveLineTubeDe(_LineTubeLst As List(Of Core.NurseLineTubeSett)) As Boolean
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.SaveLineTube(_LineTubeLst)
    End Function
    ''' <summary>
    ''' Only Ipnslno is required. IPNo, Pt_No and IpnCnt default to empty strings and follow it in
    ''' that order.
    ''' </summary>
    Public Function LoadAssessmentdetails(ByVal Ipnslno As String, Optional ByVal IPNo As String = "", Optional ByVal Pt_No As String = "", Optional ByVal IpnCnt As String = "") As DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.LoadAssessmentdetails(Ipnslno, IPNo, Pt_No, IpnCnt)
    End Function
    ''' <summary>
    ''' Showallentry is a String, not a Boolean, and is forwarded as text. SaveIpAssessments takes a
    ''' matching IPNS_showallentry string.
    ''' </summary>
    Public Function GetIPPainAssessments(Optional ByVal ipnSlno As String = "", Optional ByVal ipnCnt As String = "", Optional ByVal Showallentry As String = "") As System.Data.DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.GetIPPainAssessments(ipnSlno, ipnCnt, Showallentry)
    End Function
    ''' <summary>
    ''' callFrom and IPNS_showallentry default to empty strings and go to the data layer in the same
    ''' call as the DTO.
    ''' </summary>
    Public Function SaveIpAssessments(ByVal NSipassessments As Core.NsipassessmentDto, Optional ByVal callFrom As String = "", Optional ByVal IPNS_showallentry As String = "") As Boolean
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.SaveIpAssessments(NSipassessments, callFrom, IPNS_showallentry)
    End Function
    ''' <summary>
    ''' Because Date is a value type, an omitted sEntryDate arrives as DateTime.MinValue rather than
    ''' as a missing value.
    ''' </summary>
    Public Function GetNurseAssessments(ByVal patno As String, Optional ByVal IPNo As String = "", Optional ByVal IpnCnt As String = "", Optional ByVal IpnSlno As String = "", Optional ByVal sEntryDate As Date = Nothing) As DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.GetNurseAssessments(patno, IPNo, IpnCnt, IpnSlno, sEntryDate)
    End Function
    ''' <summary>
    ''' InPatientNo is required, while DoCode and Ptno are optional filters that default to empty
    ''' strings.
    ''' </summary>
    Public Function GetIpNursesAssesmentDate(ByVal InPatientNo As String, Optional ByVal DoCode As String = "", Optional ByVal Ptno As String = "") As DataTable
        Dim _NurseStationDAL As New SqlDataLayer.NurseStationDAL

        Return _NurseStationDAL.GetIpNursesAssesmentDate(InPatientNo, DoCode, Ptno)
    End Function
End Class
