' Saves a pedigree chart, updates one and reads one back. Each method creates its own PedigreeDAL
' and returns that call's result unchanged, so no state is kept between calls. PageAction chooses
' the path: an empty or null PgnSlNo goes to SaveChart, and any other value goes to UpdateChart.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.DataTable
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class PedigreeBLL


    Public Function SaveChart(ByVal _PedigreeDto As PedigreeDto) As Boolean
        Dim _PedigreeDAL As PedigreeDAL = New PedigreeDAL
        Return _PedigreeDAL.SaveChart(_PedigreeDto)

    End Function
    Public Function UpdateChart(ByVal _PedigreeDto As PedigreeDto) As Boolean
        Dim _PedigreeDAL As PedigreeDAL = New PedigreeDAL
        Return _PedigreeDAL.UpdateChart(_PedigreeDto)

    End Function

    Public Function GetPedigreeChart(ByVal _PedigreeDto As PedigreeDto) As DataTable


        Dim _PedigreeDAL As PedigreeDAL = New PedigreeDAL
        Return _PedigreeDAL.GetPedigreeChart(_PedigreeDto)

    End Function

    ''' <summary>
    ''' The Boolean comes straight from the chosen DAL call. No other check on the DTO happens here,
    ''' and a Nothing DTO fails when PgnSlNo is read.
    ''' </summary>
    Public Function PageAction(ByVal _PedigreeDto As PedigreeDto) As Boolean
        If String.IsNullOrEmpty(_PedigreeDto.PgnSlNo) Then
            'saving mode
            Return SaveChart(_PedigreeDto)
        Else
            'editing mode
            Return UpdateChart(_PedigreeDto)
        End If

    End Function
End Class
