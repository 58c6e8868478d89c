' Chooses a token number for a patient on a date, docode, sessioncode and mhcode. It takes a
' starting number from VisitBLL.GenerateToken, then counts upward past numbers that
' CheckTokenBlock reports blocked and numbers that CheckTokenDuplicate reports taken, returning
' the first that passes both. Any exception is logged and gives 0.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Reflection
Imports System.Math
Partial Public Class OnlinePaymentBLL


#Region "TokenAll"
    Private Function GenerateToken(ByVal Pt_no As String, ByVal docdate As DateTime, ByVal docode As String, ByVal sessioncode As String, ByVal mhcode As String) As Integer
        Dim blockVisit As New VisitBLL()
        Dim objbllDoc As New DoctorBLL()
        Dim dtToken As New DataTable
        Dim dtblockcheck As New DataTable
        Dim dtCheckToken As New DataTable
        Dim TokenNo As String
        Dim appSetting As New AppSettings()
        Dim objregBLL As New RegistrationBLL

        Try
            ' Stays "0" when VisitBLL.GenerateToken returns no rows, so an empty result yields
            ' token 0 with no checks made.
            TokenNo = "0"
            dtToken = blockVisit.GenerateToken(docdate, docode, sessioncode, mhcode)
            If dtToken.Rows.Count > 0 Then
                TokenNo = Convert.ToInt32(dtToken.Rows(0)("TokenNo").ToString)
                dtblockcheck = blockVisit.CheckTokenBlock(docdate, docode, sessioncode, TokenNo, "", mhcode, False)
                ' Each check reads Rows(0) directly, so an empty result table throws, and the
                ' Catch turns that into a return of 0.
                While (dtblockcheck.Rows(0)("TokenStatus").ToString() = "Y")
                    TokenNo = CDbl(TokenNo) + 1
                    dtblockcheck = blockVisit.CheckTokenBlock(docdate, docode, sessioncode, TokenNo, "", mhcode, False)
                End While

                dtToken = objregBLL.CheckTokenDuplicate(docdate, docode, sessioncode, TokenNo, Pt_no, mhcode)
                ' Every step up repeats the block check before the duplicate check. For example,
                ' if 5 is blocked, 6 is a duplicate, 7 is blocked and 8 passes both, the result is
                ' 8.
                While (dtToken.Rows(0)("TokenStatus").ToString() = "Y")
                    TokenNo = CDbl(TokenNo) + 1
                    dtblockcheck = blockVisit.CheckTokenBlock(docdate, docode, sessioncode, TokenNo, "", mhcode, False)
                    While (dtblockcheck.Rows(0)("TokenStatus").ToString() = "Y")
                        TokenNo = CDbl(TokenNo) + 1
                        dtblockcheck = blockVisit.CheckTokenBlock(docdate, docode, sessioncode, TokenNo, "", mhcode, False)
                    End While
                    dtToken = objregBLL.CheckTokenDuplicate(docdate, docode, sessioncode, TokenNo, Pt_no, mhcode)
                End While
            End If

            ' TokenNo is a String built by CDbl arithmetic and is converted implicitly to the
            ' Integer return type here.
            Return TokenNo
        Catch ex As Exception
            Dim appsetting1 As New AppSettings()
            appsetting1.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Failures are logged with the method name, message and current request URL, then
            ' reported as 0, the same value as the no-candidate case.
            Return 0
        End Try

    End Function
#End Region


End Class
