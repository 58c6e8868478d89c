' Passes physiotherapy scheduling requests to PhysiothrapyScheduleDAL. Every method creates its
' own DAL object, forwards its arguments in the same order, and returns the DAL's result
' unchanged. No state is kept between calls, so the methods can be called in any order and do not
' affect one another through this class. Lookups return DataTables, inserts and updates return the
' DAL's Boolean, and a few helpers return a single String or Integer. When a caller omits an
' optional argument, the DAL receives the default declared here, which is an empty string, or "N"
' for sHistory.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

#End Region

Public Class PhysiotherapyScheduleBLL
  Public Function PhysioTherapyDoctors(Optional ByVal docode As String = "") As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.PhysioTherapyDoctors(docode)
    End Function
    ''' <summary>
    ''' Physio_Code is optional, so LoadDiagnosis(docode) sends Physio_Code as an empty string.
    ''' </summary>
    Public Function LoadDiagnosis(ByVal docode As String, Optional ByVal Physio_Code As String = "") As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.LoadDiagnosis(docode, Physio_Code)
    End Function
    Public Function Loadtreatment() As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.Loadtreatment()
    End Function
    ''' <summary>
    ''' Both keys are strings and are passed through as given, so this class does no parsing or
    ''' validation of them.
    ''' </summary>
    Public Function Loadprocedures(ByVal ptno As String, ByVal vscslno As String) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.Loadprocedures(ptno, vscslno)
    End Function

    ''' <summary>
    ''' Only ptno and docode are required. Callers that pass the optional values by position depend
    ''' on the order vscslno, ipno, sHistory, PhysioCode, which must stay aligned with the DAL call
    ''' below.
    ''' </summary>
    Public Function LoadDetails(ByVal ptno As String, ByVal docode As String, Optional ByVal vscslno As String = "", Optional ByVal ipno As String = "", Optional ByVal sHistory As String = "N", Optional ByVal PhysioCode As String = "") As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.LoadDetails(ptno, docode, vscslno, ipno, sHistory, PhysioCode)
    End Function
    Public Function GetprevScheduledates(ByVal ptno As String, ByVal physiocode As String) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.GetprevScheduledates(ptno, physiocode)
    End Function
    ''' <summary>
    ''' An omitted session reaches the DAL as an empty string. pdate is a Date, so any time part the
    ''' caller sets is passed along too.
    ''' </summary>
    Public Function getprevprocedures(ByVal physiocode As String, ByVal pdate As Date, Optional ByVal session As String = "") As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.getprevprocedures(physiocode, pdate, session)
    End Function

    ''' <summary>
    ''' The consult DTO defaults to Nothing and CModule to an empty string, and both are handed on
    ''' as they are. The diagnosis and procedure lists are reference types, so the DAL receives the
    ''' caller's own List objects rather than copies.
    ''' </summary>
    Public Function PhysiotherapyInsert(ByVal PhysioDto As PhysiotherapyScheduleDto, ByVal _diagnosis As List(Of PhysiotherapyScheduleDiagnosisDto), ByVal _procedurelist As List(Of PhysiotherapyprocedureDto), ByVal OPIP As String, Optional ByVal _OpConsultDto As OpConsultDto = Nothing, Optional ByVal CModule As String = "") As Boolean
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.PhysiotherapyInsert(PhysioDto, _diagnosis, _procedurelist, OPIP, _OpConsultDto, CModule)
    End Function
    ''' <summary>
    ''' Unlike the insert, this takes a required callfrom string and no consult DTO or module
    ''' argument.
    ''' </summary>
    Public Function PhysiotherapyUpdate(ByVal PhysioDto As PhysiotherapyScheduleDto, ByVal _diagnosis As List(Of PhysiotherapyScheduleDiagnosisDto), ByVal _procedurelist As List(Of PhysiotherapyprocedureDto), ByVal OPIP As String, ByVal callfrom As String) As Boolean
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.PhysiotherapyUpdate(PhysioDto, _diagnosis, _procedurelist, OPIP, callfrom)
    End Function
    Public Function Loadfrequency() As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.Loadfrequency()
    End Function
    Public Function Loadsession(ByVal FSLNO As String) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.Loadsession(FSLNO)
    End Function
    ''' <summary>
    ''' _sFilter defaults to an empty string and goes to the DAL unchanged.
    ''' </summary>
    Public Function Loadproceduresip(ByVal docode As String, Optional ByVal _sFilter As String = "") As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.Loadproceduresip(docode, _sFilter)
    End Function

    Public Function Loadsessionlist(ByVal sFilter As String) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.Loadsessionlist(sFilter)
    End Function
    Public Function Loadprevsession(ByVal physiocode As String, ByVal phydate As Date) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.Loadprevsession(physiocode, phydate)
    End Function
    Public Function getreferenceremark(ByVal visitno As String) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.getreferenceremark(visitno)
    End Function
    ''' <summary>
    ''' Takes the same arguments as GetprevScheduledates but calls the DAL's separate ip method.
    ''' </summary>
    Public Function GetprevScheduledatesip(ByVal ptno As String, ByVal physiocode As String) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.GetprevScheduledatesip(ptno, physiocode)
    End Function
    ''' <summary>
    ''' The parameter order here ends with OPIP, visitipno, docode.
    ''' </summary>
    Public Function PhysiodetailsPrint(ByVal ptno As String, ByVal physiocode As String, ByVal OPIP As String, ByVal visitipno As String, ByVal docode As String) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.PhysiodetailsPrint(ptno, physiocode, OPIP, visitipno, docode)
    End Function
    ''' <summary>
    ''' OPIP comes last here, after docode, unlike PhysiodetailsPrint. Swapping positional arguments
    ''' between these two methods would put values in the wrong parameters.
    ''' </summary>
    Public Function PhysioProcedurePrintOPIP(ByVal ptno As String, ByVal physiocode As String, ByVal visitipno As String, ByVal docode As String, ByVal OPIP As String) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.PhysioProcedurePrintOPIP(ptno, physiocode, visitipno, docode, OPIP)
    End Function
    ''' <summary>
    ''' Returns a single String instead of a table.
    ''' </summary>
    Public Function getdefaultphysiodoc() As String
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.getdefaultphysiodoc()

    End Function
    Public Function getDefaultdoctorPhysiotherapy(Optional ByVal docode As String = "") As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.getDefaultdoctorPhysiotherapy(docode)

    End Function
    Public Function getparameterAUTOSCHEDULEIPDEFAULT() As String
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.getparameterAUTOSCHEDULEIPDEFAULT()
    End Function
    ''' <summary>
    ''' The Integer is returned exactly as the DAL produces it, with no mapping to another type
    ''' here.
    ''' </summary>
    Public Function getresultstatus(ByVal physiocode As String, ByVal phydate As Date) As Integer
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.getresultstatus(physiocode, phydate)
    End Function
    Public Function CheckScheduleStatus(ByVal ptno As String, ByVal visitdate As Date, ByVal docode As String) As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.CheckScheduleStatus(ptno, visitdate, docode)
    End Function
    ''' <summary>
    ''' Both codes are required, and success is reported only through the DAL's Boolean.
    ''' </summary>
    Public Function PhysioTherapyAutoScheduleInsert(ByVal DoCode As String, ByVal DocDept As String) As Boolean
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.PhysioTherapyAutoScheduleInsert(DoCode, DocDept)

    End Function
    ''' <summary>
    ''' Returns the DAL's String rather than a Boolean, so callers must interpret that text
    ''' themselves. DoCode defaults to an empty string.
    ''' </summary>
    Public Function CheckPhysioRequestDuplication(ByVal Ptno As String, ByVal ReqDate As Date, Optional ByVal DoCode As String = "") As String
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.CheckPhysioRequestDuplication(Ptno, ReqDate, DoCode)

    End Function
    ''' <summary>
    ''' ReqType is required, while vscSlno defaults to an empty string and sHistory to "N", the same
    ''' defaults LoadDetails uses.
    ''' </summary>
    Public Function GetPhysiotherapyRequest(ByVal ptno As String, ByVal docode As String, ByVal ReqType As String, Optional ByVal vscSlno As String = "", Optional ByVal sHistory As String = "N") As DataTable
        Dim objPHY As New PhysiothrapyScheduleDAL
        Return objPHY.GetPhysiotherapyRequest(ptno, docode, ReqType, vscSlno, sHistory)
    End Function
End Class
