' Lets inpatient screens list, look up and save investigation orders by forwarding each request to
' a new IpInvestigationDAL created inside the method, so no state carries between calls. Lookups
' return DataTables or scalar results straight from the DAL. Save hands the whole order list, the
' consultation DTO and the optional verbal-order data to one DAL call and returns its Boolean.
' Several methods map to DAL methods with a different name, and CheckRepeatDuration fills in one
' DAL argument itself.
Option Explicit On

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data

Public Class IPInvestigationBLL
    ''' <summary>
    ''' No return type is declared, so the method returns Object and callers must cast the result.
    ''' InvType defaults to InvestigationType.None, while IPNo, FromDate and ToDate default to
    ''' Nothing rather than empty strings.
    ''' </summary>
    Public Function LoadInvestigations(ByVal OpnKey As Long, _
                       Optional ByVal InvType As Cylaza.Sysatro.CAS.Core.InvestigationDto.InvestigationType = Cylaza.Sysatro.CAS.Core.InvestigationDto.InvestigationType.None, _
                       Optional ByVal IPNo As String = Nothing, _
                       Optional ByVal FromDate As String = Nothing, Optional ByVal ToDate As String = Nothing, Optional ByVal DoCode As String = "")
        Dim _IpInvestigationDal As New IpInvestigationDAL
        Return _IpInvestigationDal.LoadIpInvestigations(OpnKey, InvType, IPNo, FromDate, ToDate, DoCode)
    End Function

    ''' <summary>
    ''' Takes the same parameters and defaults as LoadInvestigations but calls the DAL's display
    ''' variant; it likewise returns Object.
    ''' </summary>
    Public Function LoadInvestigationsDisplay(ByVal OpnKey As Long, _
                       Optional ByVal InvType As Cylaza.Sysatro.CAS.Core.InvestigationDto.InvestigationType = Cylaza.Sysatro.CAS.Core.InvestigationDto.InvestigationType.None, _
                       Optional ByVal IPNo As String = Nothing, _
                       Optional ByVal FromDate As String = Nothing, Optional ByVal ToDate As String = Nothing, Optional ByVal DoCode As String = "")
        Dim _IpInvestigationDal As New IpInvestigationDAL
        Return _IpInvestigationDal.LoadInvestigationsDisplay(OpnKey, InvType, IPNo, FromDate, ToDate, DoCode)
    End Function

    ''' <summary>
    ''' A call that gives only InvType sends True for bFavourite and "I" for ConsultType. All eleven
    ''' arguments reach the DAL in the same order.
    ''' </summary>
    Public Function GetItems(ByVal InvType As Cylaza.Sysatro.CAS.Core.InvestigationDto.InvestigationType, _
                             Optional ByVal DoCode As String = "", Optional ByVal bFavourite As Boolean = True, Optional ByVal SchemeCode As String = "", Optional ByVal RoomCode As String = "", _
                             Optional ByVal Insured As Boolean = False, Optional ByVal sFilter As String = "", Optional ByVal MHCode As String = "", Optional ByVal _FilterSearch As String = "", Optional ByVal ConsultType As String = "I", Optional ByVal LoadDeptWiseprcd As Boolean = False) As DataTable
        Dim _IpInvestigationDal As New IpInvestigationDAL
        Return _IpInvestigationDal.GetItems(InvType, DoCode, bFavourite, SchemeCode, RoomCode, Insured, sFilter, MHCode, _FilterSearch, ConsultType, LoadDeptWiseprcd)
    End Function

    ''' <summary>
    ''' PDCRate is taken as a String, and Insured defaults to False.
    ''' </summary>
    Public Function GetSchemeRate(ByVal schemecode As String, ByVal roomcode As String, _
                                  ByVal ProcCode As String, ByVal PDCRate As String, Optional ByVal Insured As Boolean = False) As DataTable
        Dim _IpInvestigationDal As New IpInvestigationDAL
        Return _IpInvestigationDal.GetSchemeRate(schemecode, roomcode, ProcCode, PDCRate, Insured)
    End Function

    ''' <summary>
    ''' The list, consultation DTO, bSendRequest and Comment go to the DAL together with the
    ''' optional page name, VonSlno and verbal-order DTO. Omitting the verbal order passes Nothing,
    ''' and omitting VonSlno passes 0.
    ''' </summary>
    Public Function Save(ByVal _IPinvDtoList As List(Of IpInvestigationDTO), ByVal _IpConsultDto As IPConsultDto, ByVal bSendRequest As Boolean, ByVal Comment As String, _
                        Optional ByVal PageFrom As String = "", Optional ByVal VonSlno As Long = 0, Optional ByVal _IpverbalDto As IPVerbalOrderDto = Nothing) As Boolean
        Dim _IpInvestigationDal As New IpInvestigationDAL
        Return _IpInvestigationDal.Save(_IPinvDtoList, _IpConsultDto, bSendRequest, Comment, PageFrom, VonSlno, _IpverbalDto)

    End Function

    ''' <summary>
    ''' DocCode is ByRef and handed on, so the caller's variable changes only if the DAL assigns to
    ''' it. ItemSlno defaults to Nothing, which for an Integer is 0.
    ''' </summary>
    Public Function CheckItemBilling(ByVal pdcode As String, ByVal visitdate As String, ByRef DocCode As String, ByVal PatientNo As String _
                                     , Optional PrSlno As String = "", Optional ItemSlno As Integer = Nothing) As String
        Dim _IPInvestigationDal As New IpInvestigationDAL
        Return _IPInvestigationDal.CheckItemBilling(pdcode, visitdate, DocCode, PatientNo, PrSlno, ItemSlno)
    End Function

    Public Function LoadInvestigationsForVerbalOrder(ByVal Voslno As String, ByVal IpNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim _IpInvestigationDal As New IpInvestigationDAL
        Return _IpInvestigationDal.LoadInvestigationsForVerbalOrder(Voslno, IpNo, DoCode)
    End Function

    Public Function GetTemplateItems(ByVal InvType As Cylaza.Sysatro.CAS.Core.InvestigationDto.InvestigationType, _
                                     Optional ByVal DoCode As String = "", Optional ByVal bFavourite As Boolean = True, Optional ByVal SchemeCode As String = "", Optional ByVal RoomCode As String = "", _
                                     Optional ByVal Insured As Boolean = False, Optional ByVal TemplateCode As String = "", Optional ByVal MHCode As String = "") As DataTable
        Dim _IpInvestigationDal As New IpInvestigationDAL
        Return _IpInvestigationDal.GetTemplateItems(InvType, DoCode, bFavourite, SchemeCode, RoomCode, Insured, TemplateCode, MHCode)
    End Function

    ''' <summary>
    ''' The DAL method is named CheckedResultEnteredItem, and its Integer result is returned
    ''' unchanged.
    ''' </summary>
    Public Function GetResultcheckedItem(ByVal PdCode As String, ByVal PatientNo As String, ByVal IPNo As String) As Integer
        Dim _IpinvestigationDal As New IpInvestigationDAL
        Return _IpinvestigationDal.CheckedResultEnteredItem(PdCode, PatientNo, IPNo)
    End Function
    ''' <summary>
    ''' The third DAL argument is always an empty string here, so callers cannot supply it through
    ''' this method.
    ''' </summary>
    Public Function CheckRepeatDuration(ByVal PdCode As String, ByVal PatientNo As String) As DataTable
        Dim _IPinvestigationDal As New IpInvestigationDAL
        Return _IPinvestigationDal.CheckRepeatDurationofItem(PdCode, PatientNo, "")
    End Function
    Public Function CheckItemBilled(ByVal pdcode As String, ByVal PatientNo As String, ByVal IPNo As String) As DataTable
        Dim _IPinvestigationDal As New IpInvestigationDAL
        Return _IPinvestigationDal.CheckItemBilled(pdcode, PatientNo, IPNo)
    End Function

    Public Function GettemplateProcedures(ByVal Templatecode As String, Optional ByVal DoCode As String = "", Optional ByVal schemeCode As String = "", Optional ByVal RcCode As String = "") As DataTable
        Dim _IpinvestigationDal As New IpInvestigationDAL
        Return _IpinvestigationDal.GetTemplateProcedures(Templatecode, DoCode, schemeCode, RcCode)
    End Function

    Public Function GetAllOtherInvgst(ByVal IPNo As String, ByVal PatientNo As String) As DataTable
        Dim _IPInvestigationDal As New IpInvestigationDAL
        Return _IPInvestigationDal.GetAllOtherInvestigations(IPNo, PatientNo)
    End Function

    ''' <summary>
    ''' Also declares no return type and so returns Object. ICDList is handed on as the same List
    ''' reference, ConsultType again defaults to "I", and twelve arguments are forwarded.
    ''' </summary>
    Public Function GetItemsByICDMapping(ByVal ICDList As List(Of String), ByVal InvType As Cylaza.Sysatro.CAS.Core.InvestigationDto.InvestigationType, _
                                     Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal SchemeCode As String = "", Optional ByVal RoomCode As String = "", _
                                     Optional ByVal Insured As Boolean = False, Optional ByVal sFilter As String = "", Optional ByVal MHCode As String = "", Optional ByVal _FilterSearchType As String = "", _
                                     Optional ByVal ConsultType As String = "I", Optional ByVal ShowDesc As String = "")
        Dim _IpInvestigationDal As New IpInvestigationDAL
        Return _IpInvestigationDal.GetItemsByICDMapping(ICDList, InvType, DoCode, bFavourites, SchemeCode, RoomCode, Insured, sFilter, MHCode, _FilterSearchType, ConsultType, ShowDesc)
    End Function
    ''' <summary>
    ''' VB is case-insensitive, so the call to getPathologyRequest binds to the DAL method whatever
    ''' its casing. opnkey defaults to 0.
    ''' </summary>
    Public Function GetPathologyRequest(ByVal PatientNo As String, ByVal IPNo As String, ByVal PdCode As String, ByVal Docode As String, Optional ByVal opnkey As Integer = 0) As DataTable
        Dim _InvestigationDal As New IpInvestigationDAL
        Dim _table As DataTable = _InvestigationDal.getPathologyRequest(PatientNo, IPNo, PdCode, Docode, opnkey)
        Return _table
    End Function
    Public Function GetTestGroupProcedures(ByVal sPdcode As String) As DataTable
        Dim _Investigationdal As New IpInvestigationDAL
        Return _Investigationdal.GetTestGroupProcedures(sPdcode)
    End Function

End Class
