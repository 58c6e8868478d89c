' Describes one configurable entry of an outpatient visit summary: its description and display
' text, current and previous column names, sort position, control type, text type, a DpCode and an
' OtnSlno value. Most defaults are set inline: strings start as "" except DpCode, which starts as
' Nothing. CntrlType starts as "TA", TextType as "T", and both numeric fields at 0.
Imports System.Data.OleDb
Public Class OpVisitSummTempDto
    Private _Description As String = ""
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property
    Private _ClmnName As String = ""
    Public Property ClmnName() As String
        Get
            Return _ClmnName
        End Get
        Set(ByVal value As String)
            _ClmnName = value
        End Set
    End Property
    ''' <summary>
    ''' Keeps the previous column name next to ClmnName. Nothing here updates it when ClmnName
    ''' changes, so callers set both values.
    ''' </summary>
    Private _OldClmnName As String = ""
    Public Property OldClmnName() As String
        Get
            Return _OldClmnName
        End Get
        Set(ByVal value As String)
            _OldClmnName = value
        End Set
    End Property
    Private _DisplayDesc As String = ""
    Public Property DisplayDesc() As String
        Get
            Return _DisplayDesc
        End Get
        Set(ByVal value As String)
            _DisplayDesc = value
        End Set
    End Property
    ''' <summary>
    ''' Integer with no initializer, so every new entry has sort position 0 until assigned, and
    ''' unassigned entries tie with each other.
    ''' </summary>
    Private _SortOrder As Integer
    Public Property SortOrder() As Integer
        Get
            Return _SortOrder
        End Get
        Set(ByVal value As Integer)
            _SortOrder = value
        End Set
    End Property
    Private _CntrlType As String = "TA"
    Public Property CntrlType() As String
        Get
            Return _CntrlType
        End Get
        Set(ByVal value As String)
            _CntrlType = value
        End Set
    End Property
    Private _TextType As String = "T"
    Public Property TextType() As String
        Get
            Return _TextType
        End Get
        Set(ByVal value As String)
            _TextType = value
        End Set
    End Property
    Private _DpCode As String
    Public Property DpCode() As String
        Get
            Return _DpCode
        End Get
        Set(ByVal value As String)
            _DpCode = value
        End Set
    End Property
    Private _OtnSlno As Int64 = 0
    Public Property OtnSlno() As Int64
        Get
            Return _OtnSlno
        End Get
        Set(ByVal value As Int64)
            _OtnSlno = value
        End Set
    End Property

End Class
