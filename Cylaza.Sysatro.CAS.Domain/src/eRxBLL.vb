''' <summary>
''' Every public function creates a new SqlDataLayer.eRxDAL and returns the result of that DAL's
''' method of the same name, with the arguments passed through unchanged. The class therefore holds
''' no state of its own, adds no checks, and needs no particular order of calls. Any ordering rules,
''' such as uploading before cancelling or saving an authorization before reading it, are left to
''' the caller and the DAL. ByRef parameters are handed to the DAL call as the caller's own
''' variables, so a value the DAL writes back through a matching ByRef parameter reaches the caller.
''' </summary>
Public Class eRxBLL

    Public Function Save_ExternaleRx_pharmacy(ByVal sMemberId As String, ByVal eRxReferenceNo As String, ByVal sXml As String, ByVal eRxFileID As String) As String
        ' A fresh DAL instance is made on each call, so no DAL object is shared between calls or
        ' between threads using the same eRxBLL.
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.Save_ExternaleRx_pharmacy(sMemberId, eRxReferenceNo, sXml, eRxFileID)
    End Function

    Public Function UpdateExternalErx(ByVal sErxUpID As String) As String
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.UpdateExternalErx(sErxUpID)
    End Function

    ''' <summary>
    ''' This method takes the same four parameters as Save_ExternaleRx_pharmacy but calls a
    ''' different DAL method, so the choice between the two decides which DAL routine stores the
    ''' XML.
    ''' </summary>
    Public Function Save_eRx_pharmacy(ByVal sMemberId As String, ByVal eRxReferenceNo As String, ByVal sXml As String, ByVal eRxFileID As String) As String
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.Save_eRx_pharmacy(sMemberId, eRxReferenceNo, sXml, eRxFileID)
    End Function

    Public Function GetPatientLastWeight(ByVal PatientNo As String) As Double
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.GetPatientLastWeight(PatientNo)
    End Function

    ''' <summary>
    ''' eRxCancel defaults to False when it is omitted. _opConsultDto and eRxUploadId are ByRef, so
    ''' anything the DAL assigns to them comes back to the caller alongside the returned string.
    ''' </summary>
    Public Function GenDHAEPrescriptionXML(ByVal _PatientDto As Core.PatientDto, ByRef _opConsultDto As Core.OpConsultDto, _
                                            ByVal _HospitalDto As Core.HospitalDto, ByVal FilePath As String, ByVal _Environment As String, _
                                            ByRef eRxUploadId As String, Optional ByVal eRxCancel As Boolean = False) As String
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.GenDHAEPrescriptionXML(_PatientDto, _opConsultDto, _HospitalDto, FilePath, _Environment, eRxUploadId, eRxCancel)
    End Function

    ''' <summary>
    ''' neRxRefNo is a Long here, while IseRxDownloaded, CancelUploadedeRx and GetERxUploadedData
    ''' take the reference number as a String, so the caller must convert between the two forms.
    ''' </summary>
    Public Function SaveERxUpload(ByVal _PatientDto As Core.PatientDto, ByRef _opConsultDto As Core.OpConsultDto, ByVal _HospitalDto As Core.HospitalDto, ByVal sEnvironment As String, _
                                    ByVal neRxRefNo As Long, ByVal eRxUploadId As String, ByVal sFileName As String) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.SaveERxUpload(_PatientDto, _opConsultDto, _HospitalDto, sEnvironment, neRxRefNo, eRxUploadId, sFileName)
    End Function

    Public Function IseRxDownloaded(ByVal eRxRefNo As String) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.IseRxDownloaded(eRxRefNo)
    End Function

    Public Function CancelUploadedeRx(ByVal eRxRefNo As String) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.CancelUploadedeRx(eRxRefNo)
    End Function

    Public Function GetERxAuthorizationData(ByVal DrSlNo As String, ByVal ReturnData As String) As DataTable
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.GetERxAuthorizationData(DrSlNo, ReturnData)
    End Function

    Public Function UpdateERxAuthID(ByVal UniqueAuthorizationID As String, ByVal DrSlNo As String) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.UpdateERxAuthID(UniqueAuthorizationID, DrSlNo)
    End Function

    Public Function ValidateXml(ByVal sXml As String, ByVal xmlSchemaPath As String) As String
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.ValidateXml(sXml, xmlSchemaPath)
    End Function

    ''' <summary>
    ''' The Boolean result is returned along with sFoundAuthId, which is ByRef and forwarded as is,
    ''' so it carries the DAL's second output back to the caller.
    ''' </summary>
    Public Function Save_eRx_PriorAuthApproval(ByVal sXML As String, ByVal eRxFileID As String, ByRef sFoundAuthId As String) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.Save_eRx_PriorAuthApproval(sXML, eRxFileID, sFoundAuthId)
    End Function

    Public Function GetBillMasterData(ByVal sBMCSlNo As String) As DataTable
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.GetBillMasterData(sBMCSlNo)
    End Function

    Public Function GetBillDetailsData(ByVal sBMCSlNo As String) As DataTable
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.GetBillDetailsData(sBMCSlNo)
    End Function

    Public Function UpdateERxClaimSubmission(ByVal DrSlNo As String, ByVal BillSerial As String, ByVal nSubmissionAmount As Double) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.UpdateERxClaimSubmission(DrSlNo, BillSerial, nSubmissionAmount)
    End Function

    ''' <summary>
    ''' The DAL's Integer result passes through unchanged rather than being reduced to a Boolean,
    ''' unlike IseRxDownloaded.
    ''' </summary>
    Public Function IsFileUploaded(ByVal sFileName As String) As Integer
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.IsFileUploaded(sFileName)
    End Function

    Public Function Save_eRx_Authorization(ByVal sResultXML As String, ByVal eRxFileID As String) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.Save_eRx_Authorization(sResultXML, eRxFileID)
    End Function

    Public Function GeteRxUniqueAuthorizationID(ByVal DrSlNo As String) As String
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.GeteRxUniqueAuthorizationID(DrSlNo)
    End Function

    ''' <summary>
    ''' Callers that omit CancelMode forward the declared default, so the DAL alone decides what an
    ''' omitted mode means.
    ''' </summary>
    Public Function CancelERxAuthID(ByVal DrSlNo As String, Optional ByVal CancelMode As String = "") As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.CancelERxAuthID(DrSlNo, CancelMode)
    End Function

    Public Function GetERxUploadedData(ByVal eRxRefNo As String, ByVal ReturnData As String) As DataTable
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.GetERxUploadedData(eRxRefNo, ReturnData)
    End Function

    Public Function SaveERxLog(ByVal _opConsultDto As Core.OpConsultDto, msg As String) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.SaveERxLog(_opConsultDto, msg)
    End Function

    ''' <summary>
    ''' An omitted FromDate or ToDate is Nothing, which for a DateTime is DateTime.MinValue, not a
    ''' null. For example, GetERxLog(PtNo:="123") forwards "123", the default DoCode and VscSlno,
    ''' MinValue twice, and the default PtName.
    ''' </summary>
    Public Function GetERxLog(Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal VscSlno As String = "", _
                            Optional ByVal FromDate As DateTime = Nothing, Optional ByVal ToDate As DateTime = Nothing, Optional ByVal PtName As String = "") As DataTable
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.GetERxLog(PtNo, DoCode, VscSlno, FromDate, ToDate, PtName)
    End Function

    Public Function UpdateERxLog(ByVal PtNo As String, ByVal DoCode As String, ByVal VscSlno As String) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.UpdateERxLog(PtNo, DoCode, VscSlno)
    End Function

    ''' <summary>
    ''' The DAL's Boolean result is returned as is. The parameter order here is ptno, vscSlno,
    ''' doCode, unlike UpdateERxLog's PtNo, DoCode, VscSlno, so positional callers must not swap the
    ''' last two.
    ''' </summary>
    Public Function CheckErxPriorReqSend(ByVal ptno As String, ByVal vscSlno As String, ByVal doCode As String) As Boolean
        Dim objERXDAL As New SqlDataLayer.eRxDAL
        Return objERXDAL.CheckErxPriorReqSend(ptno, vscSlno, doCode)
    End Function

End Class
