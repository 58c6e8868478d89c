' Reads and writes medication error incident records in the MEDICATIONERRFORM table through OLE
' DB. It also lists the medicines a patient has been billed for or had requested, so a form can
' pick one. Each public method sets the connection string from AppSettings, opens a connection,
' and builds SQL text with positional ? placeholders. It binds values through AddParameter in the
' same order as those placeholders, then runs the statement. GetMedication, SaveMedicationError
' and the two search methods share the connection and command fields, while Getslno and
' getserialno open their own. Every public method catches its exception, logs it with the request
' URL through SaveTextToFile, and returns Nothing, an empty string or False instead of rethrowing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Globalization
Public Class NSMedicationErrorFormDAL

#Region "Private Fields."
    ''' <summary>
    ''' Supplies the connection string, the clinical user value put into the search queries, and the
    ''' error log writer used by every catch block.
    ''' </summary>
    Private _appSetting As New AppSettings
    ''' <summary>
    ''' Shared by GetMedication, SaveMedicationError, Getmedicationsearch and
    ''' Getmedicationsearchload; each of them assigns the connection string, opens it and disposes
    ''' it in its Finally block.
    ''' </summary>
    Private _sqlCon As New OleDbConnection
    ''' <summary>
    ''' Shared command whose Parameters collection is cleared at the start of each method that uses
    ''' it, because OLE DB binds ? placeholders by position and leftover values would shift every
    ''' binding.
    ''' </summary>
    Private _oleDbCommand As New OleDbCommand
    Private _genFunction As New ClassDbFunctions
    ''' <summary>
    ''' Set only by SaveMedicationError; it stays Nothing until BeginTransaction runs, which is why
    ''' the rollback in that method checks for Nothing first.
    ''' </summary>
    Private _oleDbTrans As OleDbTransaction
    Private _dt As New DataTable
#End Region

#Region "Medication details based on Patient Number"
    ''' <summary>
    ''' Returns medicine description and item code pairs for a patient, gathered from billing detail
    ''' lines and from drug request lines, optionally narrowed by a search word; a patient with no
    ''' matches gives an empty table, and any error gives Nothing.
    ''' </summary>
    Public Function GetMedication(ByVal patno As String, Optional MedWord As String = "") As DataTable
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            _oleDbCommand.Parameters.Clear()

            strQuery = strQuery & "SELECT medicine, "
            strQuery = strQuery & "  itcode "
            strQuery = strQuery & "FROM "
            ' Each branch is DISTINCT on its own, but UNION ALL keeps repeats across branches, so
            ' a medicine that was both billed and requested appears twice in the result.
            strQuery = strQuery & "  (SELECT distinct meddesc.itc_desc medicine, "
            strQuery = strQuery & "    meddesc.it_code itcode "
            strQuery = strQuery & "  FROM meddesc, "
            strQuery = strQuery & "    pbillmast, "
            strQuery = strQuery & "    pbilldetl "
            strQuery = strQuery & "  WHERE pbillmast.bmc_slno = pbilldetl.bmc_slno "
            strQuery = strQuery & "  AND meddesc.it_code      = pbilldetl.it_code "
            ' In this branch the LIKE placeholder comes before pt_no, so the search word is bound
            ' first; in the second branch the order is reversed. For MedWord "para" the bindings
            ' are "%PARA%", patno, patno, "%PARA%", four values for four placeholders; a blank
            ' MedWord binds only patno twice.
            If MedWord.Trim().Length > 0 Then
                strQuery = strQuery + " AND meddesc.itc_desc Like ? "
                ' The word is upper-cased and wrapped in % wildcards so it matches anywhere inside
                ' itc_desc rather than only at the start.
                AddParameter(_oleDbCommand, "%" + MedWord.ToUpper() + "%")
            End If
            strQuery = strQuery & "  AND pbillmast.pt_no      = ? "
            AddParameter(_oleDbCommand, patno)
            strQuery = strQuery & "  UNION ALL "
            strQuery = strQuery & "  SELECT distinct meddesc.itc_desc medicine, "
            strQuery = strQuery & "    meddesc.it_code itcode "
            strQuery = strQuery & "  FROM meddesc, "
            strQuery = strQuery & "    patdrgreqmst, "
            strQuery = strQuery & "    patdrgreqdet "
            strQuery = strQuery & "  WHERE patdrgreqdet.dr_slno = patdrgreqmst.dr_slno "
            strQuery = strQuery & "  AND meddesc.it_code        = patdrgreqdet.it_code "
            strQuery = strQuery & "  AND patdrgreqmst.pt_no     = ? "
            AddParameter(_oleDbCommand, patno)
            If MedWord.Trim().Length > 0 Then
                strQuery = strQuery + " AND meddesc.itc_desc Like ? "
                AddParameter(_oleDbCommand, "%" + MedWord.ToUpper() + "%")
            End If
            ' Closes the derived table, so the ORDER BY sorts the combined rows of both branches
            ' by the medicine alias.
            strQuery = strQuery & "  )"
            strQuery = strQuery + " ORDER BY MEDICINE ASC"

            _oleDbCommand.CommandText = strQuery
            ' DataTable.Load reads every row before the Using block closes the reader, so the
            ' table stays usable after the connection closes.
            Using odr As OleDbDataReader = _oleDbCommand.ExecuteReader
                dt.Load(odr)
            End Using
            ' Reached only on success; the Finally block disposes the command and connection on
            ' both the success and error paths.
            _sqlCon.Close()
            Return dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Generate SerialNumber"

    ''' <summary>
    ''' Produces the next serial number as one more than the highest MEN_SLNO in the table, on a
    ''' connection of its own separate from the shared field. NVL turns the MAX of an empty table
    ''' into 0, so the first record gets "1"; if the highest is 41 the result is "42".
    ''' </summary>
    Public Function Getslno() As String

        Dim strQuery As String = ""
        Dim Sl As String = ""
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            strQuery = "SELECT NVL(MAX(MEN_SLNO),0)+1 MaxSlNo FROM MEDICATIONERRFORM"

            _oleDbCommand.CommandText = strQuery
            ' ExecuteScalar returns the single computed value from the MaxSlNo column, which CStr
            ' turns into text for the caller.
            Sl = CStr(_oleDbCommand.ExecuteScalar())

            Return Sl
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Save and Update Medication Details"
    ''' <summary>
    ''' Mode "S" inserts a new record and mode "E" updates the record matching MEN_SLNO; any other
    ''' mode runs no statement but still commits and returns True. Returns True after a successful
    ''' commit, and False after rolling back and logging an exception.
    ''' </summary>
    Public Function SaveMedicationError(ByVal MedicationError As MedicationErrorFormDto, Optional ByVal mode As String = "") As Boolean
        Dim strQuery As String = ""
        Dim result As Boolean = False
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            _oleDbCommand.Parameters.Clear()
            ' The transaction is opened before the mode check and attached to the command, because
            ' OLE DB needs the command's Transaction set while the connection has one pending.
            _oleDbTrans = _sqlCon.BeginTransaction()
            _oleDbCommand.Transaction = _oleDbTrans
            '================================== Saving ==================================== 
            If mode = "S" Then
                With MedicationError
                    If result Then
                        Dim sano As String
                        sano = Getslno()
                        .MEN_SLNO = sano
                    End If
                    ' The insert lists 27 columns but binds 26 values; MED_EDDATE is filled from
                    ' SYSDATE, so the edit time comes from the database clock rather than the
                    ' caller. MEN_SLNO is bound from the DTO as the caller set it.
                    strQuery += "INSERT "
                    strQuery += "INTO ""MEDICATIONERRFORM"" "
                    strQuery += "  ( "
                    strQuery += "    ""MEN_SLNO"", "
                    strQuery += "    ""PT_NO"", "
                    strQuery += "    ""IP_NO"", "
                    strQuery += "    ""MED_INCIDATE"", "
                    strQuery += "    ""IT_CODE"", "
                    strQuery += "    ""MEC_DOSE"", "
                    strQuery += "    ""DS_CODE"", "
                    strQuery += "    ""MEC_ROUTE"", "
                    strQuery += "    ""MEC_ROUTEOTHER"", "
                    strQuery += "    ""MEC_AEWRONGPAT"", "
                    strQuery += "    ""MEC_AEWRONGMED"", "
                    strQuery += "    ""MEC_AEWRONGDOSE"", "
                    strQuery += "    ""MEC_AEWRONGTIME"", "
                    strQuery += "    ""MEC_AEWRONGROUTE"", "
                    strQuery += "    ""MEC_TRANSVERROR"", "
                    strQuery += "    ""MEC_TEPRESCERROR"", "
                    strQuery += "    ""MEC_TEDISPENERROR"", "
                    strQuery += "    ""MEC_TEOTHERS"", "
                    strQuery += "    ""MEC_OCNEARMISS"", "
                    strQuery += "    ""MEC_OUADVEVENT"", "
                    strQuery += "    ""MEC_OUSENTEVENT"", "
                    strQuery += "    ""MEC_DESCRINCIDENT"", "
                    strQuery += "    ""MEC_IMMEDACTION"" , "
                    strQuery += "    ""MEC_ROUTECASANAL"", "
                    strQuery += "    ""MEC_PRVENTACTION"", "
                    strQuery += "    ""US_CODE"", "
                    strQuery += "    ""MED_EDDATE"" "
                    strQuery += "  ) "
                    strQuery += "  VALUES "
                    strQuery += "  ( "
                    ' Each placeholder is followed at once by its AddParameter call, so adding or
                    ' removing a column means changing the column list, the placeholder and the
                    ' binding at the same position.
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEN_SLNO)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .PT_NO)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .IP_NO)
                    ' The DTO date is written as day/month/year text with the invariant culture,
                    ' and to_date parses it with the matching pattern, so the stored date does not
                    ' depend on the server's culture; the two patterns must change together.
                    strQuery += "    to_date(?,'dd/MM/yyyy'),    "
                    AddParameter(_oleDbCommand, .MED_INCIDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .IT_CODE)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_DOSE)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .DS_CODE)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_ROUTE)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_ROUTEOTHER)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_AEWRONGPAT)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_AEWRONGMED)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_AEWRONGDOSE)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_AEWRONGTIME)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_AEWRONGROUTE)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_TRANSVERROR)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_TEPRESCERROR)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_TEDISPENERROR)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_TEOTHERS)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_OCNEARMISS)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_OUADVEVENT)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_OUSENTEVENT)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_DESCRINCIDENT)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_IMMEDACTION)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_ROUTECASANAL)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .MEC_PRVENTACTION)
                    strQuery += "    ?, "
                    AddParameter(_oleDbCommand, .US_CODE)
                    strQuery += "   SYSDATE "
                    strQuery += "  )"
                    _oleDbCommand.CommandText = strQuery
                    ' ExecuteNonQuery's affected row count is converted to Boolean, nonzero
                    ' becoming True; the method's return value below does not use it.
                    result = (_oleDbCommand.ExecuteNonQuery())
                End With

            ElseIf mode = "E" Then
                '==========================UPDATE ======================================== 
                With MedicationError
                    ' The statement has 22 SET placeholders followed by MEN_SLNO in the WHERE
                    ' clause, bound below in exactly that order for 23 values. PT_NO, IP_NO,
                    ' US_CODE and MED_EDDATE are left unchanged. If no row has that serial, zero
                    ' rows change and the method still commits and returns True.
                    strQuery = strQuery & "UPDATE ""MEDICATIONERRFORM"" SET ""MED_INCIDATE"" = to_date(?,'dd/MM/yyyy'), ""IT_CODE"" =?," & _
                    " ""MEC_DOSE"" = ?, ""DS_CODE"" = ?, ""MEC_ROUTE"" = ?, " & _
                    " ""MEC_ROUTEOTHER"" = ? ,""MEC_AEWRONGPAT"" = ?, ""MEC_AEWRONGMED"" = ?, " & _
                    " ""MEC_AEWRONGDOSE"" = ?,""MEC_AEWRONGTIME"" = ?, ""MEC_AEWRONGROUTE"" = ?, " & _
                    " ""MEC_TRANSVERROR"" = ?,""MEC_TEPRESCERROR"" = ?, ""MEC_TEDISPENERROR"" = ?,  " & _
                    " ""MEC_TEOTHERS"" = ?,""MEC_OCNEARMISS""= ?,""MEC_OUADVEVENT"" = ? ," & _
                    " ""MEC_OUSENTEVENT"" = ?,""MEC_DESCRINCIDENT"" = ? ,""MEC_IMMEDACTION"" = ?,  " & _
                    " ""MEC_ROUTECASANAL"" = ?,""MEC_PRVENTACTION""= ? where ""MEN_SLNO"" = ? "
                    AddParameter(_oleDbCommand, .MED_INCIDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    AddParameter(_oleDbCommand, .IT_CODE)
                    AddParameter(_oleDbCommand, .MEC_DOSE)
                    AddParameter(_oleDbCommand, .DS_CODE)
                    AddParameter(_oleDbCommand, .MEC_ROUTE)
                    AddParameter(_oleDbCommand, .MEC_ROUTEOTHER)
                    AddParameter(_oleDbCommand, .MEC_AEWRONGPAT)
                    AddParameter(_oleDbCommand, .MEC_AEWRONGMED)
                    AddParameter(_oleDbCommand, .MEC_AEWRONGDOSE)
                    AddParameter(_oleDbCommand, .MEC_AEWRONGTIME)
                    AddParameter(_oleDbCommand, .MEC_AEWRONGROUTE)
                    AddParameter(_oleDbCommand, .MEC_TRANSVERROR)
                    AddParameter(_oleDbCommand, .MEC_TEPRESCERROR)
                    AddParameter(_oleDbCommand, .MEC_TEDISPENERROR)
                    AddParameter(_oleDbCommand, .MEC_TEOTHERS)
                    AddParameter(_oleDbCommand, .MEC_OCNEARMISS)
                    AddParameter(_oleDbCommand, .MEC_OUADVEVENT)
                    AddParameter(_oleDbCommand, .MEC_OUSENTEVENT)
                    AddParameter(_oleDbCommand, .MEC_DESCRINCIDENT)
                    AddParameter(_oleDbCommand, .MEC_IMMEDACTION)
                    AddParameter(_oleDbCommand, .MEC_ROUTECASANAL)
                    AddParameter(_oleDbCommand, .MEC_PRVENTACTION)
                    ' Bound last because the WHERE placeholder is the last ? in the statement
                    ' text.
                    AddParameter(_oleDbCommand, .MEN_SLNO)
                    _oleDbCommand.CommandText = strQuery
                    result = (_oleDbCommand.ExecuteNonQuery())

                End With

            End If
            ' Reached only when the chosen statement ran without an exception, so the insert or
            ' update becomes permanent here.
            _oleDbTrans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            ' Undoes any uncommitted change; the Nothing check covers failures that happen before
            ' BeginTransaction, such as a failed Open.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            ' The log entry joins the class name, the method name, the exception message and the
            ' current request's raw URL, and passes the exception itself along.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "search"
    ''' <summary>
    ''' Returns every medication error form for a patient number, with the medicine description and
    ''' the dosage alias. The inner joins leave out any form whose IT_CODE has no meddesc row or
    ''' whose DS_CODE has no dosagemast row.
    ''' </summary>
    Public Function Getmedicationsearch(ByVal PTNO As String) As DataTable
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim clinicaluser As String = ""
        Try
            ' This value is concatenated directly in front of the dosagemast name in the FROM
            ' clause rather than bound as a parameter, so which table is read depends on that
            ' setting.
            clinicaluser = _appSetting.GetClinicalUser()
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            _oleDbCommand.Parameters.Clear()
            strQuery = strQuery & "SELECT medicationerrform.MEN_SLNO, "
            strQuery = strQuery & "  medicationerrform.PT_NO, "
            strQuery = strQuery & "  medicationerrform.IP_NO, "
            strQuery = strQuery & "  medicationerrform.MED_INCIDATE, "
            strQuery = strQuery & "  medicationerrform.IT_CODE, "
            strQuery = strQuery & "  meddesc.itc_desc, "
            strQuery = strQuery & "  medicationerrform.MEC_DOSE, "
            strQuery = strQuery & "  medicationerrform.DS_CODE, "
            strQuery = strQuery & "  DSC_ALIAS, "
            ' DECODE turns the stored route letters I, T, L and O into readable labels; any other
            ' code, including NULL, comes back as NULL. The alias keeps the column name MEC_ROUTE.
            strQuery = strQuery & "  DECODE(medicationerrform.MEC_ROUTE, 'I','Injectable','T','Tablet/Capsule','L','Liquid','O','Ointment/Cream')MEC_ROUTE, "
            strQuery = strQuery & "  medicationerrform.MEC_ROUTEOTHER, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGPAT, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGMED, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGDOSE, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGTIME, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGROUTE, "
            strQuery = strQuery & "  medicationerrform.MEC_TRANSVERROR, "
            strQuery = strQuery & "  medicationerrform.MEC_TEPRESCERROR, "
            strQuery = strQuery & "  medicationerrform.MEC_TEDISPENERROR, "
            strQuery = strQuery & "  medicationerrform.MEC_TEOTHERS, "
            strQuery = strQuery & "  medicationerrform.MEC_OCNEARMISS, "
            strQuery = strQuery & "  medicationerrform.MEC_OUADVEVENT, "
            strQuery = strQuery & "  medicationerrform.MEC_OUSENTEVENT, "
            strQuery = strQuery & "  medicationerrform.MEC_DESCRINCIDENT, "
            strQuery = strQuery & "  medicationerrform.MEC_IMMEDACTION, "
            strQuery = strQuery & "  medicationerrform.MEC_ROUTECASANAL, "
            strQuery = strQuery & "  medicationerrform.MEC_PRVENTACTION, "
            strQuery = strQuery & "  medicationerrform.US_CODE, "
            ' MED_INCIDATE and MED_EDDATE come back as date values here, unlike the load query,
            ' which returns the incident date as text.
            strQuery = strQuery & "  medicationerrform.MED_EDDATE "
            strQuery = strQuery & "FROM medicationerrform, "
            strQuery = strQuery & "  meddesc, "
            strQuery = strQuery & clinicaluser & "dosagemast "
            strQuery = strQuery & "WHERE medicationerrform.IT_CODE = meddesc.IT_CODE "
            strQuery = strQuery & "AND dosagemast.DS_CODE = medicationerrform.DS_CODE "
            strQuery = strQuery & "AND medicationerrform.PT_NO = ?"
            AddParameter(_oleDbCommand, PTNO)
            _oleDbCommand.CommandText = strQuery
            Using odr As OleDbDataReader = _oleDbCommand.ExecuteReader
                dt.Load(odr)
            End Using
            _sqlCon.Close()
            Return dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "search1"
    ''' <summary>
    ''' Loads one form by serial number with the same joins as Getmedicationsearch. It returns
    ''' MED_INCIDATE as dd/MM/yyyy text, the same pattern SaveMedicationError parses, and it does
    ''' not select MEN_SLNO. A serial with no matching joined row gives an empty table.
    ''' </summary>
    Public Function Getmedicationsearchload(ByVal slno As String) As DataTable
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim clinicaluser As String = ""
        Try
            clinicaluser = _appSetting.GetClinicalUser()
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            _oleDbCommand.Parameters.Clear()
            strQuery = strQuery & "SELECT medicationerrform.PT_NO, "
            strQuery = strQuery & "  medicationerrform.IP_NO, "
            strQuery = strQuery & "  to_char(medicationerrform.MED_INCIDATE,'dd/MM/yyyy')MED_INCIDATE, "
            strQuery = strQuery & "  medicationerrform.IT_CODE, "
            strQuery = strQuery & "  meddesc.itc_desc, "
            strQuery = strQuery & "  medicationerrform.MEC_DOSE, "
            strQuery = strQuery & "  medicationerrform.DS_CODE, "
            strQuery = strQuery & "  DSC_ALIAS, "
            ' Same route decoding as in Getmedicationsearch, so both queries show identical labels
            ' for each stored code.
            strQuery = strQuery & "  DECODE(medicationerrform.MEC_ROUTE, 'I','Injectable','T','Tablet/Capsule','L','Liquid','O','Ointment/Cream')MEC_ROUTE, "
            strQuery = strQuery & "  medicationerrform.MEC_ROUTEOTHER, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGPAT, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGMED, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGDOSE, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGTIME, "
            strQuery = strQuery & "  medicationerrform.MEC_AEWRONGROUTE, "
            strQuery = strQuery & "  medicationerrform.MEC_TRANSVERROR, "
            strQuery = strQuery & "  medicationerrform.MEC_TEPRESCERROR, "
            strQuery = strQuery & "  medicationerrform.MEC_TEDISPENERROR, "
            strQuery = strQuery & "  medicationerrform.MEC_TEOTHERS, "
            strQuery = strQuery & "  medicationerrform.MEC_OCNEARMISS, "
            strQuery = strQuery & "  medicationerrform.MEC_OUADVEVENT, "
            strQuery = strQuery & "  medicationerrform.MEC_OUSENTEVENT, "
            strQuery = strQuery & "  medicationerrform.MEC_DESCRINCIDENT, "
            strQuery = strQuery & "  medicationerrform.MEC_IMMEDACTION, "
            strQuery = strQuery & "  medicationerrform.MEC_ROUTECASANAL, "
            strQuery = strQuery & "  medicationerrform.MEC_PRVENTACTION, "
            strQuery = strQuery & "  medicationerrform.US_CODE, "
            strQuery = strQuery & "  medicationerrform.MED_EDDATE "
            strQuery = strQuery & "FROM medicationerrform, "
            strQuery = strQuery & "  meddesc, "
            strQuery = strQuery & clinicaluser & "dosagemast "
            strQuery = strQuery & "WHERE medicationerrform.IT_CODE = meddesc.IT_CODE "
            strQuery = strQuery & "AND dosagemast.DS_CODE = medicationerrform.DS_CODE "
            strQuery = strQuery & "AND medicationerrform.MEN_SLNO  = ?"
            AddParameter(_oleDbCommand, slno)
            _oleDbCommand.CommandText = strQuery
            Using odr As OleDbDataReader = _oleDbCommand.ExecuteReader
                dt.Load(odr)
            End Using
            _sqlCon.Close()
            Return dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region
#Region "Generate Serial NO"
    ''' <summary>
    ''' Returns the highest MEN_SLNO recorded for one patient and IP number pair, using a connection
    ''' of its own. When no form matches, MAX yields a single NULL row rather than no row.
    ''' </summary>
    Public Function getserialno(ByVal patno As String, ByVal ipno As String) As String

        Dim strQuery As String = ""
        Dim Slno As String = ""
        Dim _sqlCon As New OleDbConnection
        Dim _oleDbCommand As New OleDbCommand


        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            strQuery += "SELECT MAX(men_slno) "
            strQuery += "FROM MEDICATIONERRFORM "
            strQuery = strQuery & "WHERE pt_no=? "
            ' Bound in the order pt_no then ip_no, matching the placeholders as they appear in the
            ' WHERE clause.
            AddParameter(_oleDbCommand, patno)
            strQuery = strQuery & "AND ip_no  =?"
            AddParameter(_oleDbCommand, ipno)
            _oleDbCommand.CommandText = strQuery
            ' A numeric maximum is returned as text; on any exception the caller receives an empty
            ' string instead.
            Slno = CStr(_oleDbCommand.ExecuteScalar())
            Return Slno
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

#Region "Parameters"
    ''' <summary>
    ''' Adds one positional value to the command. OLE DB ignores the "?" name and matches values to
    ''' placeholders by the order in which they are added. A Nothing value is stored as DBNull so
    ''' the column receives SQL NULL.
    ''' </summary>
    Private Sub AddParameter(ByVal command As OleDbCommand, ByVal value As String)
        command.Parameters.AddWithValue("?", If(value Is Nothing, CObj(DBNull.Value), value))
    End Sub
#End Region

End Class
