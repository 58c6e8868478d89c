' Backs the blood screening test: two lookups fill pick lists of nurses and dosage descriptions,
' one method saves a screening test, and one reads the haemoglobin limits and related settings.
' InsertScreeningTestInfo first reads the BSC_DISEASEFROMMASTER flag from BLOODBANKPARAMETER, the
' same table GetHemoUpperLowerLimit reads. That flag decides whether disease results go into
' columns of BloodScreeningTests or into BBSCREENDISEASESMAP rows. Each method opens its own OLE
' DB connection from AppSettings and disposes it in Finally. On failure it logs through
' SaveTextToFile and returns Nothing or False instead of throwing. Option Strict Off lets
' ExecuteScalar results be assigned to String and Integer variables without casts.
Option Strict Off
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.IO


Partial Public Class BloodBankDAL


#Region "Blood Screening Test"
  Public Function Bbank_Nurse(ByVal sfilter As String) As DataTable
    Dim appset As New AppSettings
    Dim cmBbank_Nurse As New OleDbCommand
    Dim cnBbank_Nurse As New OleDbConnection
    Dim ssql As String = ""
    Dim dtBank_Nurse As New DataTable
    Try
      cnBbank_Nurse.ConnectionString = appset.GetConnectionString
      cnBbank_Nurse.Open()
      cmBbank_Nurse.Connection = cnBbank_Nurse
      ssql = "Select Distinct Nurse.Nr_Slno, Initcap(Nurse.Nr_Name) Nr_Name From Nurse "
      If sfilter.Length > 0 Then
        ssql += "Where Upper(Nr_Name) Like ? "
        cmBbank_Nurse.Parameters.AddWithValue("@filter", sfilter.ToUpper & "%")
      End If
      ssql += " Order By Nr_Name"
      cmBbank_Nurse.CommandText = ssql
      ' Load drains the reader into the table; the Using closes the reader before the Finally
      ' disposes the command and connection.
      Using drPfieldSource As OleDbDataReader = cmBbank_Nurse.ExecuteReader()
        dtBank_Nurse.Load(drPfieldSource)
      End Using
      Return dtBank_Nurse
    Catch ex As Exception
      ' Logs the method name, the message and the current request's raw URL, then returns Nothing,
      ' so callers must test for Nothing rather than for an empty table.
      appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmBbank_Nurse.Dispose()
      cnBbank_Nurse.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns dose codes and descriptions from dosagemast, optionally limited to descriptions
  ''' starting with sfilter in any case, sorted by description. Filter handling matches Bbank_Nurse:
  ''' "tab" binds as "TAB%", and an empty filter returns every row.
  ''' </summary>
  Public Function Bbank_Dose(ByVal sfilter As String) As DataTable
    Dim appset As New AppSettings
    Dim cmBbank_Dose As New OleDbCommand
    Dim cnBbank_Dose As New OleDbConnection
    Dim ssql As String = ""
    Dim dtBbank_Dose As New DataTable
    Dim sschema As String = ""
    Try
      cnBbank_Dose.ConnectionString = appset.GetConnectionString
      cnBbank_Dose.Open()
      cmBbank_Dose.Connection = cnBbank_Dose
      ' The prefix from GetClinicalUser is joined straight onto the table name with no separator
      ' added, so the prefix has to carry its own, such as a trailing dot. An empty prefix leaves
      ' the bare table name.
      sschema = appset.GetClinicalUser()
      ssql = "select ds_code, dsc_desc from " & sschema & "dosagemast "
      If sfilter.Length > 0 Then
        ssql += "where upper(dsc_desc) like ? "
        cmBbank_Dose.Parameters.AddWithValue("@filter", sfilter.ToUpper & "%")
      End If
      ssql += " order by dsc_desc"
      cmBbank_Dose.CommandText = ssql
      Using drPfieldSource As OleDbDataReader = cmBbank_Dose.ExecuteReader()
        dtBbank_Dose.Load(drPfieldSource)
      End Using
      Return dtBbank_Dose
    Catch ex As Exception
      appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmBbank_Dose.Dispose()
      cnBbank_Dose.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Saves one screening test and its side effects in a single transaction. editCode 0 inserts a
  ''' new BloodScreeningTests row under a freshly computed BST_CODE; editCode above 0 rewrites the
  ''' row with that BST_CODE and MHCODE. The donor's DonorList blood group is written when a group
  ''' is supplied, and when the disease flag is Y the BBSCREENDISEASESMAP rows are rebuilt. Either
  ''' every statement commits and True is returned, or the transaction rolls back and False is
  ''' returned.
  ''' </summary>
  Public Function InsertScreeningTestInfo(ByVal _BloodBankScreeningTestDto As BloodBankScreeningTestDto, ByVal editCode As Integer, ByVal MHCODE As String) As Boolean
    Dim _appSetting As New AppSettings
    Dim nextInfID As Integer
    Dim Query As String = ""
    Dim infId As String = ""
    Dim existingDisease As String
    Dim existingGroup As String
    Dim con As New OleDbConnection()
    Dim cmdSql As New OleDbCommand()
    Dim SqlTrans As OleDbTransaction
    ' Opening the connection and starting the transaction happen before the Try, so a failure here
    ' reaches the caller as an exception rather than as a False result.
    con.ConnectionString = _appSetting.GetConnectionString()
    con.Open()
    cmdSql.Connection = con
    ' Every later statement reuses cmdSql, which is enlisted here, so all reads and writes below
    ' run inside this one transaction.
    SqlTrans = con.BeginTransaction
    cmdSql.Transaction = SqlTrans
    Try
      Query = ""

      ' The flag picks the branches below. "N" writes the eight extra columns BST_ABNORMALHEMO
      ' through BST_VDRL straight into BloodScreeningTests, and any other value leaves them out.
      ' Only "Y", compared after trimming, later stores diseases in BBSCREENDISEASESMAP. A value
      ' that is neither stores those results in neither place.
      Query = " SELECT BSC_DISEASEFROMMASTER "
      Query += " from BLOODBANKPARAMETER"

      cmdSql.CommandText = Query
      existingDisease = cmdSql.ExecuteScalar()

      ' editCode above 0 updates and exactly 0 inserts. A negative value matches neither branch
      ' and reaches the shared ExecuteNonQuery below with Query still empty.
      If editCode > 0 Then

        If Len(_BloodBankScreeningTestDto.BloodGroup) > 0 Then
          ' The parameter collection is still empty here because the flag query bound none;
          ' DonorID fills the first ? and MHCODE the second.
          Query = "select NVL(DNC_GROUP,'  ') BloodGroup from DonorList where DNC_CODE= ? and MH_CODE=? "
          cmdSql.CommandText = Query
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.DonorID, ""))
          cmdSql.Parameters.AddWithValue("?", If(MHCODE, ""))
          existingGroup = cmdSql.ExecuteScalar()

          If Len(existingGroup) <= 0 Then
            Query = "update DonorList set DNC_GROUP=?, BGC_NAME=?, BGC_RHTYPE=? where DNC_CODE= ? and MH_CODE=? "
            cmdSql.CommandText = Query
            ' Clear drops the two lookup parameters. OLE DB matches values to ? marks purely by
            ' order, so the AddWithValue calls must follow the order of the marks in the
            ' statement: group, name, RH type, donor, MHCODE.
            cmdSql.Parameters.Clear()
            cmdSql.Parameters.AddWithValue("?", _BloodBankScreeningTestDto.BloodGroup.Trim())
            cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.NameBloodGroup, ""))
            cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.RHtypeBloodGroup, ""))
            cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.DonorID, ""))
            cmdSql.Parameters.AddWithValue("?", If(MHCODE, ""))
            cmdSql.ExecuteNonQuery()
          End If
          Query = ""
        End If

        ' Starts the main statement's parameter list from empty, whether or not the blood-group
        ' block ran. In both update forms each AddWithValue sits right after the fragment that
        ' adds its ?, which keeps the positional order; a new column needs its text and its value
        ' added together at the same point.
        cmdSql.Parameters.Clear()
        If existingDisease = "N" Then

          Query = "update BloodScreeningTests set "
          Query = Query & "BST_DONORID=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.DonorID, ""))
          Query = Query & "BST_WEIGHTONTEST=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.WeightONScreening, ""))
          ' MaxBloodDrown and HemoglobinLevel are written into the statement as text, not bound,
          ' so their string form must read as a SQL number. Values 350 and 12.5 give
          ' BST_MAXBLOODDRAWN=350, BST_HEMOGLOBIN=12.5.
          Query = Query & "BST_MAXBLOODDRAWN=" & _BloodBankScreeningTestDto.MaxBloodDrown & ", "
          Query = Query & "BST_HEMOGLOBIN=" & _BloodBankScreeningTestDto.HemoglobinLevel & ", "
          Query = Query & "BST_MINUSA=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusA, ""))
          Query = Query & "BST_MINUSAB=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusAB, ""))
          Query = Query & "BST_AC=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AC, ""))
          Query = Query & "BST_ANTIH=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AntiH, ""))
          Query = Query & "BST_MINUSB=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusB, ""))
          Query = Query & "BST_BC=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.BC, ""))
          Query = Query & "BST_MINUSD=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusD, ""))
          Query = Query & "BST_LECTIN=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Lectin, ""))
          Query = Query & "BST_OC=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.OC, ""))
          Query = Query & "BST_SC=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.SC, ""))
          Query = Query & "BST_ABNORMALHEMO=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AbnormalHemoglobin, ""))
          Query = Query & "BST_ANTIHIV=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.antiHIV, ""))
          Query = Query & "BST_HBSAG=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.HBSAG, ""))
          Query = Query & "BST_HCV=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.HCV, ""))
          Query = Query & "BST_PRESSUREVARIANCE=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.HighlowBP, ""))
          Query = Query & "BST_IRREGUDANTB=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.IrregundantB, ""))
          Query = Query & "BST_MP=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.MP, ""))
          Query = Query & "BST_VDRL=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.VDRL, ""))
          Query = Query & "BST_RECSTATUS=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.RecommendedStatus, ""))
          Query = Query & "BST_REASON=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Reason, ""))
          Query = Query & "BST_LABTECHCODE=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.LabTech, ""))
          Query = Query & "BBNM_PULSE=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.pulse, ""))
          Query = Query & "BBNM_TEMPRATURE=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.temperature, ""))
          Query = Query & "BBNM_SBP=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.sbp, ""))
          Query = Query & "BBNM_DBP=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.dbp, ""))
          Query = Query & "BBCM_ReactionStatus=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.ReactionStatus, ""))
          Query = Query & "BBCM_Reaction=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Reactions, ""))
          ' The date part comes from ScreeningDate, formatted dd/MM/yyyy with the invariant
          ' culture. The time part is the server clock at save time, so each edit also replaces
          ' the stored time of day. to_date parses the pair with the matching mask 'dd/MM/yyyy
          ' hh24:mi:ss'.
          Query = Query & "BST_SCREENINGDATE=to_date('" & _BloodBankScreeningTestDto.ScreeningDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
          Query = Query & "BST_REMARKS=? "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Remarks, ""))
          ' BST_CODE is compared as a quoted string, so editCode 42 yields BST_CODE = '42'. MHCODE
          ' binds to the last ?, so it must stay the final parameter added.
          Query = Query & " where (BST_CODE = '" & editCode & "') and MH_CODE=?"
          cmdSql.Parameters.AddWithValue("?", If(MHCODE, ""))

        Else

          ' This is the same update as the branch above without the eight columns BST_ABNORMALHEMO
          ' through BST_VDRL. A column added to the shared part has to be added in both branches.
          Query = "update BloodScreeningTests set "
          Query = Query & "BST_DONORID=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.DonorID, ""))
          Query = Query & "BST_WEIGHTONTEST=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.WeightONScreening, ""))
          Query = Query & "BST_MAXBLOODDRAWN=" & _BloodBankScreeningTestDto.MaxBloodDrown & ", "
          Query = Query & "BST_HEMOGLOBIN=" & _BloodBankScreeningTestDto.HemoglobinLevel & ", "
          Query = Query & "BST_MINUSA=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusA, ""))
          Query = Query & "BST_MINUSAB=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusAB, ""))
          Query = Query & "BST_AC=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AC, ""))
          Query = Query & "BST_ANTIH=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AntiH, ""))
          Query = Query & "BST_MINUSB=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusB, ""))
          Query = Query & "BST_BC=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.BC, ""))
          Query = Query & "BST_MINUSD=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusD, ""))
          Query = Query & "BST_LECTIN=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Lectin, ""))
          Query = Query & "BST_OC=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.OC, ""))
          Query = Query & "BST_SC=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.SC, ""))
          Query = Query & "BST_RECSTATUS=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.RecommendedStatus, ""))
          Query = Query & "BST_REASON=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Reason, ""))
          Query = Query & "BST_LABTECHCODE=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.LabTech, ""))
          Query = Query & "BBNM_PULSE=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.pulse, ""))
          Query = Query & "BBNM_TEMPRATURE=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.temperature, ""))
          Query = Query & "BBNM_SBP=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.sbp, ""))
          Query = Query & "BBNM_DBP=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.dbp, ""))
          Query = Query & "BBCM_ReactionStatus=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.ReactionStatus, ""))
          Query = Query & "BBCM_Reaction=?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Reactions, ""))
          Query = Query & "BST_SCREENINGDATE=to_date('" & _BloodBankScreeningTestDto.ScreeningDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
          Query = Query & "BST_REMARKS=? "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Remarks, ""))
          Query = Query & " where (BST_CODE = '" & editCode & "') and MH_CODE=?"
          cmdSql.Parameters.AddWithValue("?", If(MHCODE, ""))

        End If

      ElseIf editCode = 0 Then
        ' The exclusive lock is held until the Commit or Rollback below. Two concurrent saves
        ' therefore cannot read the same maximum and produce the same code, and other writers to
        ' the table wait for the whole transaction.
        cmdSql.CommandText = "lock table BloodScreeningTests in exclusive mode"
        cmdSql.ExecuteNonQuery()
        ' to_number turns BST_CODE into a number before MAX: stored codes '2' and '10' give 11,
        ' where a text maximum would pick '2'. An empty table gives nvl(null,0)+1 = 1. A
        ' non-numeric code makes to_number fail, and the save rolls back.
        Query = "select (nvl(max(to_number(BST_CODE)),0)+1) NextID from BloodScreeningTests "
        cmdSql.CommandText = Query
        ' Option Strict Off converts the numeric scalar to Integer implicitly.
        nextInfID = cmdSql.ExecuteScalar()
        Query = ""

        If existingDisease = "N" Then
          ' The column list and the values list must stay aligned one to one. Here
          ' BST_PRESSUREVARIANCE comes before BST_HBSAG and BST_HCV, and the values follow that
          ' order with HighlowBP, HBSAG, HCV.
          Query = "insert into BloodScreeningTests(BST_CODE,BST_DONORID,BST_WEIGHTONTEST,BST_MAXBLOODDRAWN,BST_HEMOGLOBIN,BST_MINUSA,BST_MINUSAB,BST_AC,BST_ANTIH,"
          Query = Query & "BST_MINUSB,BST_BC,BST_MINUSD,BST_LECTIN,BST_OC,BST_SC,BST_ABNORMALHEMO,BST_ANTIHIV,BST_PRESSUREVARIANCE,BST_HBSAG,BST_HCV,BST_IRREGUDANTB,BST_MP,BST_VDRL,"
          Query = Query & "BST_RECSTATUS,BST_REASON,BST_LABTECHCODE,BBNM_PULSE,BBNM_TEMPRATURE,BBNM_SBP,BBNM_DBP,BBCM_ReactionStatus,BBCM_Reaction,BST_SCREENINGDATE,BST_REMARKS,MH_CODE,BST_USERCODE) values("
          ' The new code goes in as a quoted literal, not a parameter, so it takes no place in the
          ' positional list; the first ? is DonorID.
          Query = Query & "'" & nextInfID & "', "
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.DonorID, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.WeightONScreening, ""))
          Query = Query & "" & _BloodBankScreeningTestDto.MaxBloodDrown & ", "
          Query = Query & "" & _BloodBankScreeningTestDto.HemoglobinLevel & ", "
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusA, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusAB, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AC, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AntiH, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusB, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.BC, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusD, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Lectin, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.OC, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.SC, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AbnormalHemoglobin, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.antiHIV, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.HighlowBP, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.HBSAG, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.HCV, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.IrregundantB, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.MP, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.VDRL, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.RecommendedStatus, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Reason, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.LabTech, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.pulse, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.temperature, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.sbp, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.dbp, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.ReactionStatus, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Reactions, ""))
          Query = Query & "to_date('" & _BloodBankScreeningTestDto.ScreeningDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Remarks, ""))
          Query = Query & "?, "
          ' MHCODE and User fill the last two columns, MH_CODE and BST_USERCODE.
          cmdSql.Parameters.AddWithValue("?", If(MHCODE, ""))
          Query = Query & "?)"
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.User, ""))


        Else

          ' This insert leaves out the eight disease columns; its column list and values must also
          ' stay aligned one to one.
          Query = "insert into BloodScreeningTests(BST_CODE,BST_DONORID,BST_WEIGHTONTEST,BST_MAXBLOODDRAWN,BST_HEMOGLOBIN,BST_MINUSA,BST_MINUSAB,BST_AC,BST_ANTIH,"
          Query = Query & "BST_MINUSB,BST_BC,BST_MINUSD,BST_LECTIN,BST_OC,BST_SC,"
          Query = Query & "BST_RECSTATUS,BST_REASON,BST_LABTECHCODE,BBNM_PULSE,BBNM_TEMPRATURE,BBNM_SBP,BBNM_DBP,BBCM_ReactionStatus,BBCM_Reaction,BST_SCREENINGDATE,BST_REMARKS,MH_CODE,BST_USERCODE) values("
          Query = Query & "'" & nextInfID & "', "
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.DonorID, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.WeightONScreening, ""))
          Query = Query & "" & _BloodBankScreeningTestDto.MaxBloodDrown & ", "
          Query = Query & "" & _BloodBankScreeningTestDto.HemoglobinLevel & ", "
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusA, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusAB, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AC, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.AntiH, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusB, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.BC, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.minusD, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Lectin, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.OC, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.SC, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.RecommendedStatus, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Reason, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.LabTech, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.pulse, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.temperature, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.sbp, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.dbp, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.ReactionStatus, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Reactions, ""))
          Query = Query & "to_date('" & _BloodBankScreeningTestDto.ScreeningDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.Remarks, ""))
          Query = Query & "?, "
          cmdSql.Parameters.AddWithValue("?", If(MHCODE, ""))
          Query = Query & "?)"
          cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.User, ""))
        End If
      End If

      ' Runs whichever insert or update was built above, with its parameters still in the
      ' collection.
      cmdSql.CommandText = Query
      cmdSql.ExecuteNonQuery()

      ' Runs for inserts and updates alike whenever a group is given. A Nothing group equals "" in
      ' VB and Len(Nothing) is 0, so it is skipped. A group of only spaces passes the <> "" test
      ' and stores an empty trimmed group.
      If _BloodBankScreeningTestDto.BloodGroup <> "" Or Trim(Len(_BloodBankScreeningTestDto.BloodGroup)) > 0 Then
        Query = "update DonorList set DNC_GROUP=?, BGC_NAME=?, BGC_RHTYPE=? where DNC_CODE= ? and MH_CODE=? "
        cmdSql.CommandText = Query
        cmdSql.Parameters.Clear()
        cmdSql.Parameters.AddWithValue("?", _BloodBankScreeningTestDto.BloodGroup.Trim())
        cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.NameBloodGroup, ""))
        cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.RHtypeBloodGroup, ""))
        cmdSql.Parameters.AddWithValue("?", If(_BloodBankScreeningTestDto.DonorID, ""))
        cmdSql.Parameters.AddWithValue("?", If(MHCODE, ""))
        cmdSql.ExecuteNonQuery()
      End If

      ' Only a trimmed "Y" rebuilds the disease map. Clearing first keeps leftover blood-group
      ' values from being sent with the delete and inserts that follow.
      If Trim(existingDisease) = "Y" Then 'update infection
        cmdSql.Parameters.Clear()
        ' InfNames must not be Nothing, because Count would throw and roll back the whole save.
        ' With entries, an edit first deletes every map row for the code, then one row per
        ' BloodInfectionDTO is inserted. For example, editCode 7 with two entries deletes the old
        ' rows for '7' and inserts one row for 7 with each entry's BIC_CODE.
        If _BloodBankScreeningTestDto.InfNames.Count > 0 Then
          If editCode > 0 Then
            Query = "Delete BBSCREENDISEASESMAP where BST_CODE = '" & editCode & "'"
            cmdSql.CommandText = Query
            cmdSql.ExecuteNonQuery()
            infId = editCode
          Else
            ' A new test's map rows use the code just computed under the table lock.
            infId = nextInfID.ToString
          End If

          For Each _BloodInfectionDTO As BloodInfectionDTO In _BloodBankScreeningTestDto.InfNames

            Query = "INSERT INTO BBSCREENDISEASESMAP(BST_CODE , "
            Query = Query & "    BIC_CODE  "
            Query = Query & "   ) "
            Query = Query & "  VALUES ( "
            ' The code goes in as literal text. Only BIC_CODE is bound, and the Clear inside the
            ' loop leaves exactly one parameter per insert.
            Query = Query & " " & infId.Trim & ", "
            Query = Query & " ?) "
            cmdSql.CommandText = Query
            cmdSql.Parameters.Clear()
            cmdSql.Parameters.AddWithValue("?", If(_BloodInfectionDTO.BIC_CODE, ""))
            cmdSql.ExecuteNonQuery()

          Next
        Else

          ' An empty list on edit deletes every map row for the test, so removing all diseases in
          ' the caller removes them here too. A new test with an empty list writes no map rows.
          If editCode > 0 Then
            Query = "Delete BBSCREENDISEASESMAP where BST_CODE = '" & editCode & "'"
            cmdSql.CommandText = Query
            cmdSql.ExecuteNonQuery()
          End If
        End If
      End If

      ' Commit makes the DonorList change, the test row and the map rows visible together, and
      ' releases the table lock taken on insert.
      SqlTrans.Commit()
      con.Close()
      Return True
    Catch ex As Exception
      _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      ' Rollback undoes every statement run so far, including the DonorList updates, and releases
      ' the lock. The caller learns of the failure only through the False result.
      SqlTrans.Rollback()
      Return False
    Finally
      cmdSql.Dispose()
      con.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns BLOODBANKPARAMETER's lower and upper haemoglobin values, aliased HemoLowerLimit and
  ''' HemoUpperLimit, together with MW45TO55BV, MWABOVE55BV and FWABOVE45BV. No Where clause is
  ''' applied, so every parameter row comes back. InsertScreeningTestInfo reads its flag from the
  ''' same table through ExecuteScalar, which takes only the first row.
  ''' </summary>
  Public Function GetHemoUpperLowerLimit() As DataTable
    Dim appset As New AppSettings
    Dim cmHemoUpperLowerLimit As New OleDbCommand
    Dim cnHemoUpperLowerLimit As New OleDbConnection
    Dim ssql As String = ""
    Dim dtHemoUpperLowerLimit As New DataTable

    Try
      cnHemoUpperLowerLimit.ConnectionString = appset.GetConnectionString
      cnHemoUpperLowerLimit.Open()
      cmHemoUpperLowerLimit.Connection = cnHemoUpperLowerLimit
      ssql = "select BSN_HAEMO HemoLowerLimit, BSN_HAEMO_UPPER HemoUpperLimit, MW45TO55BV, MWABOVE55BV, FWABOVE45BV from BLOODBANKPARAMETER"
      cmHemoUpperLowerLimit.CommandText = ssql
      Using drPfieldSource As OleDbDataReader = cmHemoUpperLowerLimit.ExecuteReader()
        dtHemoUpperLowerLimit.Load(drPfieldSource)
      End Using
      Return dtHemoUpperLowerLimit
    Catch ex As Exception
      appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmHemoUpperLowerLimit.Dispose()
      cnHemoUpperLowerLimit.Dispose()
    End Try
  End Function
#End Region

End Class
