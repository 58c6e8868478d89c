' Routes observation bed lookups, discharge saves, reads and cancellations to CAObservationDAL. It
' builds a new instance per call and returns that instance's result unchanged.
Imports System
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class CAObservationBLL
    ''' <summary>
    ''' SearchBed is optional and defaults to an empty string. ChkDat is a String, not a Date, and
    ''' is passed on as received.
    ''' </summary>
    Public Function GetObservationBedDetails(ByVal mhcode As String, ByVal ChkDat As String, Optional ByVal SearchBed As String = "") As DataTable
        '----code for getting observation bed details---------------
        Dim oCAObservationDAL As New CAObservationDAL

        Return oCAObservationDAL.GetObservationBedDetails(mhcode, ChkDat, SearchBed)

    End Function
    ''' <summary>
    ''' Save and cancel both return the data layer's String, so the caller gets text back rather
    ''' than a success flag.
    ''' </summary>
    Public Function SaveDischarge(ByVal CaDisEntryDto As CADisEntryDto) As String
        Dim CAOBSDAL As New CAObservationDAL
        Return CAOBSDAL.SaveDischarge(CaDisEntryDto)

    End Function
    Public Function GetDischarge(ByVal PT_NO As String, ByVal VSC_SLNO As String, ByVal Do_Code As String) As DataTable
        Dim CAOBSDAL As New CAObservationDAL

        Return CAOBSDAL.GetDischarge(PT_NO, VSC_SLNO, Do_Code)
    End Function
    Public Function CancelDischarge(ByVal CaDisEntryDto As CADisEntryDto) As String
        Dim CAOBSDAL As New CAObservationDAL
        Return CAOBSDAL.CancelDischarge(CaDisEntryDto)
    End Function

End Class
