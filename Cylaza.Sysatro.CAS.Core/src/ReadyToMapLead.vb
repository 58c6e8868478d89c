' Wraps a list of LeadPtMapping items that starts empty, so ListItems returns Nothing only if a
' caller assigns it.
Imports System.Collections.Generic

Public Class ReadyToMapLead


    Private _ListItems As List(Of LeadPtMapping) = New List(Of LeadPtMapping)
    Public Property ListItems() As List(Of LeadPtMapping)
        Get
            Return _ListItems
        End Get
        Set(ByVal value As List(Of LeadPtMapping))
            _ListItems = value
        End Set
    End Property


End Class
