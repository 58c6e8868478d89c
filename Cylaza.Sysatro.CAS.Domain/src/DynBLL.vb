' Passes dynamic form work to DynDAL: defining forms, pages, groups and items, loading form
' layouts and patient details, saving entered form data, and creating and filling dynamic tables.
' Each method makes a new DynDAL and returns its result, so calls share no state. DynDAL is the
' same type whether it is written by its short name or with its full namespace.
Imports System.Data
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class DynBLL
    Public Function LoadDynMaster() As DataTable
        Dim DynDAL As New DynDAL
        Return DynDAL.LoadDynMaster()
    End Function

    ''' <summary>
    ''' Oraconn defaults to an empty string and is handed on unchanged, as it is in LoadDynForm,
    ''' LoadForm and LoadFormFromIpCheckListLog.
    ''' </summary>
    Public Function LoadDyn(ByVal PageNo As String, ByVal FormCode As String, Optional ByVal Oraconn As String = "") As DataTable
        Dim DynDAL As New DynDAL
        Return DynDAL.LoadDyn(PageNo, FormCode, Oraconn)
    End Function

    Public Function LoadPages(FormCode As String) As DataTable
        Dim _DynDAL As New DynDAL
        Return _DynDAL.LoadPages(FormCode)
    End Function

    ''' <summary>
    ''' Returns whatever DataTable the DAL produces for the add, not a Boolean like AddForm.
    ''' </summary>
    Public Function AddPages(FormCode As String, PageNo As String) As DataTable
        Dim _DynDAL As New DynDAL
        Return _DynDAL.AddPages(FormCode, PageNo)
    End Function
    Public Function AddForm(ByVal formName As String, ByVal UserCode As String, Optional ByVal Formtype As String = "") As Boolean
        Dim _DynDAL As New DynDAL
        Return _DynDAL.AddForm(formName, UserCode, Formtype)
    End Function
    Public Function AddGroup(_dynDto As Cylaza.Sysatro.CAS.Core.DynDto) As Boolean
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.AddGroup(_dynDto)
    End Function
    Public Function AddItem(_dynDto As Cylaza.Sysatro.CAS.Core.DynDto) As Boolean
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.AddItem(_dynDto)
    End Function
    Public Function DeleteGroup(_dynDto As Cylaza.Sysatro.CAS.Core.DynDto) As Boolean
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.DeleteGroup(_dynDto)
    End Function
    Public Function DeleteItem(_dynDto As Cylaza.Sysatro.CAS.Core.DynDto) As Boolean
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.DeleteItem(_dynDto)
    End Function
    Public Function LoadItem(ByVal FormCode As String, ByVal FormDetCode As String) As DataTable
        Dim _DynDAL As New DynDAL
        Return _DynDAL.LoadItem(FormCode, FormDetCode)
    End Function
    ''' <summary>
    ''' Returns a single String from the DAL, not a DataTable.
    ''' </summary>
    Public Function LoadFormGroup(ByVal FormGroupCode As String, ByVal FormCode As String) As String
        Dim _DynDAL As New DynDAL
        Return _DynDAL.LoadFormGroup(FormGroupCode, FormCode)
    End Function
    Public Function LoadDynForm(ByVal FormCode As String, Optional ByVal Oraconn As String = "") As DataTable
        Dim _DynDAL As New DynDAL
        Return _DynDAL.LoadDynForm(FormCode, Oraconn)
    End Function

    ''' <summary>
    ''' Keyed by visit serial number with an optional PatType, while LoadPatientDet is keyed by IpNo
    ''' alone.
    ''' </summary>
    Public Function LoadPatientDet1(ByVal Visitslno As String, Optional PatType As String = "") As DataTable
        Dim _DynDAL As New DynDAL
        Return _DynDAL.LoadPatientDet1(Visitslno, PatType)
    End Function
    Public Function LoadPatientDet(ByVal IpNo As String) As DataTable
        Dim _DynDAL As New DynDAL
        Return _DynDAL.LoadPatientDet(IpNo)
    End Function
    Public Function LoadForm(ByVal DynDto As Cylaza.Sysatro.CAS.Core.DynDto, Optional ByVal Oraconn As String = "") As DataTable
        Dim _DynDAL As New DynDAL
        Return _DynDAL.LoadForm(DynDto, Oraconn)
    End Function
    Public Function LoadPages1(ByVal FormCode As String) As DataTable
        Dim _DynDAL As New DynDAL
        Return _DynDAL.LoadPages1(FormCode)
    End Function
    ''' <summary>
    ''' Both arguments are ByRef, so if the DAL assigns new objects to them, the caller's variables
    ''' see the change. Here the master comes first, but SaveDynTable and SaveDynTableData take the
    ''' detail list first, so check the order when calling.
    ''' </summary>
    Public Function SaveDynamicForm1(ByRef _DynDtoMast As Cylaza.Sysatro.CAS.Core.DynDto, ByRef _DynDtoMastDet As List(Of Cylaza.Sysatro.CAS.Core.DynDto)) As Integer
        Dim _DynDAL As New DynDAL
        Return _DynDAL.SaveDynamicForm1(_DynDtoMast, _DynDtoMastDet)
    End Function
    Public Function GetDynFormCount(ByVal Pt_no As String, ByVal PatType As String) As DataTable
        Dim _DynDAL As New DynDAL
        Return _DynDAL.GetDynFormCount(Pt_no, PatType)
    End Function
    ''' <summary>
    ''' Takes the whole DynDto as its filter and returns the DAL's DataTable.
    ''' </summary>
    Public Function GetIpCheckListLogSavePoints(ByVal DynDto As Cylaza.Sysatro.CAS.Core.DynDto) As DataTable
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.GetIpCheckListLogSavePoints(DynDto)
    End Function
    Public Function LoadFormFromIpCheckListLog(ByVal DynDto As Cylaza.Sysatro.CAS.Core.DynDto, Optional ByVal Oraconn As String = "") As DataTable
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.LoadFormFromIpCheckListLog(DynDto, Oraconn)
    End Function

    ''' <summary>
    ''' The serial number is passed as a String, and the DAL's Boolean is returned.
    ''' </summary>
    Public Function DeleteDynamicFormListEntry(ByVal IcnSlNo As String) As Boolean
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.DeleteDynamicFormListEntry(IcnSlNo)
    End Function
    ''' <summary>
    ''' Returns the DAL's String answer unchanged; the four keys are passed in the order given.
    ''' </summary>
    Public Function CheckOPDocPageAccessOnDynPageDataEntry(ByVal PtNo As String, ByVal VscSlno As String, ByVal doCode As String, ByVal PgType As String) As String
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.CheckOPDocPageAccessOnDynPageDataEntry(PtNo, VscSlno, doCode, PgType)
    End Function
    Public Function GetUserDetails(ByVal SerialNo As Integer) As DataTable
        ' Despite the local variable's name, this object is a DynDAL.
        Dim _QutationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _QutationDAL.GetUserDetails(SerialNo)
    End Function

    ''' <summary>
    ''' The detail list is passed ByRef, and the DAL's String result is returned as it is.
    ''' </summary>
    Public Function CreateDynTable(ByRef _DynDtoMastDet As List(Of Cylaza.Sysatro.CAS.Core.DynDto)) As String
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.CreateDynTable(_DynDtoMastDet)
    End Function

    ''' <summary>
    ''' Takes the detail list first and the master second, both ByRef, in the same order as the DAL
    ''' call.
    ''' </summary>
    Public Function SaveDynTable(ByRef _DynDtoMastDet As List(Of Cylaza.Sysatro.CAS.Core.DynDto), ByRef _DynDtoMast As Cylaza.Sysatro.CAS.Core.DynDto) As String
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.SaveDynTable(_DynDtoMastDet, _DynDtoMast)
    End Function

    ''' <summary>
    ''' Uses the same argument order and ByRef passing as SaveDynTable, but calls the DAL's data
    ''' save.
    ''' </summary>
    Public Function SaveDynTableData(ByRef _DynDtoMastDet As List(Of Cylaza.Sysatro.CAS.Core.DynDto), ByRef _DynDtoMast As Cylaza.Sysatro.CAS.Core.DynDto) As String
        Dim _DynDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.DynDAL
        Return _DynDAL.SaveDynTableData(_DynDtoMastDet, _DynDtoMast)
    End Function



End Class
