' Reads cross-visit records for an inpatient number from PATCROSSVISIT, either as a full list or
' as a count filtered by doctor and close state. The two methods share no state. Each one opens
' its own OleDb connection from the AppSettings connection string and binds positional "?"
' parameters. On failure it logs through SaveTextToFile and returns a fallback value instead of
' throwing, then disposes the command and connection in Finally.
Option Explicit On


Imports System
Imports Cylaza.Sysatro.CAS.Core



Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Data.OleDb


Public Class CrossVisitDAL
    Dim _genFun As New ClassDbFunctions
    ''' <summary>
    ''' Lists every visit for the IP number, newest CV_SLNO first. Slno is a running number over
    ''' that same order, so with CV_SLNO values 12, 9 and 4 the rows get Slno 1, 2 and 3. Returns
    ''' Nothing on any error, so callers must check for it before use.
    ''' </summary>
    Public Function GetAllVisitByIpNo(ByVal IpNo As String) As DataTable


        Dim dtVisit As New DataTable
        Dim cAppSetting As New AppSettings
        Dim cmdVisit As New OleDbCommand
        Dim cBridge As New OleDbConnection
        Dim strSqlQry As String = ""
        Try

            cBridge.ConnectionString = cAppSetting.GetConnectionString
            cBridge.Open()
            cmdVisit.Connection = cBridge


            strSqlQry = "  SELECT  "
            strSqlQry = strSqlQry & "         ROW_NUMBER () OVER (ORDER BY CV_SLNO DESC) AS Slno,  "
            strSqlQry = strSqlQry & "        CV_SLNO AS REQNO  ,"

            strSqlQry = strSqlQry & "             PATCROSSVISIT.DO_CODE AS DOCODE , "
            strSqlQry = strSqlQry & "            (SELECT DOC_NAME "
            strSqlQry = strSqlQry & "            FROM DOCTOR "
            strSqlQry = strSqlQry & "             WHERE DOCTOR.DO_CODE = PATCROSSVISIT.DO_CODE)  AS DOCNAME ,"
            strSqlQry = strSqlQry & "              TO_CHAR(CV_DATE,'dd/MM/yyyy') AS VISITDATE , "
            strSqlQry = strSqlQry & "      CV_REASON AS REASON, "
            ' When CVC_CLOSE is 'Y', Status is reported as 'O'. A null CVC_CLOSE is treated as
            ' 'N', so that row falls through to CV_STATUS. UserName prefers USC_REALNAME and falls
            ' back to USC_NAME.
            strSqlQry = strSqlQry & "             CV_CODE AS VISITCODE , decode(nvl(cvc_close,'N'),'Y','O',CV_STATUS) AS Status,CVC_IPOP AS IPOP, NVL(USERS.USC_REALNAME,USERS.USC_NAME) UserName "
            strSqlQry = strSqlQry & "            FROM PATCROSSVISIT,USERS "
            ' The Oracle (+) makes USERS an outer join, so a visit whose US_CODE has no user row
            ' is still listed, with a null UserName.
            strSqlQry = strSqlQry & "             WHERE IP_NO = ? AND PATCROSSVISIT.US_CODE=USERS.US_CODE(+) ORDER BY CV_SLNO DESC "

            cmdVisit.CommandText = strSqlQry
            cmdVisit.Parameters.AddWithValue("?", If(IpNo, ""))

            Using drVisitDetail As OleDbDataReader = cmdVisit.ExecuteReader
                dtVisit.Load(drVisitDetail)
            End Using

            Return dtVisit
        Catch ex As Exception
            ' Building the log text reads HttpContext.Current.Request, so this path assumes it
            ' runs inside an HTTP request.
            Call cAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdVisit.Dispose()
            cBridge.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' With sFrom left empty, counts rows where CVC_CLOSE and CV_STATUS are both 'P' or null. With
    ''' any other sFrom, counts rows whose CVC_CLOSE is set to something other than 'P'. A failure
    ''' also returns 0, so it cannot be told apart from a count of zero.
    ''' </summary>
    Public Function CheckCrossVisitAvailable(ByVal IpNo As String, ByVal docode As String, Optional ByVal sFrom As String = "") As Integer


        Dim dtVisit As New DataTable
        Dim cAppSetting As New AppSettings
        Dim cmdVisit As New OleDbCommand
        Dim cBridge As New OleDbConnection
        Dim strSqlQry As String = ""
        Dim iCnt As Integer = 0
        Try

            cBridge.ConnectionString = cAppSetting.GetConnectionString
            cBridge.Open()
            cmdVisit.Connection = cBridge

            If sFrom = "" Then
                strSqlQry = "  SELECT count(cv_slno) cnt from  PATCROSSVISIT  where ip_no=? and nvl(CVC_CLOSE,'P')='P' And Nvl(Cv_Status,'P') = 'P' and Do_Code=?"
            Else
                strSqlQry = "  SELECT count(cv_slno) cnt from  PATCROSSVISIT  where ip_no=? and nvl(CVC_CLOSE,'P')<>'P' and Do_Code=?"
            End If

            cmdVisit.CommandText = strSqlQry
            ' Parameters bind by position, so ip_no must be added before Do_Code to match the
            ' order of the two placeholders.
            cmdVisit.Parameters.AddWithValue("?", If(IpNo, ""))
            cmdVisit.Parameters.AddWithValue("?", If(docode, ""))

            ' COUNT always yields one row, so ExecuteScalar returns a number, which CType narrows
            ' to Integer.
            iCnt = CType(cmdVisit.ExecuteScalar, Integer)

            Return iCnt
        Catch ex As Exception
            Call cAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmdVisit.Dispose()
            cBridge.Dispose()
        End Try
    End Function


End Class
