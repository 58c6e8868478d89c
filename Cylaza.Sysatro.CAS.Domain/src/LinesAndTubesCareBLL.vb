' Connects the lines-and-tubes care forms to LinesAndTubesCareDAL. Peripheral lines, central
' venous lines, arterial line, naso/orogastric tube, urinary catheter, drains/tubes and
' endotracheal tube care each have a Save, a LoadHistory and a Get function. Shared lookups cover
' headlines, activities, history counts, form serial numbers and doctors. Every function creates a
' new DAL per call, forwards its arguments unchanged and returns the DAL result, so this class
' keeps no state and enforces no call order. Every save takes the same trailing FormSlno, LcnSlno
' and FormName values beside the form's DTO.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class LinesAndTubesCareBLL

#Region "Left Head lines"
    Public Function GetLeftHeadlines(ByVal FormName As String, ByVal SelectedActivity As String) As DataTable
        ' FormName and SelectedActivity go to the DAL as a pair, and the returned headlines are
        ' whatever the DAL selects for that pair.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return (objLinesAndTubesCareDAL.GetLeftHeadlines(FormName, SelectedActivity))
    End Function
    Public Function GetNursesList(ByVal SqlStr As String) As DataTable
        ' The SqlStr argument is forwarded verbatim, and this layer neither builds nor inspects
        ' it.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return (objLinesAndTubesCareDAL.GetNursesList(SqlStr))
    End Function
#End Region

#Region "Save and Load History"

    'Peripheral_Lines


    Public Function SavePeripheralLines(_LinesAndTubesCareDto As LinesAndTubesCareDto, FormSlno As String, LcnSlno As String, FormName As String) As String
        ' The care-specific DTO and the FormSlno, LcnSlno and FormName strings go, in that order,
        ' to the matching DAL save. Its String result comes back unchanged; the same holds for
        ' every Save function below.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.SavePeripheralLines(_LinesAndTubesCareDto, FormSlno, LcnSlno, FormName)
    End Function

    Public Function LoadHistory_PeripheralLines(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        ' Each history load takes the patient number, IP number, DoCode and a FromDate-to-ToDate
        ' range. The range is passed as given, so a FromDate later than ToDate is not caught here.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.LoadHistory_PeripheralLines(PtNo, IPNo, DoCode, FromDate, ToDate)
    End Function

    Public Function GetPeripheralLines(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        ' SerialNo and Preview are passed to the DAL as they are, and omitting Preview sends an
        ' empty string; every Get function below behaves the same way.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.GetPeripheralLines(SerialNo, Preview)
    End Function

    'Central_Venous_Lines

    Public Function SaveCentralVenousLines(_CentralVenousLineDto As CentralVenousLineDto, FormSlno As String, LcnSlno As String, FormName As String) As String
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        ' Same save pattern as the peripheral lines, carrying a CentralVenousLineDto.
        Return objLinesAndTubesCareDAL.SaveCentralVenousLines(_CentralVenousLineDto, FormSlno, LcnSlno, FormName)
    End Function

    Public Function LoadHistory_CentralVenousLines(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.LoadHistory_CentralVenousLines(PtNo, IPNo, DoCode, FromDate, ToDate)
    End Function

    Public Function GetCentralVenousLines(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.GetCentralVenousLines(SerialNo, Preview)
    End Function


    'Arterial Line
    Public Function SaveArterialLine(_ArterialLineDto As ArterialLineDto, FormSlno As String, LcnSlno As String, FormName As String) As String
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        ' Same save pattern, carrying an ArterialLineDto.
        Return objLinesAndTubesCareDAL.SaveArterialLine(_ArterialLineDto, FormSlno, LcnSlno, FormName)
    End Function

    Public Function LoadHistory_ArterialLine(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.LoadHistory_ArterialLine(PtNo, IPNo, DoCode, FromDate, ToDate)
    End Function

    Public Function GetArterialLine(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.GetArterialLine(SerialNo, Preview)
    End Function

    'Naso / Orogastric Tube
    Public Function SaveNasoOrogastricTube(_NasoOrogastricTubeDto As NasoOrogastricTubeDto, FormSlno As String, LcnSlno As String, FormName As String) As String
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        ' Same save pattern, carrying a NasoOrogastricTubeDto.
        Return objLinesAndTubesCareDAL.SaveNasoOrogastricTube(_NasoOrogastricTubeDto, FormSlno, LcnSlno, FormName)
    End Function

    Public Function LoadHistory_NasoOrogastricTube(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.LoadHistory_NasoOrogastricTube(PtNo, IPNo, DoCode, FromDate, ToDate)
    End Function
    Public Function GetNasoOrogastricTube(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.GetNasoOrogastricTube(SerialNo, Preview)
    End Function

    'Urinary Cathetral
    Public Function SaveUrinaryCathetral(_UrinaryCathetralDto As UrinaryCathetralDto, FormSlno As String, LcnSlno As String, FormName As String) As String
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        ' Same save pattern, carrying a UrinaryCathetralDto.
        Return objLinesAndTubesCareDAL.SaveUrinaryCathetral(_UrinaryCathetralDto, FormSlno, LcnSlno, FormName)
    End Function

    Public Function LoadHistory_UrinaryCathetral(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.LoadHistory_UrinaryCathetral(PtNo, IPNo, DoCode, FromDate, ToDate)
    End Function
    Public Function GetUrinaryCathetral(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.GetUrinaryCathetral(SerialNo, Preview)
    End Function

    'Drains/tubes
    Public Function SaveDrainsTubes(_DrainsTubesDto As DrainsTubesDto, FormSlno As String, LcnSlno As String, FormName As String) As String
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        ' Same save pattern, carrying a DrainsTubesDto.
        Return objLinesAndTubesCareDAL.SaveDrainsTubes(_DrainsTubesDto, FormSlno, LcnSlno, FormName)
    End Function

    Public Function LoadHistory_DrainsTubese(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        ' This BLL name ends in "Tubese", but the call goes to the DAL's LoadHistory_DrainsTubes,
        ' so code searching for one name will not find the other.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.LoadHistory_DrainsTubes(PtNo, IPNo, DoCode, FromDate, ToDate)
    End Function
    Public Function GetDrainsTubes(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.GetDrainsTubes(SerialNo, Preview)
    End Function

    'Endotracheal Tube Care
    Public Function SaveEndotrachealTubeCare(_EndotrachealTubeCareDto As EndotrachealTubeCareDto, FormSlno As String, LcnSlno As String, FormName As String) As String
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        ' Same save pattern, carrying an EndotrachealTubeCareDto.
        Return objLinesAndTubesCareDAL.SaveEndotrachealTubeCare(_EndotrachealTubeCareDto, FormSlno, LcnSlno, FormName)
    End Function

    Public Function LoadHistory_EndotrachealTubeCare(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.LoadHistory_EndotrachealTubeCare(PtNo, IPNo, DoCode, FromDate, ToDate)
    End Function
    Public Function GetEndotrachealTubeCare(ByVal SerialNo As String, Optional ByVal Preview As String = "") As DataTable
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.GetEndotrachealTubeCare(SerialNo, Preview)
    End Function

#End Region

#Region "Get Activity List"
    Public Function GetActivity(ByVal FormName As String) As DataTable
        ' Activities are looked up by FormName alone, with no patient or admission key.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return objLinesAndTubesCareDAL.GetActivity(FormName)
    End Function

#End Region

#Region "Check if Rows are Present for the Form"

    Public Function GetHistoryCount(ByVal FormName As String, ByVal PatNo As String, ByVal IPNo As String, ByVal DoCode As String, Optional ByVal CheckActivity As String = "", Optional ByVal LcnSlno As String = "", Optional ByVal Activity As String = "") As Integer
        ' Only FormName, PatNo, IPNo and DoCode are required. CheckActivity, LcnSlno and Activity
        ' default to empty strings and are forwarded in that order, and the Integer count comes
        ' straight from the DAL.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return (objLinesAndTubesCareDAL.GetHistoryCount(FormName, PatNo, IPNo, DoCode, CheckActivity, LcnSlno, Activity))
    End Function

    Public Function GetFormSerialNo(ByVal FormName As String, ByVal PatNo As String, ByVal IPNo As String, ByVal DoCode As String, Optional ByVal LcnSlno As String = "") As DataTable
        ' Returns a DataTable rather than a single value, so the caller picks the serial number
        ' out of the rows. LcnSlno is optional and defaults to an empty string.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return (objLinesAndTubesCareDAL.GetFormSerialNo(FormName, PatNo, IPNo, DoCode, LcnSlno))
    End Function


#End Region

#Region "Head Line details"
    Public Function GetFormbyCount(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String) As DataTable
        ' Keyed by patient number, IP number and DoCode only, with no form name, so the DAL result
        ' covers the patient's forms together.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return (objLinesAndTubesCareDAL.GetFormbyCount(PtNo, IPNo, DoCode))
    End Function
#End Region

    Public Function GetDoctorsList(ByVal Filter As String, Optional ByVal UserMode As String = "D") As DataTable
        ' When UserMode is omitted, the DAL receives "D".
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return (objLinesAndTubesCareDAL.GetDoctorsList(Filter, UserMode))
    End Function

    Public Function GetActivityDates(FormName As String, LcnSlno As String) As DataTable
        ' Dates are requested per form and LcnSlno, matching the LcnSlno that the save functions
        ' receive.
        Dim objLinesAndTubesCareDAL As New LinesAndTubesCareDAL()
        Return (objLinesAndTubesCareDAL.GetActivityDates(FormName, LcnSlno))
    End Function

End Class
