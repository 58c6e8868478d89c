' Serves operation notes, anaesthesia records, anaesthesia monitoring, post-operative orders and
' operation images by forwarding each call to a new SqlDataLayer.OperationNotesDAL and returning
' the DAL's result unchanged. Reads are keyed either by patient number, with optional doctor, IP,
' visit and date filters, or by an ot_code or anaesthesia code. Master-list lookups take no key or
' are narrowed by a dp code, a search word or a SQL string. Save methods return a Long or String
' from the DAL, and delete methods return a Boolean. Omitted optional arguments reach the DAL as
' 0, an empty string or Date.MinValue.
Imports Cylaza.Sysatro.CAS.Core
Public Class OperationNotesBLL
    ''' <summary>
    ''' Only PatientNo is required; an omitted docode, OPIP or IPNo reaches the DAL as an empty
    ''' string.
    ''' </summary>
    Public Function GetOperationDate(ByVal PatientNo As String, Optional ByVal docode As String = "", Optional ByVal OPIP As String = "",
                                     Optional ByVal IPNo As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetOperationDate(PatientNo, docode, OPIP, IPNo)
    End Function
    ''' <summary>
    ''' Omitted arguments reach the DAL as defaults: ot_code becomes 0 because Nothing for a Long is
    ''' zero, the strings become empty and optdate becomes Date.MinValue. For example,
    ''' GetOperationNotes("P1") sends P1, then 0, then five empty strings, then 1 January 0001.
    ''' </summary>
    Public Function GetOperationNotes(ByVal PatientNo As String, Optional ByVal ot_code As Long = Nothing, Optional ByVal DoCode As String = "",
                                      Optional ByVal datafrom As String = "", Optional ByVal OPIP As String = "", Optional ByVal TblFrom As String = "",
                                      Optional ByVal IpNo As String = "", Optional ByVal optdate As Date = Nothing) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetOperationNotes(PatientNo, ot_code, DoCode, datafrom, OPIP, TblFrom, IpNo, optdate)
    End Function
    ''' <summary>
    ''' This getter and the eight after it, through GetPostOpOrders, each take only an ot_code and
    ''' return the DAL's table for it.
    ''' </summary>
    Public Function GetOperationNotesSurgeon(ByVal ot_code As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetOperationNotesSurgeon(ot_code)
    End Function
    Public Function GetAnesthesiologists(ByVal ot_code As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnesthesiologists(ot_code)
    End Function
    Public Function GetCirculatingNurse(ByVal ot_code As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetCirculatingNurse(ot_code)
    End Function
    Public Function GetScrubNurse(ByVal ot_code As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetScrubNurse(ot_code)
    End Function
    Public Function GetAnaesthesia(ByVal ot_code As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnaesthesia(ot_code)
    End Function
    ''' <summary>
    ''' Separate from GetAnaesthesia: both take the same ot_code but call different DAL methods.
    ''' </summary>
    Public Function GetTblAnaesthesia(ByVal ot_code As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetTblAnaesthesia(ot_code)
    End Function
    Public Function GetWoundClosure(ByVal ot_code As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetWoundClosure(ot_code)
    End Function
    Public Function GetImplantUsed(ByVal ot_code As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetImplantUsed(ot_code)
    End Function
    Public Function GetPostOpOrders(ByVal ot_code As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetPostOpOrders(ot_code)
    End Function
    ''' <summary>
    ''' TblFrom is an empty string when omitted. The same argument appears in GetOperationNotes,
    ''' SaveOperationNotes and GetOperationNotesSubdatas and is forwarded unchanged each time.
    ''' </summary>
    Public Function GetOTTable(Optional ByVal TblFrom As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetOTTable(TblFrom)
    End Function
    Public Function GetPosition() As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetPosition()
    End Function
    Public Function GetIntraOperativeInvgst() As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetIntraOperativeInvgst()
    End Function
    ''' <summary>
    ''' dpCode is optional here and in GetDrainType; an omitted value is sent as an empty string.
    ''' </summary>
    Public Function GetSpecimens(Optional ByVal dpCode As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetSpecimens(dpCode)
    End Function
    Public Function GetDrainType(Optional ByVal dpCode As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetDrainType(dpCode)
    End Function
    Public Function GetDressings() As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetDressings()
    End Function
    ''' <summary>
    ''' SqlStr is passed to the DAL as given, here and in GetStutureMaterial, GetImplants and
    ''' GetSurProceduresByDpCode; no checking happens in this class.
    ''' </summary>
    Public Function GetWoundClosureMaster(Optional ByVal SqlStr As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetWoundClosureMaster(SqlStr)
    End Function
    Public Function GetStutureMaterial(Optional ByVal SqlStr As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetStutureMaterial(SqlStr)
    End Function
    Public Function GetImplants(Optional ByVal SqlStr As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetImplants(SqlStr)
    End Function
    Public Function GetPostOperativeRecovery() As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetPostOperativeRecovery()
    End Function
    Public Function GetRoomType() As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetRoomType()
    End Function
    ''' <summary>
    ''' OTNote_Code is 0 when omitted. The Long that comes back is whatever the DAL returns, and
    ''' this class does not inspect it.
    ''' </summary>
    Public Function SaveOperationNotes(ByVal OPnotesDto As OperationNotesDto, Optional ByVal OTNote_Code As Long = Nothing, Optional ByVal TblFrom As String = "") As Long
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.SaveOperationNotes(OPnotesDto, OTNote_Code, TblFrom)
    End Function
    Public Function DeleteOperationNotes(ByVal OTNote_Code As Long) As Boolean
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.DeleteOperationNotes(OTNote_Code)
    End Function
    ''' <summary>
    ''' OpNoteType, Ot_code and the optional TblFrom go to the DAL together; this class adds no
    ''' mapping between note types.
    ''' </summary>
    Public Function GetOperationNotesSubdatas(ByVal OpNoteType As String, ByVal Ot_code As Long, Optional ByVal TblFrom As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetOperationNotesSubdatas(OpNoteType, Ot_code, TblFrom)
    End Function
    Public Function GetOperationNotesTemplates(ByVal OpNoteType As String, ByVal Str_DPCodes As String) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetOperationNotesTemplates(OpNoteType, Str_DPCodes)
    End Function
    Public Function GeOpNotesDPCode(ByVal Docode As String) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GeOpNotesDPCode(Docode)
    End Function
    ''' <summary>
    ''' No return type is declared, so under Visual Basic's default the function returns Object, and
    ''' callers receive the DAL's value without a DataTable type.
    ''' </summary>
    Public Function GetSurProceduresByDpCode(ByVal Dp_Code As String, Optional ByVal SqlStr As String = "", Optional ByVal sWord As String = "")
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetSurProceduresByDpCode(Dp_Code, SqlStr, sWord)
    End Function
    ''' <summary>
    ''' GetNameofProcedure and GetTypeofOperation take the same PatientNo, ot_code and optional
    ''' DoCode and differ only in the DAL method they call.
    ''' </summary>
    Public Function GetNameofProcedure(ByVal PatientNo As String, ByVal ot_code As Long,
                                        Optional ByVal DoCode As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetNameofProcedure(PatientNo, ot_code, DoCode)
    End Function
    Public Function GetTypeofOperation(ByVal PatientNo As String, ByVal ot_code As Long,
                                        Optional ByVal DoCode As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetTypeofOperation(PatientNo, ot_code, DoCode)
    End Function

    ''' <summary>
    ''' nAnasthCode is 0 when omitted. The anaesthesia DTO and the operation notes DTO are sent to
    ''' the DAL in one call, and its Long result comes back unchanged.
    ''' </summary>
    Public Function SaveAnasthesiaRecord(ByVal AnasthesiaRecordDto As AnasthesiaRecordDto, ByVal DtoOpNotesList As OperationNotesDto, Optional ByVal nAnasthCode As Long = Nothing) As Long
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.SaveAnasthesiaRecord(AnasthesiaRecordDto, DtoOpNotesList, nAnasthCode)

    End Function

    ''' <summary>
    ''' An_code is required, while DoCode, IpNo and VisitNo are empty strings when omitted.
    ''' </summary>
    Public Function GetAnaesthesiaRecord(ByVal PatientNo As String, ByVal An_code As Long, Optional ByVal DoCode As String = "", Optional ByVal IpNo As String = "", Optional ByVal VisitNo As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnaesthesiaRecord(PatientNo, An_code, DoCode, IpNo, VisitNo)
    End Function
    Public Function GetAnaesthesiaRecordDetails(ByVal AnType As String, ByVal AnCode As Long) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnaesthesiaRecordDetails(AnType, AnCode)

    End Function
    Public Function GetAnasthesiaAirwayMast(ByVal sWord As String) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnasthesiaAirwayMast(sWord)
    End Function
    Public Function GetAnasthesiaIVAccessMast(ByVal sWord As String) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnasthesiaIVAccessMast(sWord)
    End Function
    ''' <summary>
    ''' Both sType and sWord are forwarded, whereas the airway and IV access lookups above take only
    ''' sWord.
    ''' </summary>
    Public Function GetAnasthesiaRegionalMast(ByVal sType As String, ByVal sWord As String) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnasthesiaRegionalMast(sType, sWord)

    End Function

    ''' <summary>
    ''' Takes the same optional filters as GetAnaesthesiaRecord plus OPIP, but no anaesthesia code,
    ''' so with the rest omitted only the patient number is sent with empty strings.
    ''' </summary>
    Public Function GetAnaesthesiaRecordDate(ByVal PatientNo As String, Optional ByVal DoCode As String = "", Optional ByVal IpNo As String = "", Optional ByVal VisitNo As String = "", Optional ByVal OPIP As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnaesthesiaRecordDate(PatientNo, DoCode, IpNo, VisitNo, OPIP)
    End Function
    Public Function GetAnaesthesiaRecordPosition() As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnaesthesiaRecordPosition()
    End Function
    Public Function DeleteAnesthesiaRecord(ByVal nAnasthCode As Long) As Boolean
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.DeleteAnesthesiaRecord(nAnasthCode)
    End Function
    ''' <summary>
    ''' Here OtCode defaults to 0 explicitly and sPrev to "N", unlike the Nothing defaults elsewhere
    ''' in the class; when they are omitted, the DAL receives exactly these values.
    ''' </summary>
    Public Function GetPostOperativeOrders(ByVal Ptno As String, Optional ByVal OtCode As Long = 0, Optional ByVal sPrev As String = "N") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetPostOperativeOrders(Ptno, OtCode, sPrev)
    End Function
    ''' <summary>
    ''' OtCode is ByRef, so a value the DAL writes back through a ByRef parameter reaches the
    ''' caller's variable; the String result is returned unchanged.
    ''' </summary>
    Public Function SavePostOperativeOrders(ByVal _IPprescrDto As IPPrescriptionDto, ByVal _ipConsultDto As IPConsultDto, ByRef OtCode As Long) As String
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.SavePostOperativeOrders(_IPprescrDto, _ipConsultDto, OtCode)
    End Function

    ''' <summary>
    ''' Both nSlno and nAnasthCode are 0 when omitted and are passed in that order: the serial
    ''' first, then the anaesthesia code.
    ''' </summary>
    Public Function SaveAnasthesiaMonitoring(ByVal _AnasthesiaMonitoringDto As AnasthesiaMonitoringDto, Optional ByVal nSlno As Long = Nothing, Optional ByVal nAnasthCode As Long = Nothing) As Long
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.SaveAnasthesiaMonitoring(_AnasthesiaMonitoringDto, nSlno, nAnasthCode)
    End Function
    ''' <summary>
    ''' AnCode is a String here, although the save and delete methods take anaesthesia codes as
    ''' Long; nSlno is 0 when omitted.
    ''' </summary>
    Public Function GetAnasthesiaMonitoring(ByVal AnCode As String, Optional ByVal nSlno As Long = Nothing) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetAnasthesiaMonitoring(AnCode, nSlno)
    End Function

    ''' <summary>
    ''' With both arguments omitted, the DAL receives two empty strings.
    ''' </summary>
    Public Function GetImages(Optional ByVal sDpCode As String = "", Optional ByVal ptno As String = "") As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetImages(sDpCode, ptno)
    End Function
    ''' <summary>
    ''' nOiSlno is an Integer, the same type as the serial taken by DeleteOperationImages and
    ''' CheckTransactionExist.
    ''' </summary>
    Public Function GetSavedImages(ByVal OtnotCode As Long, ByVal nOiSlno As Integer) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetSavedImages(OtnotCode, nOiSlno)
    End Function

    ''' <summary>
    ''' Returns a String from the DAL rather than a Boolean; the file name, description and dp code
    ''' go through unchanged.
    ''' </summary>
    Public Function SaveOperationImages(ByVal sFilename As String, ByVal Desc As String, ByVal dpcode As String) As String
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.SaveOperationImages(sFilename, Desc, dpcode)
    End Function

    Public Function DeleteOperationImages(ByVal nSlno As Integer) As Boolean
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.DeleteOperationImages(nSlno)
    End Function
    ''' <summary>
    ''' Returns the DAL's Integer as it is; this class attaches no meaning to particular values.
    ''' </summary>
    Public Function CheckTransactionExist(ByVal nSlno As Integer) As Integer
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.CheckTransactionExist(nSlno)
    End Function

    ''' <summary>
    ''' Works like GetOperationNotes without an ot_code: an omitted DoCode or IpNo becomes an empty
    ''' string, and an omitted optdate becomes Date.MinValue.
    ''' </summary>
    Public Function GetOperationNotesFormate2(ByVal PatientNo As String, Optional ByVal DoCode As String = "",
                                              Optional ByVal IpNo As String = "", Optional ByVal optdate As Date = Nothing) As DataTable
        Dim _SqlDAL As New SqlDataLayer.OperationNotesDAL
        Return _SqlDAL.GetOperationNotesFormate2(PatientNo, DoCode, IpNo, optdate)
    End Function


End Class
