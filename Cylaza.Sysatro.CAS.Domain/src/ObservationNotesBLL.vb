''' <summary>
''' Forwards observation-note work to SqlDataLayer.ObservationNotesDAL, creating a new DAL in every
''' method and holding no state. It covers the doctor list, saving a note, and loading notes by
''' serial, by patient visit, or in print form, returning the data layer's result unchanged.
''' </summary>
Public Class ObservationNotesBLL
    Public Function GetDoctorList(Optional ByVal DoCode As String = "") As System.Data.DataTable
        Dim _ObservationNotesDAL As New SqlDataLayer.ObservationNotesDAL
        Return _ObservationNotesDAL.GetDoctorList(DoCode)
    End Function
    ''' <summary>
    ''' mode is a free string passed straight to the data layer together with the DTO. This class
    ''' adds no check on its value.
    ''' </summary>
    Public Function SaveObservationNotes(ByVal _ObserNotesDto As Core.ObservationNotesDto, ByVal mode As String) As Boolean
        Dim _ObservationNotesDAL As New SqlDataLayer.ObservationNotesDAL
        Return _ObservationNotesDAL.SaveObservationNotes(_ObserNotesDto, mode)
    End Function
    Public Function LoadObservationNotes(ByVal OnnSlno As String) As System.Data.DataTable
        Dim _ObservationNotesDAL As New SqlDataLayer.ObservationNotesDAL
        Return _ObservationNotesDAL.LoadObservationNotes(OnnSlno)
    End Function
    ''' <summary>
    ''' ONNDocode and Docode are two separate optional doctor codes, both empty by default,
    ''' forwarded after ptno and VisitNo in that order.
    ''' </summary>
    Public Function LoadObservationTime(ByVal ptno As String, ByVal VisitNo As String, Optional ByVal ONNDocode As String = "", Optional ByVal Docode As String = "") As System.Data.DataTable
        Dim _ObservationNotesDAL As New SqlDataLayer.ObservationNotesDAL
        Return _ObservationNotesDAL.LoadObservationTime(ptno, VisitNo, ONNDocode, Docode)
    End Function
    ''' <summary>
    ''' Takes the same patient and visit keys as LoadObservationTime but only a single optional
    ''' Docode.
    ''' </summary>
    Public Function LoadObservationNotesForPrint(ByVal ptno As String, ByVal VisitNo As String, Optional ByVal Docode As String = "") As System.Data.DataTable
        Dim _ObservationNotesDAL As New SqlDataLayer.ObservationNotesDAL
        Return _ObservationNotesDAL.LoadObservationNotesForPrint(ptno, VisitNo, Docode)
    End Function
End Class
