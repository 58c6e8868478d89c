''' <summary>
''' Holds the values of one pre-operative checklist entry as plain get/set properties over private
''' fields, on top of whatever the DTO base class supplies. No setter validates, converts or
''' cross-checks anything, so each property returns exactly what was last assigned to it.
''' </summary>
Public Class PreOperativeCheckListDTO
    Inherits DTO
    Public Property TaterBookSlno() As String
        Get
            Return m_TaterBookSlno
        End Get
        Set(value As String)
            m_TaterBookSlno = value
        End Set
    End Property
    Private m_TaterBookSlno As String
    Public Property QuestSlno() As String
        Get
            Return m_QuestSlno
        End Get
        Set(value As String)
            m_QuestSlno = value
        End Set
    End Property
    Private m_QuestSlno As String
    Public Property CheckListtype() As String
        Get
            Return m_CheckListtype
        End Get
        Set(value As String)
            m_CheckListtype = value
        End Set
    End Property
    Private m_CheckListtype As String
    Public Property BookDate() As Date
        Get
            Return m_BookDate
        End Get
        Set(value As Date)
            m_BookDate = value
        End Set
    End Property
    ''' <summary>
    ''' Date is a value type, so until it is set this reads as Date.MinValue, never Nothing, and a
    ''' null check cannot detect an unset booking date.
    ''' </summary>
    Private m_BookDate As Date
    Public Property Answer() As Char
        Get
            Return m_Answer
        End Get
        Set(value As Char)
            m_Answer = value
        End Set
    End Property
    Private m_Answer As Char = ""
    Public Property YesAnswer() As String
        Get
            Return m_YesAnswer
        End Get
        Set(value As String)
            m_YesAnswer = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty string, as does NoAnswer, so reading either before assignment gives ""
    ''' rather than Nothing; the three identifier strings above have no initializer and do start as
    ''' Nothing.
    ''' </summary>
    Private m_YesAnswer As String = ""
    Public Property NoAnswer() As String
        Get
            Return m_NoAnswer
        End Get
        Set(value As String)
            m_NoAnswer = value
        End Set
    End Property
    Private m_NoAnswer As String = ""
End Class
