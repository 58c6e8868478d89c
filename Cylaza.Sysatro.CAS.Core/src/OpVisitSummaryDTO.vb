' Holds one piece of outpatient visit summary text with its date, the column name it belongs to
' and a text mode string.
Imports System.Data.OleDb
Public Class OpVisitSummaryDTO
    Private _OpVstSummText As String = ""
    Public Property OpVstSummText() As String
        Get
            Return _OpVstSummText
        End Get
        Set(ByVal value As String)
            _OpVstSummText = value
        End Set
    End Property
    ''' <summary>
    ''' No initializer, so an unset summary date is Date.MinValue, while the three strings start as
    ''' "".
    ''' </summary>
    Private _OpVstSummDate As Date
    Public Property OpVstSummDate() As Date
        Get
            Return _OpVstSummDate
        End Get
        Set(ByVal value As Date)
            _OpVstSummDate = value
        End Set
    End Property
    Private _ColumnName As String = ""
    Public Property ColumnName() As String
        Get
            Return _ColumnName
        End Get
        Set(ByVal value As String)
            _ColumnName = value
        End Set
    End Property
    ''' <summary>
    ''' Free text starting at ""; no allowed modes are defined in this class.
    ''' </summary>
    Private _textmode As String = ""
    Public Property textmode() As String
        Get
            Return _textmode
        End Get
        Set(ByVal value As String)
            _textmode = value
        End Set
    End Property

End Class
