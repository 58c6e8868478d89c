' Business layer for dynamic clinical page display. Most methods pass straight through to the
' data-access object built in the constructor. The wrapper methods create a fresh instance of this
' class, fill a DTO or choose a flag from their arguments, and then call those pass-through
' methods. Any exception in them is sent to AppSettings.SaveTextToFile, and the method returns
' Nothing instead of rethrowing. ConvertToDate pads the day and month parts before parsing them
' with an exact format.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Reflection
Partial Public Class EMRIPDynamicPageDisplayBLL
    ''' <summary>
    ''' Shared by every pass-through method; it is assigned once in the constructor and never
    ''' replaced.
    ''' </summary>
    Private _EMRIPDynamicDisplayDAL As EMRIPDynamicPageDisplayDAL
    Public Sub New()
        _EMRIPDynamicDisplayDAL = New EMRIPDynamicPageDisplayDAL()
    End Sub
    ''' <summary>
    ''' Turns dashes into slashes, splits on slashes and zero-pads the first two parts. For example,
    ''' "5-3-2023" becomes "05/03/2023", which then parses with the default dd/MM/yyyy format. The
    ''' third part is appended as it is, and any parts after it are dropped. Input with fewer than
    ''' three parts throws inside the Try, so the method logs the error and returns False.
    ''' </summary>
    Public Function ConvertToDate(ByVal sDate As String, ByRef dReturnDate As DateTime, Optional ByVal sDateFormat As String = "dd/MM/yyyy") As Boolean ' /// Returns true if date is convertable. else false. returns ReturnDate
        Try
            Dim DOB() As String
            sDate = sDate.Replace("-", "/")
            DOB = sDate.Split("/"c)
            ' Padding assumes day then month in the first two positions, so a different
            ' sDateFormat still gets these two positions padded.
            If DOB(0).Length = 1 Then
                sDate = "0" & DOB(0) & "/"
            Else
                sDate = DOB(0) & "/"
            End If

            If DOB(1).Length = 1 Then
                sDate = sDate & "0" & DOB(1) & "/"
            Else
                sDate = sDate & DOB(1) & "/"
            End If
            sDate = sDate & DOB(2)
            ' Parsing uses the invariant culture, so the result does not depend on the machine's
            ' regional settings. When parsing fails, TryParseExact sets dReturnDate to
            ' DateTime.MinValue.
            If DateTime.TryParseExact(sDate, sDateFormat, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, dReturnDate) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any exception is logged with its message and source, and the caller gets False, the
            ' same result as an unparseable date.
            Dim _AppSettings As New AppSettings
            _AppSettings.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' All three arguments go to the data layer unchanged; the empty-string and False defaults are
    ''' passed through as they are.
    ''' </summary>
    Public Function GetMasterPageList(Optional ByVal _Type As String = "", Optional ByVal IP As Boolean = False, Optional ByVal Callfrom As String = "") As DataTable
        Return _EMRIPDynamicDisplayDAL.GetMasterPageList(_Type, IP, Callfrom)
    End Function
    Public Function GenerateTreeForType(ByVal _Type As String) As DataTable
        Return _EMRIPDynamicDisplayDAL.GenerateTreeForType(_Type)
    End Function
    Public Function GetListOfSavedMaster(ByVal _EMRIPdynDto As Core.EMRIPDynamicPageDisplayDto, Optional ByVal Mode As String = "", Optional ByVal CallFrom As String = "", Optional ByVal ShowAlways As Boolean = False) As DataTable
        Return _EMRIPDynamicDisplayDAL.GetListOfSavedMaster(_EMRIPdynDto, Mode, CallFrom, ShowAlways)
    End Function
    Public Function GetSavedPageData(ByVal _EMRIPdynDto As Core.EMRIPDynamicPageDisplayDto, Optional ByVal GetLastEntry As Boolean = False) As DataTable
        Return _EMRIPDynamicDisplayDAL.GetSavedPageData(_EMRIPdynDto, GetLastEntry)
    End Function
    ''' <summary>
    ''' Only the exact, case-sensitive string "IP" selects the inpatient list; any other value,
    ''' including "ip" or an empty string, requests the list with IP set to False.
    ''' </summary>
    Public Function GetMasterPageListDesign(ByVal OPIP As String, Optional ByVal sEdnType As String = "", Optional ByVal Callfrom As String = "") As DataTable
        Try
            Dim _EMRIPDynamicPageDisplayBLL As EMRIPDynamicPageDisplayBLL

            _EMRIPDynamicPageDisplayBLL = New EMRIPDynamicPageDisplayBLL
            Dim dtpageList As New DataTable
            If OPIP = "IP" Then
                dtpageList = _EMRIPDynamicPageDisplayBLL.GetMasterPageList(sEdnType, True, Callfrom)
            Else
                dtpageList = _EMRIPDynamicPageDisplayBLL.GetMasterPageList(sEdnType, False, Callfrom)
            End If

            Return dtpageList

        Catch ex As Exception
            Dim _AppSettings As New AppSettings
            _AppSettings.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' Callers must allow for Nothing here, which differs from an empty DataTable.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Delegates to GenerateTreeForType through a new instance and returns Nothing if that call
    ''' throws.
    ''' </summary>
    Public Function GetPageDesign(ByVal _type As String) As DataTable
        Try
            Dim _EMRIPDynamicPageDisplayBLL As EMRIPDynamicPageDisplayBLL

            _EMRIPDynamicPageDisplayBLL = New EMRIPDynamicPageDisplayBLL
            Dim dtpageList As New DataTable
            dtpageList = _EMRIPDynamicPageDisplayBLL.GenerateTreeForType(_type)
            Return dtpageList

        Catch ex As Exception
            Dim _AppSettings As New AppSettings
            _AppSettings.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' _IpNo carries either an inpatient number or a visit number, depending on Mode.
    ''' </summary>
    Public Function GetListOfSavePointForPageType(ByVal _IpNo As String, ByVal _pageType As String, ByVal _ForDate As Date, Optional ByVal Mode As String = "", Optional ByVal CallFrom As String = "", Optional ByVal ShowAlways As Boolean = False, Optional ByVal opnkey As String = "", Optional ByVal DoCode As String = "") As DataTable
        Try
            Dim _EMRIPDynamicPageDisplayBLL As EMRIPDynamicPageDisplayBLL
            Dim _EMRIPDynamicPageDisplayDto As Core.EMRIPDynamicPageDisplayDto
            _EMRIPDynamicPageDisplayBLL = New EMRIPDynamicPageDisplayBLL
            _EMRIPDynamicPageDisplayDto = New Core.EMRIPDynamicPageDisplayDto
            ' When Mode is "IP", the key goes into IpNo and DoCode is used. Any other Mode stores
            ' the key as VisitNo with OPIP "OP" and ignores DoCode. Mode itself is still passed on
            ' to GetListOfSavedMaster.
            If Mode = "IP" Then
                _EMRIPDynamicPageDisplayDto.IpNo = _IpNo
                _EMRIPDynamicPageDisplayDto.OPIP = "IP"
                _EMRIPDynamicPageDisplayDto.DoctorCode = DoCode
            Else
                _EMRIPDynamicPageDisplayDto.VisitNo = _IpNo
                _EMRIPDynamicPageDisplayDto.OPIP = "OP"
            End If
            _EMRIPDynamicPageDisplayDto.EdnType = _pageType
            ' _ForDate and opnkey are set in both branches, so the data layer receives them for
            ' inpatient and outpatient lookups alike.
            _EMRIPDynamicPageDisplayDto.CdEntDate = _ForDate
            _EMRIPDynamicPageDisplayDto.OpnKey = opnkey
            Return _EMRIPDynamicPageDisplayBLL.GetListOfSavedMaster(_EMRIPDynamicPageDisplayDto, Mode, CallFrom, ShowAlways)

        Catch ex As Exception
            Dim _AppSettings As New AppSettings
            _AppSettings.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sets only IpNo and EdnType on the DTO. GetListOfSavedMaster then runs with its default empty
    ''' Mode and CallFrom and ShowAlways False, and OPIP is left as the DTO's initial value.
    ''' </summary>
    Public Function GetDataSavedForPatientOnPageType(ByVal _IpNo As String, ByVal _pageType As String, ByVal CntrId As String) As DataTable
        Try
            Dim _EMRIPDynamicPageDisplayBLL As EMRIPDynamicPageDisplayBLL
            Dim _EMRIPDynamicPageDisplayDto As Core.EMRIPDynamicPageDisplayDto
            _EMRIPDynamicPageDisplayBLL = New EMRIPDynamicPageDisplayBLL
            _EMRIPDynamicPageDisplayDto = New Core.EMRIPDynamicPageDisplayDto
            _EMRIPDynamicPageDisplayDto.IpNo = _IpNo
            _EMRIPDynamicPageDisplayDto.EdnType = _pageType
            Return _EMRIPDynamicPageDisplayBLL.GetListOfSavedMaster(_EMRIPDynamicPageDisplayDto)

        Catch ex As Exception
            Dim _AppSettings As New AppSettings
            _AppSettings.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        End Try
    End Function

End Class
