' Two read-only lookups for surgery entries. Each opens its own OLE DB connection from
' AppSettings, runs a parameterized Oracle-syntax SELECT, loads the rows into a DataTable and
' returns it as Object. GetSurgeoryEntryMain reads PATSURGERY header rows with looked-up
' descriptions, tax and chief-doctor joins. GerSurgeryEntryDetail reads the
' PATSURGERYRESOURCESDETL lines for one SR_SLNO, the same key the header query returns. The
' methods share no state, and on any exception each logs and returns Nothing.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.CoreBase

Partial Public Class TheaterDAL
    ''' <summary>
    ''' A non-blank tbSlno takes precedence: after trimming, the filter uses TB_SLNO and ignores
    ''' SrSlno; otherwise it filters on SR_SLNO. For example, tbSlno "  " with SrSlno "105" filters
    ''' SR_SLNO = '105'. CancelStatus defaults to 'N' and is compared with NVL(SRC_CANCEL,'N'), so
    ''' rows with a null cancel flag count as not cancelled.
    ''' </summary>
    Public Function GetSurgeoryEntryMain(ByVal tbSlno As String, ByVal MHCode As String, _
                               Optional ByVal SrSlno As String = "", Optional ByVal CancelStatus As Char = "N"c) As Object

        Dim ResDataTable As New DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCmd As New OleDb.OleDbCommand
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim strSql As String = ""

        Try
            ' The connection is opened before the SQL is built, so a bad connection string fails
            ' here and takes the catch path.
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            objOleDbCmd.Connection = objOleDbCon
            ' Descriptions come from scalar subqueries, so a missing lookup row yields a null
            ' column instead of dropping the surgery row. More than one matching row would raise a
            ' database error, which is caught below.
            strSql = "  SELECT SR_SLNO, "
            strSql &= "       IP_NO, "
            strSql &= "       SRD_DATE, "
            strSql &= "       SRN_HOURS, "
            strSql &= "       RC_CODE, "
            strSql &= "       (SELECT ROOMCATEGORY.RCC_DESC "
            strSql &= "          FROM ROOMCATEGORY "
            strSql &= "         WHERE ROOMCATEGORY.RC_CODE = PATSURGERY.RC_CODE) "
            strSql &= "          RCC_DESC, "
            strSql &= "       BD_CODE, "
            strSql &= "       (SELECT BED.BDC_NO "
            strSql &= "          FROM bed "
            strSql &= "         WHERE BED.BD_CODE = PATSURGERY.BD_CODE) "
            strSql &= "          BDC_NO, "
            strSql &= "       SR_CODE, "
            strSql &= "       (SELECT SURMAST.SRC_DESC "
            strSql &= "          FROM surmast "
            strSql &= "         WHERE SURMAST.SR_CODE = PATSURGERY.SR_CODE) "
            strSql &= "          SRC_DESC, "
            ' The NVL defaults return 'N' for flag columns and 0 for amount and percentage
            ' columns, so callers can read them without DBNull checks.
            strSql &= "       NVL (SRC_CANCEL, 'N') SRC_CANCEL, "
            strSql &= "       PATSURGERY.US_CODE, "
            strSql &= "       TH_CODE, "
            strSql &= "       (SELECT THEATRE.THC_DESC "
            strSql &= "          FROM theatre "
            strSql &= "         WHERE THEATRE.TH_CODE = PATSURGERY.TH_CODE "
            ' The theatre description is matched on both TH_CODE and the row's own PTC_MHCODE.
            strSql &= "               AND THEATRE.MH_CODE = PATSURGERY.PTC_MHCODE) "
            strSql &= "          THC_DESC, "
            strSql &= "       OU_CODE, "
            strSql &= "       AN_CODE, "
            strSql &= "       (SELECT ANESTYPE.ANC_DESC "
            strSql &= "          FROM ANESTYPE "
            strSql &= "         WHERE ANESTYPE.AN_CODE = PATSURGERY.AN_CODE) "
            strSql &= "          ANC_DESC, "
            strSql &= "       NVL (SRN_OPERATION, 0) SRN_OPERATION, "
            strSql &= "       NVL (SRN_THEATER, 0) SRN_THEATER, "
            strSql &= "       NVL (SRN_OPERDIS, 0) SRN_OPERDIS, "
            strSql &= "       NVL (SRN_THEARDIS, 0) SRN_THEARDIS, "
            strSql &= "       TB_SLNO, "
            strSql &= "       SRC_TYPE, "
            strSql &= "       PT_NO, "
            strSql &= "       VSC_SLNO, "
            strSql &= "       INS_SLNO, "
            strSql &= "       SC_CODE, "
            strSql &= "       (SELECT SCHEMEMAST.SCC_DESC "
            strSql &= "          FROM SCHEMEMAST "
            strSql &= "         WHERE SCHEMEMAST.SC_CODE = patsurgery.SC_CODE) "
            strSql &= "          SCC_DESC, "
            strSql &= "       NVL (SRN_OPERCOPAYPER, 0) SRN_OPERCOPAYPER, "
            strSql &= "       NVL (SRN_OPERCOPAYAMT, 0) SRN_OPERCOPAYAMT, "
            strSql &= "       NVL (SRN_THERCOPAYPER, 0) SRN_THERCOPAYPER, "
            strSql &= "       NVL (SRN_THERCOPAYAMT, 0) SRN_THERCOPAYAMT, "
            strSql &= "       NVL (SRN_OPERSCHEME, 'N') SRN_OPERSCHEME, "
            strSql &= "       NVL (SRN_THERSCHEME, 'N') SRN_THERSCHEME, "
            strSql &= "       NVL (SRN_OPERDISPER, 0) SRN_OPERDISPER, "
            strSql &= "       NVL (SRN_THEARDISPER, 0) SRN_THEARDISPER, "
            strSql &= "       PTC_MHCODE, "
            strSql &= "       NVL (SRN_HOSRATEOPERATION, 0) SRN_HOSRATEOPERATION, "
            strSql &= "       NVL (SRN_HOSRATETHEATER, 0) SRN_HOSRATETHEATER, "
            strSql &= "       NVL (SRN_HOSRATEANTEST, 0) SRN_HOSRATEANTEST, "
            strSql &= "       NVL (SRN_CHIEFSCHEME, 'N') SRN_CHIEFSCHEME, "
            strSql &= "       NVL (SRN_CHIEFCOPAYPER, 0) SRN_CHIEFCOPAYPER, "
            strSql &= "       NVL (SRN_CHIEFCOPAYAMT, 0) SRN_CHIEFCOPAYAMT, "
            strSql &= "       NVL (SRN_1STASCHEME, 'N') SRN_1STASCHEME, "
            strSql &= "       NVL (SRN_1STACOPAYPER, 0) SRN_1STACOPAYPER, "
            strSql &= "       NVL (SRN_1STACOPAYAMT, 0) SRN_1STACOPAYAMT, "
            strSql &= "       NVL (SRN_2NDASCHEME, 'N') SRN_2NDASCHEME, "
            strSql &= "       NVL (SRN_2NDACOPAYPER, 0) SRN_2NDACOPAYPER, "
            strSql &= "       NVL (SRN_2NDACOPAYAMT, 0) SRN_2NDACOPAYAMT, "
            strSql &= "       NVL (SRN_3RDASCHEME, 'N') SRN_3RDASCHEME, "
            strSql &= "       NVL (SRN_3RDACOPAYPER, 0) SRN_3RDACOPAYPER, "
            strSql &= "       NVL (SRN_3RDAOPAYAMT, 0) SRN_3RDAOPAYAMT, "
            strSql &= "       NVL (SRN_GUESTSCHEME, 'N') SRN_GUESTSCHEME, "
            strSql &= "       NVL (SRN_GUESTCOPAYPER, 0) SRN_GUESTCOPAYPER, "
            strSql &= "       NVL (SRN_GUESTOPAYAMT, 0) SRN_GUESTOPAYAMT, "
            strSql &= "       NVL (SRN_ANT1SCHEME, 'N') SRN_ANT1SCHEME, "
            strSql &= "       NVL (SRN_ANT1COPAYPER, 0) SRN_ANT1COPAYPER, "
            strSql &= "       NVL (SRN_ANT1OPAYAMT, 0) SRN_ANT1OPAYAMT, "
            strSql &= "       NVL (SRN_ANT2SCHEME, 'N') SRN_ANT2SCHEME, "
            ' SRN_RATEREDUCEPER is selected without NVL, so unlike its neighbours it can come back
            ' as DBNull.
            strSql &= "       NVL (SRN_ANT2COPAYPER, 0) SRN_ANT2COPAYPER,SRN_RATEREDUCEPER, "
            ' A null plan type comes back as the string '0', not a number.
            strSql &= "       NVL (SRN_ANT2OPAYAMT, 0) SRN_ANT2OPAYAMT ,nvl(SRC_SURGPLANTYPE,'0') SRC_SURGPLANTYPE,nvl(srn_oppertheater,0) srn_oppertheater,nvl(SRC_PACKAGE,'N') SRC_PACKAGE,SRC_PKCODE,"
            strSql &= " (select PACKAGEMASTER.PKC_DESC from packagemaster where PACKAGEMASTER.PK_CODE=PATSURGERY.SRC_PKCODE) PACKAGENAME,PSC_REMARKS,SRC_RESCHEDULE ,"
            strSql &= "   NVL( SRC_OPERTAXCODE, '') SRC_OPERTAXCODE , NVL( SRN_OPERTAXPER , 0) SRN_OPERTAXPER , NVL( SRN_OPERTOTTAX , 0) SRN_OPERTOTTAX , NVL( SRN_OPERTOTTAXCH , 0) SRN_OPERTOTTAXCH , NVL( SRN_OPERTOTTAXCR , 0) SRN_OPERTOTTAXCR , NVL( SRN_OPERTAXSPLITPER , 0 ) SRN_OPERTAXSPLITPER , NVL( SRN_THEATTAXSPLITPER , 0 ) SRN_THEATTAXSPLITPER ,  "
            ' OPER and TH are two separate aliases of TAX, one joined on the operation tax code
            ' and one on the theatre tax code, giving OPTAXDESC and THTAXDESC.
            strSql &= "   NVL( SRC_THEATTAXCODE , '') SRC_THEATTAXCODE , NVL( SRN_THEATTAXPER , 0) SRN_THEATTAXPER , NVL( SRN_THEATTOTTAX , 0) SRN_THEATTOTTAX , NVL( SRN_THEATTOTTAXCH , 0) SRN_THEATTOTTAXCH , NVL( SRN_THEATTOTTAXCR , 0) SRN_THEATTOTTAXCR ,  NVL( OPER.TXC_DESC , '') OPTAXDESC , NVL ( TH.TXC_DESC , '') THTAXDESC, "
            strSql &= "   Src_Chdocode,Doc_Name "
            ' This is a comma join. The join conditions for these tables are appended only after
            ' the key filter, so the fixed order of the concatenations below must be kept.
            strSql &= "  FROM PATSURGERY , TAX OPER , TAX TH,DOCTOR  "
            ' OLE DB binds ? placeholders by position and ignores the names given to AddWithValue.
            ' Parameters must therefore be added in the order the ? marks appear: cancel status,
            ' MH code, then the key.
            strSql &= " WHERE  NVL (SRC_CANCEL, 'N') = ?  and  PTC_MHCODE=?"
            ' The Char is passed as a one-character string to match the text comparison.
            objOleDbCmd.Parameters.AddWithValue("@CancelStatus", CStr(CancelStatus))
            objOleDbCmd.Parameters.AddWithValue("@MHCode", MHCode.Trim)

            ' Only one key branch runs, so exactly three parameters are bound.
            If tbSlno.Trim.Length > 0 Then
                strSql &= " and tb_slno = ? "
                objOleDbCmd.Parameters.AddWithValue("@TbSlno", tbSlno.Trim())
            Else
                strSql &= " and SR_SLNO = ? "
                objOleDbCmd.Parameters.AddWithValue("@SrSlno", SrSlno.Trim())
            End If

            ' The (+) outer joins keep surgery rows whose tax codes are null or unmatched; their
            ' tax descriptions then fall back through NVL.
            strSql &= " AND PATSURGERY.SRC_OPERTAXCODE = OPER.TX_CODE(+) AND PATSURGERY.SRC_THEATTAXCODE = TH.TX_CODE(+)   "
            ' This is an inner join, so a surgery row whose SRC_CHDOCODE is null or has no DOCTOR
            ' match is left out of the result entirely.
            strSql &= " AND PATSURGERY.SRC_CHDOCODE = DOCTOR.DO_CODE"
            objOleDbCmd.CommandText = strSql
            ' DataTable.Load builds the columns from the reader's schema, using the SQL aliases as
            ' column names. The reader is closed by Using before the table is returned.
            Using objOleDbDR As OleDb.OleDbDataReader = objOleDbCmd.ExecuteReader()
                ResDataTable.Load(objOleDbDR)
            End Using
            ' The result is typed as Object, so callers cast it to DataTable. Zero matching rows
            ' give an empty table, not Nothing.
            Return ResDataTable

        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this path expects to run
            ' inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure, and callers must tell it apart from an empty table.
            Return Nothing
        Finally
            ' Finally runs after the Return in either branch, so the command and connection are
            ' disposed on both success and failure.
            objOleDbCmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

#Region "Surgery - Method to gridview (PATSURGERYRESOURCESDETL)"
    ''' <summary>
    ''' Returns every resource line for the trimmed SrSlno, with names, decoded type labels and tax
    ''' columns added, for binding to a grid.
    ''' </summary>
    Public Function GerSurgeryEntryDetail(ByVal SrSlno As String) As Object
        Dim ResDataTable As New DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbCmd As New OleDb.OleDbCommand
        Dim objOleDbCon As New OleDb.OleDbConnection
        Dim strSql As String = ""

        Try
            objOleDbCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleDbCon.Open()
            objOleDbCmd.Connection = objOleDbCon
            strSql += "SELECT SR_SLNO, "
            strSql += "       SRC_TYPE, "
            strSql += "       DO_CODE, "
            ' The doctor display name is the initcapped salutation alias, or 'Dr' when the outer
            ' join finds none, then '. ' and the initcapped name. For example, a null alias with
            ' name 'ABC' gives 'Dr. Abc'.
            strSql += "       (SELECT nvl( INITCAP (SALUTATION.SAC_ALIAS),'Dr') "
            strSql += "               || '. ' "
            strSql += "               || INITCAP (DOCTOR.DOC_NAME) "
            strSql += "          FROM doctor, salutation "
            strSql += "         WHERE DOCTOR.DO_CODE = PATSURGERYRESOURCESDETL.DO_CODE "
            strSql += "               AND DOCTOR.SA_CODE = salutation.SA_CODE(+)) "
            strSql += "          DOC_NAME, "
            strSql += "       (SELECT INITCAP (DOCTOR.SP_CODE) "
            strSql += "          FROM doctor "
            strSql += "         WHERE DOCTOR.DO_CODE = PATSURGERYRESOURCESDETL.DO_CODE) "
            strSql += "          SpecialityCode, "
            ' The speciality name is reached through a nested subquery on the doctor's SP_CODE.
            strSql += "       (SELECT INITCAP (SPECIALITY.SPC_DESC) "
            strSql += "          FROM speciality "
            strSql += "         WHERE SPECIALITY.SP_CODE = "
            strSql += "                  (SELECT DOCTOR.SP_CODE "
            strSql += "                     FROM doctor "
            strSql += "                    WHERE DOCTOR.DO_CODE = PATSURGERYRESOURCESDETL.DO_CODE)) "
            strSql += "          specialityName, "
            strSql += "       NR_SLNO, "
            strSql += "       (SELECT INITCAP (NURSE.NR_NAME) "
            strSql += "          FROM nurse "
            strSql += "         WHERE NURSE.NR_SLNO = PATSURGERYRESOURCESDETL.NR_SLNO) "
            strSql += "          nr_name, "
            strSql += "       EQ_CODE, "
            strSql += "       (SELECT INITCAP (EQUIPMENTS.EQ_NAME) "
            strSql += "          FROM EQUIPMENTS "
            strSql += "         WHERE EQUIPMENTS.EQ_CODE = PATSURGERYRESOURCESDETL.EQ_CODE "
            ' Equipment is matched only within the line's own MH_CODE. The type subquery below
            ' applies the same rule.
            strSql += "               AND EQUIPMENTS.EQC_MHCODE = PATSURGERYRESOURCESDETL.MH_CODE) "
            strSql += "          EQ_NAME, "
            strSql += "       (SELECT INITCAP (EQUIPMENT_TYPES.EQ_TYPE) "
            strSql += "          FROM EQUIPMENTS, equipment_types "
            strSql += "         WHERE     EQUIPMENTS.EQ_CODE = PATSURGERYRESOURCESDETL.EQ_CODE "
            strSql += "               AND EQUIPMENT_TYPES.EQ_TYPE_CODE = EQUIPMENTS.EQ_TYPE_CODE "
            strSql += "               AND EQUIPMENTS.EQC_MHCODE = PATSURGERYRESOURCESDETL.MH_CODE) "
            strSql += "          EQ_TYPE, "
            strSql += "       SRN_ORDER, "
            ' The user name is filled only for active users ('Y') who have no DO_CODE and a
            ' non-zero GRP_KEY; otherwise it is null. There is no 'Dr' default here, so a missing
            ' salutation leaves a leading space.
            strSql += "       (SELECT    INITCAP (SALUTATION.SAC_ALIAS) "
            strSql += "               || ' ' "
            strSql += "               || INITCAP (USERS.USC_NAME) "
            strSql += "          FROM USERS, SALUTATION "
            strSql += "         WHERE     NVL (USC_STATUS, 'N') = 'Y' "
            strSql += "               AND DO_CODE IS NULL "
            strSql += "               AND USERS.SA_CODE = SALUTATION.SA_CODE(+) "
            strSql += "               AND NVL (GRP_KEY, 0) <> 0 "
            strSql += "               AND USERS.US_CODE = PATSURGERYRESOURCESDETL.OT_USCODE) "
            strSql += "          USERNAME, "
            strSql += "       SRD_CREATEDDATE, "
            strSql += "       MH_CODE, "
            ' SRC_RESOURCETYPE is exposed twice with two different DECODE lists. SurgType maps the
            ' surgeon codes and AnesthType maps the anaesthesiologist codes; a null type gives
            ' 'None' in both, and a code outside a list gives null in that column. For example,
            ' 'FIRSTANAS' gives a null SurgType and 'First Anaesthesiologist' as AnesthType.
            ' SternalClosure is 'Yes' only for 'Y'.
            strSql += "       SRC_RESOURCETYPE SurgTypeCode, decode(nvl(SRC_STERNALCLOSURE,''),'Y','Yes','') SternalClosure, "
            strSql += "       DECODE (NVL (SRC_RESOURCETYPE, 'NONE'), "
            strSql += "               'CHEIFSURG', 'Chief Surgeon', "
            strSql += "               'ASTSURG01', 'Assistant Surgeon01', "
            strSql += "               'ASTSURG02', 'Assistant Surgeon02', "
            strSql += "               'ASTSURG03', 'Assistant Surgeon03', "
            strSql += "               'GUSTSURG', 'Guest Surgeon', "
            strSql += "               'NONE', 'None') "
            strSql += "          SurgType, "
            strSql += "       SRC_RESOURCETYPE AnesthTypeCode, "
            strSql += "       DECODE (NVL (SRC_RESOURCETYPE, 'NONE'), "
            strSql += "               'FIRSTANAS', 'First Anaesthesiologist', "
            strSql += "               'SECONDANAS', 'Second Anaesthesiologist', "
            strSql += "               'NONE', 'None') "
            strSql += "          AnesthType, "
            ' The same stored values are aliased under several names for different grid layouts:
            ' SRN_OPPER twice, SRN_GROSS twice and SRN_NETAMOUNT three times. These raw copies can
            ' be null, unlike the NVL versions further on.
            strSql += "       SRN_OPPER anesthPercent, "
            strSql += "       SRN_OPPER Percentage, "
            strSql += "       SRN_GROSS ANESTHPERCENTAMOUNT, "
            strSql += "       SRN_DISPER DicPercent, "
            strSql += "       SRN_DISCOUNT DiscAmount, "
            strSql += "       SRN_GROSS PercentageAmount, "
            strSql += "       SRN_NETAMOUNT Amount, "
            strSql += "       SRN_NETAMOUNT AnesthAmount,SRN_NETAMOUNT, "
            strSql += "       nvl(SRN_COPAYPER,0) SRN_COPAYPER, "
            strSql += "      nvl(SRN_COPAYAMT,0) SRN_COPAYAMT, nvl(SRC_INSURED,'N') SRC_INSURED,"
            strSql += "       OT_USCODE US_CODE, "
            ' The constant columns give every loaded row Saved = 1 and Removed = 0.
            strSql += "       1 Saved, "
            ' SRN_TAXSPLITPER is returned as the stored split divided by SRN_TAXPER, times 100.
            ' For example, a split of 9 with a tax of 18 returns 50. DECODE returns 0 when the tax
            ' percentage is null or zero, which avoids dividing by zero.
            strSql += "       0 Removed ,nvl(SRN_INCENTPER,0) SRN_INCENTPER ,nvl(SRN_DISPER,0) SRN_DISPER,nvl(SRN_DISCOUNT,0) SRN_DISCOUNT,nvl(SRN_GROSS,0) SRN_GROSS,nvl(SRN_OPPER,0) SRN_OPPER,nvl(SRN_ENGAGEDHOURS,0) EQ_EngageDuration , TAX.TXC_DESC TAXDESC,SRC_TAXCODE TAXCODE , SRN_TAXPER  TAXPER , SRN_TOTTAX TOTTAX ,DECODE(NVL(SRN_TAXPER,0),0,0,(NVL(SRN_TAXSPLITPER,0)/NVL(SRN_TAXPER,0))*100) SRN_TAXSPLITPER , SRN_TOTTAXCH TOTTAXCH , SRN_TOTTAXCR TOTTAXCR"
            strSql += "  FROM PATSURGERYRESOURCESDETL , TAX"
            ' One ? binds SrSlno. The outer join on TAX keeps lines with no tax code, leaving
            ' TAXDESC null.
            strSql += " WHERE SR_SLNO = ? AND TAX.TX_CODE(+) = PATSURGERYRESOURCESDETL.SRC_TAXCODE "
            objOleDbCmd.Parameters.AddWithValue("@SrSlno", SrSlno.Trim())

            objOleDbCmd.CommandText = strSql
            Using objOleDbDR As OleDb.OleDbDataReader = objOleDbCmd.ExecuteReader()
                ResDataTable.Load(objOleDbDR)
            End Using
            ' The result is returned as Object, the same as in the header method.
            Return ResDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing marks a logged failure, as in the header method.
            Return Nothing
        Finally
            objOleDbCmd.Dispose()
            objOleDbCon.Dispose()
        End Try
    End Function

#End Region

End Class
