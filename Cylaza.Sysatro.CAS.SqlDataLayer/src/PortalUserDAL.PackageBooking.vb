' Records portal package bookings and reads back the related booking, radiology-bill and category
' lists. Each method opens its own OleDb connection from AppSettings and disposes it in Finally.
' SavePackageBooking and CancelPackage write inside one transaction: a booking row in
' PORTALPACKAGEBOOKINGS and, for existing patients ('N'), a procedure request in PATPROCDREQMST
' with detail rows in PATPROCDREQDET, whose serial is written back to the booking as PR_SLNO.
' Cancelling marks both sides. GetPackageBookingHistory reads those rows back, with BILLSTAT
' showing whether the linked request has been billed. Every failure is logged through
' SaveTextToFile, rolled back where a transaction exists, and reported as False or Nothing instead
' of being thrown.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PortalUserDAL

  ''' <summary>
  ''' The function has no declared type, so it returns Object: True on success, False after any
  ''' exception, or a message string when the same booking already exists. Callers must check for
  ''' all three.
  ''' </summary>
  Function SavePackageBooking(PackageBookDto As PackageBookingDTO)
    Dim appSetting = New AppSettings()

    Dim cnOledb As New OleDbConnection
    Dim cmdOledb As New OleDbCommand
    Dim sSql As String
    Dim Trans As OleDbTransaction
    Dim Isvali As String = ""
    Dim CDAL As New ClassDbFunctions
    Try
      Dim iRows As Integer
      Dim bvalid As String = ""
      Dim sReturn As String = ""

      cnOledb.ConnectionString = appSetting.GetConnectionString
      cnOledb.Open()
      cmdOledb.Connection = cnOledb

      ' The duplicate check, serial generation and every insert and update below share this one
      ' transaction, so a failure at any step leaves none of the rows behind.
      Trans = cnOledb.BeginTransaction()
      cmdOledb.Transaction = Trans

      With PackageBookDto
        sSql = "SELECT COUNT(PK_CODE) " & _
                                  "FROM PORTALPACKAGEBOOKINGS " & _
                                  "WHERE PK_CODE=? AND PPN_MEMBERSLNO=? AND "

        ' The date is formatted as dd/MM/yyyy, so any time part of BookDate is dropped. The check
        ' covers 00:00:00 to 23:59:59 of that day, so an earlier booking at 15:30 on the same day
        ' counts.
        sSql += " PBD_BOOKINGDATE between TO_DATE('" & New ClassDbFunctions().GetDateString(.BookDate, "dd/MM/yyyy") & "','dd/MM/yyyy') "
        sSql += " and TO_DATE('" & New ClassDbFunctions().GetDateString(.BookDate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

        ' A booking is a duplicate only if package, member, hospital and portal user all match.
        ' Cancelled rows, and rows with a null cancel flag treated as 'N', are handled by the NVL
        ' test.
        sSql += " AND MH_CODE=? AND PUN_SLNO=? AND NVL(PBC_CANCEL,'N') = 'N' "

        cmdOledb.CommandText = sSql
        cmdOledb.Parameters.Clear()
        cmdOledb.Parameters.AddWithValue("PK_CODE", If(.PackageCode, ""))
        cmdOledb.Parameters.AddWithValue("PPN_MEMBERSLNO", If(.Memberslno, ""))
        cmdOledb.Parameters.AddWithValue("MH_CODE", If(.MultiHospitalCode, ""))
        ' OleDb binds by position, so these four values must follow the ? order: package, member,
        ' hospital, then the trimmed portal user serial.
        cmdOledb.Parameters.AddWithValue("PUN_SLNO", .PunSlno.ToString.Trim())
        Dim result = cmdOledb.ExecuteScalar
        ' Zero matching bookings that day lets the booking go ahead. Any other count goes to the
        ' Else branch, which returns the message without writing anything.
        If (result = 0) Then

          ' The year comes from the application server clock, not from BookDate. A booking made in
          ' December for a January date is numbered with the December year.
          sSql = "SELECT GEN_PACKAGEBOOK_SLNO(" & Date.Now.Year & ",?) FROM DUAL "

          cmdOledb.CommandText = sSql
          cmdOledb.Parameters.Clear()
          cmdOledb.Parameters.AddWithValue("MH_CODE", If(.MultiHospitalCode, ""))
          Dim iSlno = cmdOledb.ExecuteScalar
          ' The serial is stored on the DTO before the insert, so the caller still sees it if a
          ' later step rolls back.
          .Slno = iSlno

          sSql = " INSERT INTO PORTALPACKAGEBOOKINGS (PBC_SLNO, "
          sSql += "                                   PK_CODE, "
          sSql += "                                   MH_CODE, "
          sSql += "                                   PBD_BOOKINGDATE, "
          sSql += "                                   PT_NO, "
          sSql += "                                   PUN_SLNO, "
          sSql += "                                   PTC_NEWPATIENT, "
          sSql += "                                   PPN_MEMBERSLNO) "

          sSql += "     VALUES ('" & .Slno & "', "
          sSql += "             ?, "
          sSql += "             ?, "
          sSql += "             TO_DATE('" & New ClassDbFunctions().GetDateString(.BookDate, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
          sSql += "             ?, "
          sSql += "             ?, "
          sSql += "             ?, "
          ' The member serial goes in as a number literal. " 12 " becomes 12, and a non-numeric
          ' value throws, which rolls back and returns False.
          sSql += "             " & (CInt(.Memberslno.Trim)) & ") "

          cmdOledb.CommandText = sSql
          cmdOledb.Parameters.Clear()
          cmdOledb.Parameters.AddWithValue("PK_CODE", If(.PackageCode, ""))
          cmdOledb.Parameters.AddWithValue("MH_CODE", If(.MultiHospitalCode, ""))
          cmdOledb.Parameters.AddWithValue("PT_NO", If(.Ptno, ""))
          cmdOledb.Parameters.AddWithValue("PUN_SLNO", If(.PunSlno, ""))
          cmdOledb.Parameters.AddWithValue("PTC_NEWPATIENT", If(.Isnewpatient, ""))
          iRows = cmdOledb.ExecuteNonQuery()

          ' Only existing patients ('N') get a procedure request. For any other value the method
          ' stops at the booking row and commits.
          If (.Isnewpatient = "N") Then


            sSql = "SELECT GEN_PROCD_REQ_SLNO('" & _
                             Date.Today.Year & "',?) FROM DUAL"

            cmdOledb.CommandText = sSql
            cmdOledb.Parameters.Clear()
            cmdOledb.Parameters.AddWithValue("MH_CODE", If(.MultiHospitalCode, ""))
            Dim istraceno = cmdOledb.ExecuteScalar
            sSql = "SELECT PSC_DEFPORTLBCODE FROM PORTALSETTINGS WHERE MH_CODE=?"
            cmdOledb.CommandText = sSql
            cmdOledb.Parameters.Clear()
            cmdOledb.Parameters.AddWithValue("MH_CODE", If(.MultiHospitalCode, ""))
            ' The default LB code for the hospital is put into both request inserts as a quoted
            ' literal.
            Dim lbcode = cmdOledb.ExecuteScalar
            ' Date.Today is midnight, so a BookDate later today with a time part also takes this
            ' branch. A date tomorrow sets PRD_DATE to tomorrow and stamps PRD_ORDERED_DATE with
            ' SYSDATE.
            If (.BookDate > Date.Today) Then

              sSql = "INSERT INTO PATPROCDREQMST(PR_SLNO,PRD_DATE,OU_CODE,DO_CODE,PT_NO,LB_CODE,US_CODE,PRC_MHCODE,PK_CODE,PRC_MODULE,PRD_ORDERED_DATE)"
              sSql += " VALUES('" & istraceno & "',TO_DATE('" & New ClassDbFunctions().GetDateString(.BookDate, "dd/MM/yyyy") & "','dd/MM/yyyy'),?,?," & _
                  "?,'" & lbcode & "', "

              sSql += " ?,?,?,'PP',sysdate)"
            Else
              sSql = "INSERT INTO PATPROCDREQMST(PR_SLNO,PRD_DATE,OU_CODE,DO_CODE,PT_NO,LB_CODE,US_CODE,PRC_MHCODE,PK_CODE,PRC_MODULE)"
              sSql += " VALUES('" & istraceno & "',sysdate,?,?," & _
              "?,'" & lbcode & "', "

              sSql += " ?,?,?,'PP')"
            End If
            cmdOledb.CommandText = sSql
            cmdOledb.Parameters.Clear()
            ' The six bound values follow the ? order: outlet, doctor, patient, user, hospital,
            ' package. The serial and LB code are literals and take no parameter.
            cmdOledb.Parameters.AddWithValue("OU_CODE", If(.DefOutlet, ""))
            cmdOledb.Parameters.AddWithValue("DO_CODE", If(.DefDoctor, ""))
            cmdOledb.Parameters.AddWithValue("PT_NO", If(.Ptno, ""))
            cmdOledb.Parameters.AddWithValue("US_CODE", If(.UserCode, ""))
            cmdOledb.Parameters.AddWithValue("PRC_MHCODE", If(.MultiHospitalCode, ""))
            cmdOledb.Parameters.AddWithValue("PK_CODE", If(.PackageCode, ""))
            Dim iReqrow = cmdOledb.ExecuteNonQuery


            ' One detail row is copied per PACKAGEDETAIL_OP row of the package. ROWNUM numbers the
            ' items 1, 2, 3 in fetch order. A package with no detail rows inserts nothing and is
            ' not treated as an error.
            sSql = "INSERT INTO PATPROCDREQDET(PR_SLNO,PD_CODE,PRN_QTY,PDC_MHCODE,PROCEDURE_PRIORITY,PRN_ITEMSLNO,US_CODE,PRC_MODULE) "

            sSql += " SELECT '" & istraceno & "',PD_CODE,PKN_QTY,?,'L',ROWNUM,?,'PP' "

            sSql += " FROM PACKAGEDETAIL_OP WHERE PK_CODE=?"
            cmdOledb.CommandText = sSql
            cmdOledb.Parameters.Clear()
            cmdOledb.Parameters.AddWithValue("PDC_MHCODE", If(.MultiHospitalCode, ""))
            cmdOledb.Parameters.AddWithValue("US_CODE", If(.UserCode, ""))
            cmdOledb.Parameters.AddWithValue("PK_CODE", If(.PackageCode, ""))
            Dim iReqDetrow = cmdOledb.ExecuteNonQuery

            ' Links the booking to the new request through PR_SLNO, which CancelPackage later
            ' reads as PrSlno and the history query joins on.
            sSql = "UPDATE PORTALPACKAGEBOOKINGS SET PR_SLNO='" & istraceno & "' WHERE " &
              " PBC_SLNO='" & .Slno & "' AND PUN_SLNO = ? AND PPN_MEMBERSLNO=? AND MH_CODE=? AND PT_NO=?" &
              " AND PK_CODE=?"

            cmdOledb.CommandText = sSql
            cmdOledb.Parameters.Clear()
            cmdOledb.Parameters.AddWithValue("PUN_SLNO", If(.PunSlno, ""))
            cmdOledb.Parameters.AddWithValue("PPN_MEMBERSLNO", If(.Memberslno, ""))
            cmdOledb.Parameters.AddWithValue("MH_CODE", If(.MultiHospitalCode, ""))
            cmdOledb.Parameters.AddWithValue("PT_NO", If(.Ptno, ""))
            cmdOledb.Parameters.AddWithValue("PK_CODE", If(.PackageCode, ""))
            Dim iDetrow = cmdOledb.ExecuteNonQuery

          End If
          Trans.Commit()
          cnOledb.Close()

          Return True
        Else

          Return "This Package is already booked for the patient on " + New ClassDbFunctions().GetDateString(.BookDate, "dd/MM/yyyy") + "."
        End If

      End With

    Catch ex As Exception
      ' Trans is still Nothing if the failure comes before BeginTransaction, for example when Open
      ' throws.
      If Trans IsNot Nothing Then Trans.Rollback()
      appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return False
    Finally
      cmdOledb.Dispose()
      cnOledb.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Returns every booking for one portal user at one hospital, newest first, cancelled ones
  ''' included with their flag. Returns Nothing on any error.
  ''' </summary>
  Public Function GetPackageBookingHistory(punslno As String, MhCode As String) As DataTable
    Dim appSetting = New AppSettings()
    Dim dtable As New DataTable
    Dim cmdOledb As New OleDbCommand
    Dim cnOledb As New OleDbConnection
    Dim sSql As String = ""
    Try
      cnOledb.ConnectionString = appSetting.GetConnectionString
      cnOledb.Open()
      cmdOledb.Connection = cnOledb


      sSql = " SELECT PORTALPACKAGEBOOKINGS.PK_CODE, "
      sSql += "       PBD_BOOKINGDATE, "
      sSql += "       PBC_SLNO, "
      sSql += "       PORTALPACKAGEBOOKINGS.PT_NO, "
      sSql += "       PORTALPACKAGEBOOKINGS.PUN_SLNO, "
      sSql += "       PORTALPACKAGEBOOKINGS.PPN_MEMBERSLNO, "
      sSql += "       PTC_NEWPATIENT, "
      sSql += "       PORTALPACKAGEBOOKINGS.PR_SLNO, "
      sSql += "       PORTALPACKAGES.PPC_PACKAGEPORTALNAME, "
      ' The patient name and salutation come from PATIENT when the booking has a hospital patient
      ' number, and fall back to the PORTALPATIENTS entry otherwise.
      sSql += "       NVL (PATIENT.PTC_PTNAME, PORTALPATIENTS.PTC_NAME) PTC_PTNAME, "
      sSql += "       NVL (C.SAC_ALIAS, D.SAC_ALIAS) SAC_ALIAS, "
      ' BILLSTAT is 'BL' only when the linked request carries a bill serial. Bookings with no
      ' request at all also show 'NB'.
      sSql += "       (CASE WHEN PATPROCDREQMST.BMC_SLNO IS NULL THEN 'NB' ELSE 'BL' END) "
      sSql += "          BILLSTAT, "
      sSql += "       NVL(PBC_CANCEL,'N')  PBC_CANCEL"
      sSql += "  FROM PORTALPACKAGEBOOKINGS, "
      sSql += "       PORTALPACKAGES, "
      sSql += "       PATIENT, "
      sSql += "       PORTALPATIENTS, "
      sSql += "       SALUTATION C, "
      sSql += "       SALUTATION D, "
      sSql += "       PATPROCDREQMST "
      ' The join to PORTALPACKAGES is on PK_CODE alone, so a booking appears once for each
      ' PORTALPACKAGES row with that code.
      sSql += " WHERE     PORTALPACKAGEBOOKINGS.PK_CODE = PORTALPACKAGES.PK_CODE "
      sSql += "       AND PORTALPACKAGEBOOKINGS.PT_NO = PATIENT.PT_NO(+) "
      sSql += "       AND PATIENT.SA_CODE = C.SA_CODE(+) "
      sSql += "       AND PORTALPATIENTS.SA_CODE = D.SA_CODE(+) "
      ' PORTALPATIENTS is joined without (+), so a booking whose user and member pair has no
      ' portal patient row is left out.
      sSql += "       AND PORTALPACKAGEBOOKINGS.PUN_SLNO = PORTALPATIENTS.PUN_SLNO "
      sSql += "       AND PORTALPACKAGEBOOKINGS.PPN_MEMBERSLNO = "
      sSql += "              PORTALPATIENTS.PPN_MEMBERSLNO "
      sSql += "       AND PORTALPACKAGEBOOKINGS.PR_SLNO = PATPROCDREQMST.PR_SLNO(+) "

      ' The user serial is turned into a number literal. "007" becomes 7, and non-numeric text
      ' throws and returns Nothing.
      sSql += "       AND PORTALPACKAGEBOOKINGS.PUN_SLNO = " + CStr(CInt(punslno.Trim)) + " "
      sSql += "       AND PORTALPACKAGEBOOKINGS.MH_CODE = ? "
      cmdOledb.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))

      sSql += "       ORDER BY  PBD_BOOKINGDATE DESC "
      cmdOledb.CommandText = sSql
      Using dr As OleDbDataReader = cmdOledb.ExecuteReader()
        dtable.Load(dr)
      End Using

      Return dtable


    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmdOledb.Dispose()
      cnOledb.Dispose()

    End Try
  End Function

  ''' <summary>
  ''' Returns Object: True after commit, even when no row matched, or False after a rollback.
  ''' </summary>
  Function CancelPackage(packDto As PackageBookingDTO)
    Dim appSetting = New AppSettings()
    Dim CDAL As New ClassDbFunctions
    Dim cnOledb As New OleDbConnection
    Dim cmdOledb As New OleDbCommand
    Dim sSql As String
    Dim Trans As OleDbTransaction
    Dim Isvali As String = ""
    Dim sReturn As String = ""

    Try
      Dim iRows As Integer
      Dim bvalid As String = ""

      cnOledb.ConnectionString = appSetting.GetConnectionString
      cnOledb.Open()
      cmdOledb.Connection = cnOledb

      Trans = cnOledb.BeginTransaction()
      cmdOledb.Transaction = Trans

      With packDto

        sSql = "UPDATE PORTALPACKAGEBOOKINGS SET PBC_CANCEL='Y' WHERE PBC_SLNO=?"
        cmdOledb.CommandText = sSql
        cmdOledb.Parameters.Clear()
        cmdOledb.Parameters.AddWithValue("PBC_SLNO", If(.Slno, ""))
        Dim iRow = cmdOledb.ExecuteNonQuery

        ' Only existing patients had a procedure request created by SavePackageBooking, so only
        ' they have PR_SLNO to cancel.
        If (.Isnewpatient = "N") Then
          sSql = "UPDATE PATPROCDREQMST SET PRC_CANCEL='Y' WHERE PR_SLNO=?"
          cmdOledb.CommandText = sSql
          cmdOledb.Parameters.Clear()
          cmdOledb.Parameters.AddWithValue("PR_SLNO", If(.PrSlno, ""))
          Dim iReqBillrow = cmdOledb.ExecuteNonQuery
        End If

      End With
      Trans.Commit()
      cnOledb.Close()

      Return True


    Catch ex As Exception
      If Trans IsNot Nothing Then Trans.Rollback()
      appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return False
    Finally
      cmdOledb.Dispose()
      cnOledb.Dispose()
    End Try

  End Function


  ''' <summary>
  ''' Lists radiology results already entered for a hospital's bills over the last five years.
  ''' sPparamter "A" means all patients of PortalUserCode, and any other value is a single patient
  ''' number. sTparamater "A" means no IP/OP filter.
  ''' </summary>
  Public Function GetRadiologyResultBillsData(sPparamter As String, _
                      sTparamater As String, PortalUserCode As Integer, MhCode As String) As DataTable
    Dim appSetting = New AppSettings()
    Dim dtable As New DataTable
    Dim cmdOledb As New OleDbCommand
    Dim cnOledb As New OleDbConnection
    Dim sSql As String = ""

    Try
      cnOledb.ConnectionString = appSetting.GetConnectionString
      cnOledb.Open()
      cmdOledb.Connection = cnOledb

      sSql = " SELECT BILLDETL.BDC_RADORDERNO SRC_RADORDERNO, "
      sSql += "         SCANRESULT.SCAN_NO, "
      sSql += "         SCANRESULT.IP_NO, "
      sSql += "         BILLMAST.BMC_SLNO, "
      sSql += "         BILLMAST.BM_NO, "
      sSql += "         BILLMAST.BMD_DATE, "
      sSql += "         DECODE (BILLMAST.BMC_IPOPIND, 'I', 'IP', 'OP') BMC_IPOPIND, "
      sSql += "         DECODE (BILLMAST.BMC_IPOP, 'I', 'IP', 'OP') BMC_IPOP, "
      sSql += "         BILLMAST.PT_NO, "
      sSql += "         INITCAP (REPLACE(SALUTATION.SAC_ALIAS,'.','')|| '.'||BILLMAST.PTC_NAME) PTC_NAME,"
      sSql += "         SCANRESULT.PD_CODE, SCANRESULT.TSC_PDCODESUB, "
      sSql += "         PRODESCRIPTION.PG_CODE, "
      sSql += "         INITCAP (PRODESCRIPTION.PDC_DESC) PDC_DESC, "
      sSql += "         BMC_MOBILENO, "
      sSql += "         NVL (SCANRESULT.SCAN_CHECKED, 'N') SCAN_CHECKED, "
      sSql += "         NVL (PTC_PTTYPE, 'N') PTC_PTTYPE, "
      sSql += "         NVL (PTC_MLC, 'N') PTC_MLC, "
      sSql += "         NVL (BMC_ER, 'N') BMC_ER, "
      sSql += "         NVL (SCAN_PRINTED, 'N') SCAN_PRINTED, "
      sSql += "         NVL (SCAN_ENTERED, 'N') SCAN_ENTERED, "
      sSql += "         PATIENT.PTC_EMAIL,initcap(DOC_NAME) DOC_NAME, "
      sSql += "         SCANRESULT.BMC_CNT,BILLMAST.MH_CODE TSC_MHCODE, "
      sSql += "         NVL(SCAN_DOCTORVIEW,'N') SCAN_DOCTORVIEW,(SELECT initcap(MHC_DESC) FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE = BILLMAST.MH_CODE) CLINIC "
      sSql += "    FROM SCANRESULT, "
      sSql += "         BILLMAST, "
      sSql += "         PRODESCRIPTION, "
      sSql += "         PATIENT, "
      sSql += "         BILLDETL,doctor,SALUTATION "
      sSql += "   WHERE     SCANRESULT.PT_NO = PATIENT.PT_NO(+) "
      sSql += "         AND SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
      sSql += "         AND BILLDETL.BMC_SLNO = BILLMAST.BMC_SLNO "
      sSql += "         AND SCANRESULT.PD_CODE = BILLDETL.PD_CODE "
      sSql += "         AND SCANRESULT.BMC_CNT = BILLDETL.BMC_CNT "
      sSql += "         AND PRODESCRIPTION.PD_CODE = SCANRESULT.PD_CODE "
      sSql += "         AND SALUTATION.SA_CODE (+)    = BILLMAST.SA_CODE"
      sSql += "         AND NVL (SCANRESULT.SCAN_ENTERED, 'N') = 'Y' "
      ' Only main results are kept (no sub-procedure code). The inner join to doctor drops bills
      ' whose DO_CODE has no doctor row.
      sSql += "         AND SCANRESULT.TSC_PDCODESUB IS NULL AND BILLMAST.DO_CODE=doctor.do_code "
      ' The bill line must come from the hospital's radiology outlet. The subquery must return one
      ' row, or Oracle raises an error and the method returns Nothing.
      sSql += "         AND BILLDETL.ORIGINAL_OUCODE = (SELECT MULTIHOSPITAL.RADOUTLET "
      sSql += "                                           FROM MULTIHOSPITAL "
      sSql += "                                          WHERE MH_CODE = ?) "
      ' Parameters are added in the same order their ? marks appear in the text: this hospital
      ' code first, then the optional patient and IP/OP values, then the bill hospital.
      cmdOledb.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
      ' 1825 days is five 365-day years, counted back from midnight today, up to the present
      ' moment.
      sSql += "         AND SCAN_DATE >= TRUNC (SYSDATE) - 1825 "
      sSql += "         AND SCAN_DATE <= SYSDATE "

      If (sPparamter = "A") Then
        sSql += "         AND SCANRESULT.PT_NO IN (SELECT PT_NO "
        sSql += "                                    FROM PORTALPATIENTS "
        sSql += "                                   WHERE PUN_SLNO = " + CStr(PortalUserCode) + ") "
      Else
        sSql += "  AND  SCANRESULT.PT_NO =? "
        cmdOledb.Parameters.AddWithValue("PT_NO", If(sPparamter, ""))
      End If

      If (sTparamater <> "A") Then
        ' The filter compares the stored BMC_IPOPIND code, not the 'IP' or 'OP' label produced by
        ' DECODE in the select list. Callers pass the stored code, for example 'I'.
        sSql += "  AND BMC_IPOPIND = ? "
        cmdOledb.Parameters.AddWithValue("BMC_IPOPIND", If(sTparamater, ""))
      End If

      sSql += "         AND BILLMAST.MH_CODE = ? "
      cmdOledb.Parameters.AddWithValue("BILL_MH_CODE", If(MhCode, ""))
      sSql += "ORDER BY BILLMAST.BMD_DATE DESC, BILLMAST.BM_NO, PRODESCRIPTION.PDC_DESC "
      cmdOledb.CommandText = sSql
      Using dr As OleDbDataReader = cmdOledb.ExecuteReader()
        dtable.Load(dr)
      End Using

      Return dtable


    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmdOledb.Dispose()
      cnOledb.Dispose()

    End Try
  End Function

  ''' <summary>
  ''' Lists active PHYCATEGORYMAST rows whose description contains sFilter, ignoring case, and
  ''' leaves out the ids listed in SelIds.
  ''' </summary>
  Function GetFileNames(sFilter As String, SelIds As String) As DataTable
    Dim appSetting = New AppSettings()

    Dim dtable As New DataTable
    Dim cmdOledb As New OleDbCommand
    Dim cnOledb As New OleDbConnection
    Dim sSql As String = ""

    Try
      cnOledb.ConnectionString = appSetting.GetConnectionString
      cnOledb.Open()
      cmdOledb.Connection = cnOledb

      Dim sClinicalSchema = appSetting.GetClinicalUser

      sSql = " SELECT PHY_SLNO, PHY_DESC "
      ' The clinical schema value is joined directly to the table name, so any separator must be
      ' part of that value.
      sSql += "  FROM " & sClinicalSchema & "PHYCATEGORYMAST "

      Dim idPlaceholders As New List(Of String)
      ' Blank entries are skipped. "3,,5, " gives two placeholders, bound to '3' and '5'. A
      ' Nothing SelIds gives no exclusions.
      For Each sId As String In If(SelIds, "").Split(","c)
        If sId.Trim() = "" Then Continue For
        idPlaceholders.Add("?")
        cmdOledb.Parameters.AddWithValue("PHY_SLNO" & idPlaceholders.Count, sId.Trim())
      Next

      sSql += "  WHERE PHY_STATUS = 'Y' "
      ' The NOT IN clause is added only when there is at least one id, since an empty list would
      ' be invalid SQL. The id parameters are added before the description parameter, matching the
      ' ? order.
      If idPlaceholders.Count > 0 Then sSql += "  AND PHY_SLNO NOT IN (" & String.Join(",", idPlaceholders) & ") "
      sSql += "  AND UPPER(PHY_DESC) LIKE '%' || ? || '%' "
      ' Both sides are upper-cased to make the match case-insensitive. A Nothing sFilter throws
      ' here and the method returns Nothing.
      cmdOledb.Parameters.AddWithValue("PHY_DESC", sFilter.ToUpper)

      cmdOledb.CommandText = sSql
      Using dr As OleDbDataReader = cmdOledb.ExecuteReader()
        dtable.Load(dr)
      End Using
      Return dtable
    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmdOledb.Dispose()
      cnOledb.Dispose()

    End Try
  End Function


End Class
