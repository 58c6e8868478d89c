' Passes e-claim, billing, attachment, settings and payment requests to EClaimDAL and returns its
' DataTable, DataSet, String, Boolean, Integer or Double results unchanged. Each method creates a
' new EClaimDAL, makes one call to it and returns. Most methods pass every argument on in the
' order received. The class has no fields, so calls share no state and this layer enforces no call
' order. Most methods catch any exception and throw a new plain Exception holding only the
' message. A few have no Try block and let exceptions pass through as thrown.
Imports System.Data
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Has no fields and no constructor logic, so one instance can serve many calls or a new one can be
''' made per use. No method depends on another having run first.
''' </summary>
Public Class EClaimBLL
    ''' <summary>
    ''' No Try block here, so any exception from the data layer reaches the caller with its own type
    ''' and stack trace. The wrapped methods further down do not keep these.
    ''' </summary>
    Public Function GetUserRights(ByVal sModule As String, ByVal Submenu As String, ByVal groupkey As String) As DataTable
        ' A new data-layer object is built on every call and dropped afterwards. Nothing is cached
        ' here, so two calls with the same arguments each go to the DAL.
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.GetUserRights(sModule, Submenu, groupkey)
    End Function

    Public Function GetInsurancedetails(ByVal Tpacode As String) As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.GetInsurancedetails(Tpacode)
    End Function
    Public Function GetNetworkDetails(ByVal Tpacode As String) As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.GetNetworkDetails(Tpacode)
    End Function
    ''' <summary>
    ''' When SubNo is left out, the DAL receives an empty string. What an empty value selects is
    ''' decided there, not in this method.
    ''' </summary>
    Public Function LoadResponse(Optional ByVal SubNo As String = "") As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.LoadResponse(SubNo)
    End Function
    ''' <summary>
    ''' Takes no arguments and has no Try block; the DAL's table, or its exception, passes straight
    ''' through.
    ''' </summary>
    Public Function FillTPA() As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.FillTPA()
    End Function
    Public Function FillInsurance() As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.FillInsurance()
    End Function
    ''' <summary>
    ''' This method and GetInsuranceforTPA take a single code and return a table. They differ only
    ''' in which DAL query they call.
    ''' </summary>
    Public Function GetInsuranceNetwork(ByVal InsCode As String) As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.GetInsuranceNetwork(InsCode)
    End Function
    ''' <summary>
    ''' Returns a single String rather than a table. MHCode may be omitted, in which case the DAL
    ''' gets an empty string for it alongside hosmulti.
    ''' </summary>
    Public Function GetLicenceval(ByVal hosmulti As String, Optional ByVal MHCode As String = "") As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetLicenceval(hosmulti, MHCode)
        Catch ex As Exception

            ' Rethrowing as New Exception(ex.Message) keeps only the text. Callers can only catch
            ' Exception, and the original exception type, inner exception and stack trace are not
            ' carried on. Every Try block in this class ends the same way.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Takes Slno before Smodule, the reverse of InsertTransblklog and deletetransblcklog. Both are
    ''' Strings, so swapped positional arguments still compile and must be checked by eye.
    ''' </summary>
    Public Function GetLockCount(ByVal Slno As String, ByVal Smodule As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetLockCount(Slno, Smodule)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetCheckforSplit() As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetCheckforSplit()
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Insdate is forwarded as supplied. No current time is filled in here, so the caller decides
    ''' the date stored with the entry.
    ''' </summary>
    Public Function InsertTransblklog(ByVal Smodule As String, ByVal Slno As String, ByVal UserId As String, ByVal Insdate As Date) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.InsertTransblklog(Smodule, Slno, UserId, Insdate)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Uses the same Smodule-then-Slno order as InsertTransblklog. The Boolean comes straight from
    ''' the DAL; an exception thrown there surfaces as an exception, not as False.
    ''' </summary>
    Public Function deletetransblcklog(ByVal Smodule As String, ByVal Slno As String) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.deletetransblcklog(Smodule, Slno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' With only two arguments, as in GetBillDetails(module, slno), hosMulti and MHCode both reach
    ''' the DAL as empty strings.
    ''' </summary>
    Public Function GetBillDetails(ByVal Smodule As String, ByVal Slno As String, Optional hosMulti As String = "", Optional MHCode As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetBillDetails(Smodule, Slno, hosMulti, MHCode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataSet, which may hold several tables, so the caller has to pick the table it
    ''' needs. Both code arguments are required.
    ''' </summary>
    Public Function ExcludeIcd(ByVal icdCode As String, ByVal sccode As String) As DataSet
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.ExcludeIcd(icdCode, sccode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' tpain is optional and becomes an empty string when omitted. InsSlno is always required.
    ''' </summary>
    Public Function GetPolicyDetails(ByVal InsSlno As String, Optional ByVal tpain As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetPolicyDetails(InsSlno, tpain)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' GetClaimOPC, GetClaimIPC and GetClaimPBL share the same single-key signature. Switching
    ''' between them changes only which DAL query runs.
    ''' </summary>
    Public Function GetClaimOPC(ByVal strSlno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetClaimOPC(strSlno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetClaimIPC(ByVal strSlno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetClaimIPC(strSlno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Needs two keys, strIpno first and strSlno second. Both are Strings, so the compiler will not
    ''' catch them being swapped.
    ''' </summary>
    Public Function GetApprIPC(ByVal strIpno As String, ByVal strSlno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetApprIPC(strIpno, strSlno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetClaimPBL(ByVal strSlno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetClaimPBL(strSlno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Takes only diaSlno, whereas GetGiagnosisnonIPC below also needs a module and slno and makes
    ''' diaSlno optional.
    ''' </summary>
    Public Function GetGiagnosisIPC(ByVal diaSlno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetGiagnosisIPC(diaSlno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' diaSlno may be left out, and then the DAL receives an empty string. strModule and strSlno
    ''' are always required.
    ''' </summary>
    Public Function GetGiagnosisnonIPC(ByVal strModule As String, ByVal strSlno As String, Optional ByVal diaSlno As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetGiagnosisnonIPC(strModule, strSlno, diaSlno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function Getdischargeipc(ByVal diaSlno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Getdischargeipc(diaSlno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' paramid is passed as a String even if the stored identifiers look numeric. Any formatting
    ''' has to be done by the caller.
    ''' </summary>
    Public Function GetParmval(ByVal paramid As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetParmval(paramid)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The parameters carry no ByVal keyword, but VB passes by value by default, so these behave
    ''' like the other String arguments here.
    ''' </summary>
    Public Function GetEclaimSettings(type As String, mhcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetEclaimSettings(type, mhcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The whole list goes to the DAL in one call. This layer neither checks the list for Nothing
    ''' or emptiness nor splits it up, so that handling is the DAL's.
    ''' </summary>
    Public Function UpdateEclaimSettings(_ListeClaimSettings As List(Of EclaimSettingsDto)) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.UpdateEclaimSettings(_ListeClaimSettings)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Saves a single paramid/paramvalue pair for one mhcode. UpdateEclaimSettings is the
    ''' list-based counterpart.
    ''' </summary>
    Public Function SaveEclaimSettings(ByVal paramid As String, ByVal paramvalue As String, ByVal mhcode As String) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.SaveEclaimSettings(paramid, paramvalue, mhcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Unlike GetGiagnosisnonIPC, which has the same three leading names, diaSlno is required here.
    ''' </summary>
    Public Function Getopnkey(ByVal strModule As String, ByVal strSlno As String, ByVal diaSlno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Getopnkey(strModule, strSlno, diaSlno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetInsuranceforTPA(ByVal tpacode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetInsuranceforTPA(tpacode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' hospmulti comes first and Hocode second, and neither is optional. hospmulti has no ByVal
    ''' keyword but is still passed by value.
    ''' </summary>
    Public Function GetSubrefno(hospmulti As String, ByVal Hocode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetSubrefno(hospmulti, Hocode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function Getdiagnos(ByVal ICcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Getdiagnos(ICcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' No Try block, so DAL exceptions reach the caller unwrapped, as in the first group of
    ''' lookups.
    ''' </summary>
    Public Function Getnetworkforgrid(ByVal InsComp As String) As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.Getnetworkforgrid(InsComp)
    End Function
    ''' <summary>
    ''' Paramtype and Paramval are both forwarded as Strings. Which column or code kind Paramtype
    ''' picks is decided in the DAL.
    ''' </summary>
    Public Function GetICDValue(ByVal Paramtype As String, ByVal Paramval As String) As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.GetICDValue(Paramtype, Paramval)
    End Function
    ''' <summary>
    ''' Takes a text range (txtsubf, txtsubt) and a Date range (fsubdte, tsubdte). Any parsing of
    ''' typed dates happens in the caller. strcond reaches the DAL as an empty string when omitted.
    ''' </summary>
    Public Function Getsubsearch(ByVal txtsubf As String, ByVal txtsubt As String, ByVal fsubdte As Date, ByVal tsubdte As Date, Optional ByVal strcond As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Getsubsearch(txtsubf, txtsubt, fsubdte, tsubdte, strcond)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Has the same parameter list as Getsubsearch, so the two can be swapped by name alone. Only
    ''' the DAL method called differs.
    ''' </summary>
    Public Function GetCeedsubsearch(ByVal txtsubf As String, ByVal txtsubt As String, ByVal fsubdte As Date, ByVal tsubdte As Date, Optional ByVal strcond As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetCeedsubsearch(txtsubf, txtsubt, fsubdte, tsubdte, strcond)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns a String. If the DAL yields Nothing, the caller receives Nothing.
    ''' </summary>
    Public Function GetTpaname(Tpcode As String) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetTpaname(Tpcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetInsuranceDesc(inCode As String) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetInsuranceDesc(inCode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This method is paired with GetdgCeedSearch, GetIncode with GetIncodeCeed, and Getpolicycode
    ''' with GetpolicycodeCeed. Each pair takes the same subNo and differs only in the DAL query.
    ''' </summary>
    Public Function Getdgsubsearch(ByVal subNo As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Getdgsubsearch(subNo)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetdgCeedSearch(ByVal subNo As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetdgCeedSearch(subNo)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetIncode(ByVal subNo As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetIncode(subNo)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetIncodeCeed(ByVal subNo As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetIncodeCeed(subNo)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function Getpolicycode(ByVal subNo As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            ' The DAL member is spelled GetPolicycode. VB identifiers are case-insensitive, so the
            ' different casing still binds to that member.
            Return _EClaimDAL.GetPolicycode(subNo)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetpolicycodeCeed(ByVal subNo As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetPolicycodeCeed(subNo)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' To set Activity while leaving CptCode and PdCode at their empty-string defaults, use a named
    ''' argument such as Activity:=value. A positional call must fill the earlier optionals first.
    ''' The result is a DataSet.
    ''' </summary>
    Public Function GetInvoiceDetails(ByVal BillType As String, ByVal sBillno As String, Optional CptCode As String = "", Optional ByVal PdCode As String = "", Optional ByVal Activity As String = "") As DataSet
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetInvoiceDetails(BillType, sBillno, CptCode, PdCode, Activity)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The DTO object is passed on as is. Changes the DAL makes to its members are visible to the
    ''' caller afterwards, because a class instance is shared by reference.
    ''' </summary>
    Public Function SaveEclaimDetails(_EClaimSaveDto As EClaimSaveDto) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.SaveEclaimDetails(_EClaimSaveDto)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' DataTable is a reference type, so if the DAL edits rows in dt, the caller's table shows
    ''' those edits after the call returns.
    ''' </summary>
    Public Function UpadateDiagnosisDetails(_EClaimSaveDto As EClaimSaveDto, dt As DataTable) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.UpadateDiagnosisDetails(_EClaimSaveDto, dt)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Takes the same EClaimbtngenerateDto type as SaveCeedlog and also returns a String. The
    ''' caller can hand the same object to both.
    ''' </summary>
    Public Function Btngeneratefn(_EClaimbtngenerateDto As EClaimbtngenerateDto) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Btngeneratefn(_EClaimbtngenerateDto)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function SaveCeedlog(_EClaimbtngenerateDto As EClaimbtngenerateDto) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.SaveCeedlog(_EClaimbtngenerateDto)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Has no parameters. The String result is returned as the DAL gives it, with no trimming or
    ''' defaulting here.
    ''' </summary>
    Public Function GetMultihosp() As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetMultihosp()
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetCalimformno(ByVal InsCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetCalimformno(InsCode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Looks up by sSubno alone. savefilename below takes the file name first and sSubno second.
    ''' </summary>
    Public Function Getfilename(ByVal sSubno As String) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Getfilename(sSubno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Argument order is file name, then sSubno. Both are Strings, so swapping them compiles but
    ''' passes the values to the wrong parameters.
    ''' </summary>
    Public Function savefilename(ByVal sfilename As String, ByVal sSubno As String) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.savefilename(sfilename, sSubno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' sModule and sSlno come before sRemarks. The remark text is forwarded without trimming or
    ''' length checks here.
    ''' </summary>
    Public Function updateremarks(ByVal sModule As String, ByVal sSlno As String, ByVal sRemarks As String) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.updateremarks(sModule, sSlno, sRemarks)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetConcode(Hosval As String, Optional MHcode As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            ' The DAL member is spelled Getconcode. Case-insensitive binding makes this the same
            ' member despite the capital C in this method's name.
            Return _EClaimDAL.Getconcode(Hosval, MHcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' strchktop is a Boolean despite its prefix, so pass True or False, not text. tpain is the
    ''' only optional parameter and defaults to an empty string.
    ''' </summary>
    Public Function GetIPDATA(strchktop As Boolean, strModuleslno As String, Hosmulti As String, MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetIPDATA(strchktop, strModuleslno, Hosmulti, MHcode, tpain)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same signature as GetIPDATA, so a caller can pick either by a module flag and pass identical
    ''' arguments.
    ''' </summary>
    Public Function GetOPDATA(strchktop As Boolean, strModuleslno As String, Hosmulti As String, MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetOPDATA(strchktop, strModuleslno, Hosmulti, MHcode, tpain)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Fdate and Tdte are Date values passed straight through. This layer does not check that Fdate
    ''' is not after Tdte.
    ''' </summary>
    Public Function GetOpCommDet(ByVal Fdate As Date, ByVal Tdte As Date, ByVal Chktop As Boolean, ByVal MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetOpCommDet(Fdate, Tdte, Chktop, MHcode, tpain)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetIPDATA and GetOPDATA, this has no leading Boolean. strModuleslno comes first.
    ''' </summary>
    Public Function GetBILDATA(strModuleslno As String, Hosmulti As String, MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetBILDATA(strModuleslno, Hosmulti, MHcode, tpain)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetOPRDATA(strModuleslno As String, Hosmulti As String, MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetOPRDATA(strModuleslno, Hosmulti, MHcode, tpain)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' splitval sits between strModuleslno and Hosmulti. The DAL member is spelled GetPBLData and
    ''' binds by case-insensitive matching.
    ''' </summary>
    Public Function GetPBLDATA(strchktop As Boolean, strModuleslno As String, splitval As String, Hosmulti As String, MHcode As String, Optional ByVal tpain As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetPBLData(strchktop, strModuleslno, splitval, Hosmulti, MHcode, tpain)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' All three arguments are required here, including Hosmulti and MHcode, which are optional in
    ''' several other methods.
    ''' </summary>
    Public Function Getipdetails(ByVal slno As String, Hosmulti As String, MHcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Getipdetails(slno, Hosmulti, MHcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetOPdetails(ByVal slno As String, Hosmulti As String, MHcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetOPdetails(slno, Hosmulti, MHcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetOPRdetails(ByVal slno As String, Hosmulti As String, MHcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetOPRdetails(slno, Hosmulti, MHcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' splitval is the second argument, matching GetPBLDATA's placement of it after the record key.
    ''' </summary>
    Public Function GetPBLdetails(ByVal slno As String, splitval As String, Hosmulti As String, MHcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetPBLdetails(slno, splitval, Hosmulti, MHcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetBILMASTdetails(ByVal slno As String, Hosmulti As String, MHcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetBILMASTdetails(slno, Hosmulti, MHcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function Getipicdcode(ByVal ipno As String, ByVal hosmulti As String, ByVal MHcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            ' Binds to the DAL member GetipIcdCode, whose casing differs from this method's name.
            ' The arguments pass in the order ipno, hosmulti, MHcode.
            Return _EClaimDAL.GetipIcdCode(ipno, hosmulti, MHcode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' All four are required. itemcode comes between InvSlno and hosmulti.
    ''' </summary>
    Public Function getprocresult(ByVal InvSlno As String, itemcode As String, hosmulti As String, MHcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.getprocresult(InvSlno, itemcode, hosmulti, MHcode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' docode is required. Hospmulti and MHCode are optional and become empty strings when left
    ''' out.
    ''' </summary>
    Public Function GetOPIcdCode(ByVal vscSlno As String, ByVal docode As String, Optional ByVal Hospmulti As String = "", Optional ByVal MHCode As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetOPIcdCode(vscSlno, docode, Hospmulti, MHCode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' vscSlno comes first, then smodule, the reverse of the module-first order used in
    ''' GetGiagnosisnonIPC.
    ''' </summary>
    Public Function GetpatientComplaints(ByVal vscSlno As String, ByVal smodule As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetpatientComplaints(vscSlno, smodule)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function getconvertdata(ByVal Lsubpdcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.getconvertdata(Lsubpdcode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function geticdcount(ByVal icd As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.geticdcount(icd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function getprocedurecount(ByVal itemCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.getprocedurecount(itemCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetOPbilldiagnosisICD(ByVal ModSlno As String, ByVal smodule As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetOPbilldiagnosisICD(ModSlno, smodule)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only vscSlno is required. With one argument, both hosMulti and MHcode reach the DAL as empty
    ''' strings.
    ''' </summary>
    Public Function getnurseassessment(ByVal vscSlno As String, Optional ByVal hosMulti As String = "", Optional ByVal MHcode As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.getnurseassessment(vscSlno, hosMulti, MHcode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function getoppatientcosult(ByVal vscSlno As String, Optional ByVal hosMulti As String = "", Optional ByVal MHcode As String = "") As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.getoppatientcosult(vscSlno, hosMulti, MHcode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Function getprocedurecode(ByVal itemCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.getprocedurecode(itemCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' chkpharm is a Boolean flag passed first. hosMulti and MHcode are both required here.
    ''' </summary>
    Public Function GethospSenderID(ByVal chkpharm As Boolean, ByVal hosMulti As String, ByVal MHcode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GethospSenderID(chkpharm, hosMulti, MHcode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetTPReceiverID(ByVal TPCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetTPReceiverID(TPCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetIncpayerID(ByVal InCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetIncpayerID(InCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The same EClaimGetinvoiceDto instance can be passed to each of the five invoice methods that
    ''' take it. Nothing here copies or resets it between calls.
    ''' </summary>
    Public Function GetInvoiceIPdetails(_EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetInvoiceIPdetails(_EClaimGetinvoiceDto)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Binds to the DAL member GetInvoiceOPBilldetails; the differing capital B is ignored by VB.
    ''' </summary>
    Public Function GetInvoiceOPbilldetails(_EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetInvoiceOPBilldetails(_EClaimGetinvoiceDto)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetInvoiceBILdetails(_EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetInvoiceBILdetails(_EClaimGetinvoiceDto)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetInvoiceOPRdetails(_EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetInvoiceOPRdetails(_EClaimGetinvoiceDto)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetInvoicePBLdetails(_EClaimGetinvoiceDto As EClaimGetinvoiceDto) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetInvoicePBLdetails(_EClaimGetinvoiceDto)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetIPrefundmastdetails(ByVal slno As String, hospmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetIPrefundmastdetails(slno, hospmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Smodule is the second argument, between slno and hospmulti, unlike the refund lookups around
    ''' it, which take no module.
    ''' </summary>
    Public Function GetconversionDetails(ByVal slno As String, Smodule As String, hospmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetconversionDetails(slno, Smodule, hospmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetOPrefundmastdetails(ByVal slno As String, hospmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetOPrefundmastdetails(slno, hospmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetReceiptrefundmastdetails(ByVal slno As String, hosmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetReceiptrefundmastdetails(slno, hosmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetBILrefundmastdetials(ByVal slno As String, hosmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetBILrefundmastdetials(slno, hosmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetPBLrefunddetials(ByVal slno As String, hosmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetPBLrefunddetials(slno, hosmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetOPRInvoiceDetails(ByVal slno As String, hosmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetOPRInvoiceDetails(slno, hosmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetBILInvoiceDetails(ByVal slno As String, hosmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetBILInvoiceDetails(slno, hosmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' splitval is explicitly ByVal and second, as in GetPBLdetails.
    ''' </summary>
    Public Function GetPBLInvoiceDetails(ByVal slno As String, ByVal splitval As String, hosmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetPBLInvoiceDetails(slno, splitval, hosmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' All four arguments are plain Strings, so an out-of-order positional call still compiles.
    ''' Keep the order sUniqId, sSubno, sPrevValues, usid.
    ''' </summary>
    Public Function UpdateuniqueId(ByVal sUniqId As String, ByVal sSubno As String, ByVal sPrevValues As String, ByVal usid As String) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.UpdateuniqueId(sUniqId, sSubno, sPrevValues, usid)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' strCond is forwarded as given. Building that text is left to the caller.
    ''' </summary>
    Public Function GetPaymentdetails(strCond As String, customer As String, hosmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetPaymentdetails(strCond, customer, hosmulti, MHCode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns a String, not a table. The DAL member is spelled GetCuReceiptMast and binds
    ''' regardless of case.
    ''' </summary>
    Public Function GetCuReceiptmast(rcno As String, hosmulti As String, MHCode As String) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetCuReceiptMast(rcno, hosmulti, MHCode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Overloaded with the version below, and the compiler chooses by argument types. (String,
    ''' String, String, Date, Date) calls this one and (String, String, Date, String, String) calls
    ''' the other. Putting a Date in the third position switches overloads.
    ''' </summary>
    Public Function Getwriteoffdetails(billtype As String, hosmulti As String, MHCode As String, ByVal fdte As Date, ByVal tdte As Date) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Getwriteoffdetails(billtype, hosmulti, MHCode, fdte, tdte)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Nine parameters with Booleans at positions 3, 4 and 9 and Dates at 7 and 8. Named arguments
    ''' such as chkexneg:=True help avoid misplacing the flags.
    ''' </summary>
    Public Function GetPaymentAmt(ByVal billtype As String, strcustcode As String, ByVal chkrej As Boolean, ByVal chkstatus As Boolean, hosmulti As String, MHCode As String, ByVal fdte As Date, ByVal tdte As Date, chkexneg As Boolean) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetPaymentAmt(billtype, strcustcode, chkrej, chkstatus, hosmulti, MHCode, fdte, tdte, chkexneg)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The second overload: pdate is a single Date in the third position, and hosmulti and MHCode
    ''' come last.
    ''' </summary>
    Public Function Getwriteoffdetails(Modules As String, billcustcode As String, pdate As Date, hosmulti As String, MHCode As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.Getwriteoffdetails(Modules, billcustcode, pdate, hosmulti, MHCode)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Schkval (Boolean) is fifth and PayDate1 (Date) is last. The five String parameters around
    ''' them must follow the declared order.
    ''' </summary>
    Public Function LoadClaims(ByVal strferenceno As String, cusCode As String, Modules As String, remno As String, ByVal Schkval As Boolean, hosmulti As String, mhcode As String, PayDate1 As Date) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.LoadClaims(strferenceno, cusCode, Modules, remno, Schkval, hosmulti, mhcode, PayDate1)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' SchkRejval is the only non-String and comes last. The three keys are sRemNo, sRefNo and
    ''' sBillNo, in that order.
    ''' </summary>
    Public Function LoadDetails(ByVal sRemNo As String, ByVal sRefNo As String, ByVal sBillNo As String, ByVal SchkRejval As Boolean) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.LoadDetails(sRemNo, sRefNo, sBillNo, SchkRejval)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetprocColl() As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetprocColl()
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetRecpcollectionmastdetl(ByVal batchno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetRecpcollectionmastdetl(batchno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Even where names match LoadClaims, the order differs. Here it is Modules, cuscode, PayDate1,
    ''' remno, strferenceno, followed by the two Booleans chkrej and chkexneg.
    ''' </summary>
    Public Function GetDenialdetl(Modules As String, cuscode As String, ByVal PayDate1 As Date, remno As String, ByVal strferenceno As String, ByVal chkrej As Boolean, ByVal chkexneg As Boolean) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetDenialdetl(Modules, cuscode, PayDate1, remno, strferenceno, chkrej, chkexneg)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetCollDay() As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetCollDay()
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns an amount as a String. Any numeric conversion, and handling of values that will not
    ''' convert, is up to the caller.
    ''' </summary>
    Public Function GetRcnAmt(ByVal rccslno As String, ByVal BatchNo As String) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetRcnAmt(rccslno, BatchNo)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetRcnBalAmt(ByVal rccslno As String, Optional ByVal BatchNo As String = "") As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetRcnBalAmt(rccslno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Takes only BatchNo and returns a String, with no optional parameters.
    ''' </summary>
    Public Function GetRcnSl(ByVal BatchNo As String) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetRcnSl(BatchNo)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetProDetails(Modules As String, ByVal strferenceno As String, Billno As String, rmno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetProDetails(Modules, strferenceno, Billno, rmno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetRpnSl(ByVal rccslno As String) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetRpnSl(rccslno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' strpaydate is a String here, while PayDate1 is a Date in LoadClaims and GetDenialdetl.
    ''' Callers must format the date themselves before calling.
    ''' </summary>
    Public Function GetActualsettleamt(ByVal strpaydate As String, BillNo As String, rmno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetActualsettleamt(strpaydate, BillNo, rmno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a String from the DAL rather than a Boolean. chkexneg is passed alongside the DTO.
    ''' </summary>
    Public Function SavePayment(RecpcollectionDto As RecpcollectionDto, chkexneg As Boolean) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.SavePayment(RecpcollectionDto, chkexneg)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same RecpcollectionDto type as SavePayment but has no chkexneg flag.
    ''' </summary>
    Public Function SaveWriteoff(RecpcollectionDto As RecpcollectionDto) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.SaveWriteoff(RecpcollectionDto)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns an Integer. topup is a String here, but it is a Boolean in GetEclaimSubDate and
    ''' GetRefundData, so callers must convert between the two forms.
    ''' </summary>
    Public Function SaveAttachment(ByVal filename As String, ByVal bilno As String, ByVal topup As String, ByVal biltype As String) As Integer
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.SaveAttachment(filename, bilno, topup, biltype)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetAttachment(ByVal bilno As String, ByVal topup As String, ByVal biltype As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetAttachment(bilno, topup, biltype)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' _dto is declared ByRef, so the caller's variable itself is passed into this method. The body
    ''' only forwards it with Romcode, IpNo and encounter.
    ''' </summary>
    Public Function SaveDrgcode(ByRef _dto As EclaimResubmissionDto, Romcode As String, ByVal IpNo As String, ByVal encounter As String) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.SaveDrgcode(_dto, Romcode, IpNo, encounter)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' topup is a Boolean here, unlike the String topup of SaveAttachment and GetAttachment.
    ''' </summary>
    Public Function GetEclaimSubDate(bilno As String, topup As Boolean, biltype As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetEclaimSubDate(bilno, topup, biltype)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns a Double. submdate is a DateTime, which is the same type as Date in VB, so a value
    ''' from GetEclaimSubDate's table can be passed once converted from the row.
    ''' </summary>
    Public Function GetRefundData(bilno As String, billslno As String, topup As Boolean, biltype As String, remno As String, submdate As DateTime) As Double
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetRefundData(bilno, billslno, topup, biltype, remno, submdate)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function PreviousVisit(ptno As String, vscslno As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.PreviousVisit(ptno, vscslno)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Both pressure readings are passed as Strings. This layer does no range or numeric check.
    ''' </summary>
    Public Function SaveVitals(ptno As String, vscslno As String, bps As String, bpd As String) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.SaveVitals(ptno, vscslno, bps, bpd)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns a single String for billId. GetPatientDetails below takes the same key and returns a
    ''' table.
    ''' </summary>
    Public Function GetDoctorname(ByVal billId As String) As String
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetDoctorname(billId)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function GetPatientDetails(ByVal billId As String) As DataTable
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.GetPatientDetails(billId)
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns a Boolean and has no Try block, so DAL exceptions pass through unwrapped. hosmulti
    ''' defaults to an empty string.
    ''' </summary>
    Public Function GetVitals(vscSlno As String, doCode As String, Optional ByVal hosmulti As String = "") As Boolean
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.GetVitals(vscSlno, doCode, hosmulti)
    End Function
    ''' <summary>
    ''' No Try block. modules follows slno, and hosmulti is optional.
    ''' </summary>
    Public Function GetLabResult(slno As String, modules As String, Optional ByVal hosmulti As String = "") As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.GetLabResult(slno, modules, hosmulti)
    End Function
    Public Function GetVitalDetails(vscSlno As String, doCode As String, Optional ByVal hosmulti As String = "") As DataTable
        Dim _EClaimDAL As New EClaimDAL
        Return _EClaimDAL.GetVitalDetails(vscSlno, doCode, hosmulti)
    End Function
    ''' <summary>
    ''' All five arguments are required Strings. Keep the order remno, billno, fname1, usCode,
    ''' MhCode, because a swap still compiles.
    ''' </summary>
    Public Function deleteAttachment(remno As String, billno As String, fname1 As String, usCode As String, MhCode As String) As Boolean
        Try
            Dim _EClaimDAL As New EClaimDAL
            Return _EClaimDAL.deleteAttachment(remno, billno, fname1, usCode, MhCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
