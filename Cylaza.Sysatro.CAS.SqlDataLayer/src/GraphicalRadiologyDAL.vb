' Reads radiology lookup data from an OLE DB database into DataTables: the active radiology types,
' the exams placed on a type's image, the organ menu for one exam, and the procedures with their
' scheme rates. The codes chain from one method to the next. PRC_CODE from the type list filters
' coordinates and the menu, pe_code from coordinates filters the menu, and po_code from the menu
' selects procedures. Each method opens and disposes its own connection, so no state passes
' between calls. On any exception a method logs the error with the current request URL and returns
' Nothing instead of a table.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Web
Imports System.Data
Imports System.IO
Imports System.Reflection
Imports System.IO.File
Imports Cylaza.Sysatro.CAS.CoreLib


Partial Public Class GraphicalRadiologyDAL

    Private sClinicalUser As String = ""

#Region "Radiology"

    ''' <summary>
    ''' Returns PRC_CODE, description and image name of every active type, sorted by description, or
    ''' only the rows whose PRC_CODE equals _rType when one is given.
    ''' </summary>
    Public Function GetRadiologyType(Optional ByVal _rType As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim dt As DataTable
        Dim oleDbConnection As New OleDb.OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim strSQL As String = ""
        dt = New DataTable

        Try
            oleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            strSQL = "Select PRC_CODE,PRC_DESC,PRC_IMAGENAME from proRadiologyType where PRC_STATUS='Y' "

            ' VB string comparison treats Nothing as equal to "", so a null _rType also returns
            ' every active type.
            If _rType <> "" Then
                ' OLE DB binds "?" placeholders by position, not by name, so each parameter must
                ' be added in the same order its placeholder appears in the text.
                strSQL = strSQL & " and PRC_CODE=? "
                oleDbCommand.Parameters.AddWithValue("?", _rType)
            End If
            strSQL = strSQL & " order by prc_desc"

            oleDbCommand.CommandText = strSQL

            Using dr As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using
            oleDbConnection.Close()

            Return dt

        Catch Ex As Exception
            ' The log text reads HttpContext.Current.Request, so this path expects to run inside a
            ' web request.
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Callers must tell Nothing (a failure) apart from an empty table (no matching rows).
            Return Nothing
        Finally
            ' Finally runs after both Return statements, so the command and connection are
            ' released on success and on failure.
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the exams positioned on one radiology type's image, with each exam's side flag,
    ''' coordinate string and image name, ordered by exam description.
    ''' </summary>
    Public Function GetRadiologyCoords(ByVal StrMenutype As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim dt As DataTable
        Dim oleDbConnection As New OleDb.OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim strSQL As String = ""
        dt = New DataTable

        Try
            oleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            ' DISTINCT collapses repeats produced when one exam has several organ/procedure rows
            ' in proExamOrganProcDetl.
            strSQL = " SELECT DISTINCT  proExamOrganProcDetl.pe_code, pec_desc, pec_LeftRight,pec_coordinate,PE_IMAGENAME "
            strSQL = strSQL & "    FROM proExamOrganProcDetl, proexammast, proexammastImgPos "
            strSQL = strSQL & "   WHERE     proExamOrganProcDetl.pe_code = proexammast.pe_code "
            strSQL = strSQL & "         AND proexammast.pe_code = proexammastImgPos.pe_code "
            strSQL = strSQL & "         AND pec_status = 'Y' "

            strSQL = strSQL & "         AND proexammastImgPos.PRC_CODE = ? "
            ' A null StrMenutype is replaced by an empty string so the parameter always carries a
            ' value.
            oleDbCommand.Parameters.AddWithValue("?", If(StrMenutype, ""))

            strSQL = strSQL & "ORDER BY pec_desc "

            oleDbCommand.CommandText = strSQL


            Using dr As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using
            oleDbConnection.Close()

            Return dt

        Catch Ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds one of four queries from Fav and StrLeftRight. All four return the same columns for
    ''' organs of one exam and type that have a procedure code. For example, Fav=False with
    ''' StrLeftRight="R" adds a side filter and binds three values (pe, prc, "R"). Fav=True with ""
    ''' joins DRproorgans on docode and also binds three (pe, prc, docode).
    ''' </summary>
    Public Function GetRadiologyMenu(ByVal _sPeCode As String, ByVal StrMenutype As String, ByVal StrLeftRight As String, ByVal Fav As Boolean, docode As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim dt As DataTable
        Dim oleDbConnection As New OleDb.OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim strSQL As String = ""
        dt = New DataTable

        Try
            oleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            If Fav = False Then
                ' "" or "O" means no side filter. A null StrLeftRight compares equal to "" in VB,
                ' so it lands here too.
                If StrLeftRight = "" Or StrLeftRight = "O" Then
                    strSQL = " select proExamOrganProcDetl.po_code,poc_desc,pd_code,DEP_PDCODE,DEP_DURATION,pec_desc,proexammast.pe_code,PRC_DESC,nvl(PEC_Allowduplicate,'N') PEC_Allowduplicate "
                    strSQL &= " From proExamOrganProcDetl, proorgansmast,proexammast,PRORADIOLOGYTYPE  "
                    strSQL &= "Where proExamOrganProcDetl.po_code = proorgansmast.po_code and poc_status='Y' and  proExamOrganProcDetl.pe_code = proexammast.pe_code and  proExamOrganProcDetl.PRC_CODE = PRORADIOLOGYTYPE.PRC_CODE "
                    ' decode maps a pON_Order of 0 to 999, so unordered organs sort last. Orders
                    ' 2, 0, 1 sort as 1, 2, 999, and ties fall back to poc_desc.
                    strSQL = strSQL & "and proExamOrganProcDetl.pe_code=? and proExamOrganProcDetl.PRC_CODE=? and pd_code is not null order by decode(pON_Order,0,999,pON_Order), poc_desc "
                    oleDbCommand.Parameters.AddWithValue("?", If(_sPeCode, ""))
                    oleDbCommand.Parameters.AddWithValue("?", If(StrMenutype, ""))
                Else
                    strSQL = " select proExamOrganProcDetl.po_code,poc_desc,pd_code,DEP_PDCODE,DEP_DURATION,pec_desc,proexammast.pe_code,PRC_DESC,nvl(PEC_Allowduplicate,'N') PEC_Allowduplicate "
                    strSQL &= " From proExamOrganProcDetl, proorgansmast,proexammast,PRORADIOLOGYTYPE  "
                    strSQL &= "Where proExamOrganProcDetl.po_code = proorgansmast.po_code and poc_status='Y' and  proExamOrganProcDetl.pe_code = proexammast.pe_code and  proExamOrganProcDetl.PRC_CODE = PRORADIOLOGYTYPE.PRC_CODE "
                    strSQL = strSQL & "and proExamOrganProcDetl.pe_code=? and proExamOrganProcDetl.PRC_CODE=? and pd_code is not null and proExamOrganProcDetl.ppc_LeftRight=? order by decode(pON_Order,0,999,pON_Order),poc_desc "
                    oleDbCommand.Parameters.AddWithValue("?", If(_sPeCode, ""))
                    oleDbCommand.Parameters.AddWithValue("?", If(StrMenutype, ""))
                    ' Only reached with a non-empty StrLeftRight, so no null guard is needed here.
                    ' This is the third placeholder, after pe_code and PRC_CODE.
                    oleDbCommand.Parameters.AddWithValue("?", StrLeftRight)
                End If
            Else

                ' Favourite mode keeps only organs that have a DRproorgans row for docode.
                If StrLeftRight = "" Or StrLeftRight = "O" Then
                    strSQL = " select proExamOrganProcDetl.po_code,poc_desc,pd_code,DEP_PDCODE,DEP_DURATION,pec_desc,proexammast.pe_code,PRC_DESC,nvl(PEC_Allowduplicate,'N') PEC_Allowduplicate "
                    strSQL &= " From proExamOrganProcDetl, proorgansmast,proexammast,PRORADIOLOGYTYPE,DRproorgans  "
                    strSQL &= "Where proExamOrganProcDetl.po_code = proorgansmast.po_code and poc_status='Y' and  proExamOrganProcDetl.pe_code = proexammast.pe_code and  proExamOrganProcDetl.PRC_CODE = PRORADIOLOGYTYPE.PRC_CODE "
                    strSQL = strSQL & "and proExamOrganProcDetl.pe_code=? and proExamOrganProcDetl.PRC_CODE=? and pd_code is not null and DRproorgans.po_code=proorgansmast.po_code and do_code=? order by decode(pON_Order,0,999,pON_Order),poc_desc "
                    oleDbCommand.Parameters.AddWithValue("?", If(_sPeCode, ""))
                    oleDbCommand.Parameters.AddWithValue("?", If(StrMenutype, ""))
                    ' Binding order must follow the text: pe_code, PRC_CODE, then do_code.
                    oleDbCommand.Parameters.AddWithValue("?", If(docode, ""))

                Else
                    strSQL = " select proExamOrganProcDetl.po_code,poc_desc,pd_code,DEP_PDCODE,DEP_DURATION,pec_desc,proexammast.pe_code,PRC_DESC,nvl(PEC_Allowduplicate,'N') PEC_Allowduplicate "
                    strSQL &= " From proExamOrganProcDetl, proorgansmast,proexammast,PRORADIOLOGYTYPE,DRproorgans  "
                    strSQL &= "Where proExamOrganProcDetl.po_code = proorgansmast.po_code and poc_status='Y' and  proExamOrganProcDetl.pe_code = proexammast.pe_code and  proExamOrganProcDetl.PRC_CODE = PRORADIOLOGYTYPE.PRC_CODE "
                    strSQL = strSQL & "and proExamOrganProcDetl.pe_code=? and proExamOrganProcDetl.PRC_CODE=? and pd_code is not null and DRproorgans.po_code=proorgansmast.po_code and do_code=? and proExamOrganProcDetl.ppc_LeftRight=? order by decode(pON_Order,0,999,pON_Order),poc_desc "
                    oleDbCommand.Parameters.AddWithValue("?", If(_sPeCode, ""))
                    oleDbCommand.Parameters.AddWithValue("?", If(StrMenutype, ""))
                    oleDbCommand.Parameters.AddWithValue("?", If(docode, ""))
                    ' Fourth placeholder. The side filter comes after do_code in the text, so it
                    ' is added last.
                    oleDbCommand.Parameters.AddWithValue("?", StrLeftRight)
                End If

            End If


            oleDbCommand.CommandText = strSQL
            Using dr As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using
            oleDbConnection.Close()

            Return dt

        Catch Ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedures for one type, exam and organ, with base or scheme rates, a favourite
    ''' flag for DoCode, view count, side label and scheme flag.
    ''' </summary>
    Public Function GetRadiologyProcedures(ByVal prc_code As String, ByVal pe_code As String, ByVal po_code As String, ByVal schemeCode As String, Optional Insured As Boolean = False, Optional ByVal InsSlNo As String = "", Optional DoCode As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim dt As DataTable
        Dim oleDbConnection As New OleDb.OleDbConnection
        Dim oleDbCommand As New OleDb.OleDbCommand
        Dim strSQL As String = ""
        dt = New DataTable

        Try
            oleDbConnection.ConnectionString = ObjAppSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            ' PDN_RATE keeps the procedure's own rate when no scheme row matches. Otherwise it
            ' becomes the scheme rate less its discount percent: 1000 with 10 gives 1000 -
            ' 10*1000/100 = 900. Rate uses the same formula with nulls read as 0, so it is 0 when
            ' no scheme row matches.
            strSQL = " select proExamOrganProcDetl.pd_code,pdc_desc, decode(SCHEMEOP.sc_CODE,null, PDN_RATE ,SCHEMEOP.SCN_OPRATE -((( SCHEMEOP.SCN_DISCOUNTPER )*nvl(SCHEMEOP.SCN_OPRATE,0))/100)) PDN_RATE,ou_code OuCode,cpt_code,nvl(SCN_OPRATE,0)-((nvl(SCN_OPRATE,0)*nvl(SCN_DISCOUNTPER,0))/100) as Rate, "
            strSQL = strSQL & "  nvl(SC_APPROVALREQ,'N') SC_APPROVALREQ,"
            ' Favourite is 'Y' when DRproorgans links this organ to DoCode, else 'N'. This
            ' subquery holds the first "?", so DoCode is bound first.
            strSQL = strSQL & " nvl((select  DECODE (NVL (po_code, 'N'), 'N','N', 'Y')  from DRproorgans where  po_code=proorgansmast.po_code and do_code=?),'N') Favourite,"
            ' direction turns 'R' into Right and 'L' into Left, and any other value into an empty
            ' string.
            strSQL = strSQL & "  nvl(PON_TotalViews,0) PON_TotalViews,decode(proExamOrganProcDetl.PPC_LEFTRIGHT,'R','Right','L','Left','') direction,nvl(PEC_Allowduplicate,'N') PEC_Allowduplicate,"
            ' Insured is spliced into the text as one of two fixed literals. Scheme is 'N' without
            ' a scheme match, otherwise 'I' when Insured and 'Y' when not.
            strSQL = strSQL + "      decode(SCHEMEOP.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme "
            strSQL = strSQL + " From proExamOrganProcDetl,VW_Prodescription Prodescription,SCHEMEOP,proorgansmast where"
            strSQL = strSQL + "  proExamOrganProcDetl.pd_code = Prodescription.pd_code And "
            ' The (+) outer joins keep procedures that have no SCHEMEOP row for schemeCode, with
            ' the SCHEMEOP columns null. The scheme and hospital filters sit inside the join, so
            ' they do not drop those procedures.
            strSQL = strSQL + "  proorgansmast.po_code=proExamOrganProcDetl.po_code and  SCHEMEOP.PD_CODE(+)=Prodescription.Pd_Code and SCHEMEOP.SC_CODE(+)=?"    'Added to display Scheme Operation Rate
            strSQL = strSQL + " and prodescription.mh_code=? "
            strSQL = strSQL + " and prc_code=? and pe_code=?  "
            strSQL = strSQL + " and proExamOrganProcDetl.po_code=? and SCHEMEOP.SCC_MHCODE(+)=? "

            ' There are seven placeholders, bound in text order: DoCode, schemeCode, HoCode,
            ' prc_code, pe_code, po_code, HoCode.
            oleDbCommand.CommandText = strSQL
            oleDbCommand.Parameters.AddWithValue("?", If(DoCode, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(schemeCode, ""))
            ' The session's HoCode filters prodescription.mh_code here and SCHEMEOP.SCC_MHCODE in
            ' the last placeholder, so it is bound twice. A missing session value becomes an empty
            ' string.
            oleDbCommand.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
            oleDbCommand.Parameters.AddWithValue("?", If(prc_code, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(pe_code, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(po_code, ""))
            oleDbCommand.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))

            Using dr As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using
            oleDbConnection.Close()

            Return dt

        Catch Ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try

    End Function

#End Region

End Class
