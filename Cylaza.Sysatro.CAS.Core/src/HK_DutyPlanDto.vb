' Holds one duty plan: a FromDate to ToDate period, remarks, an edit date, a one-character
' schedule type, a cancel flag and a list of HK_DutyPlanDetailDto rows. Through Hk_BaseDto it also
' carries the sPlanCode, sBldCode, sFlCode and userCode strings on the same object. The properties
' only store values, and nothing checks that FromDate precedes ToDate.
Imports System.Collections.Generic

Public NotInheritable Class HK_DutyPlanDto
    Inherits Hk_BaseDto

    Private _SerialNo As Long
    Private _FromDate As DateTime
    Private _ToDate As DateTime
    Private _Remarks As String = ""
    Private _EditDate As DateTime
    ''' <summary>
    ''' Starts as 'M'c, and any Char is accepted, so the set of valid schedule codes is not enforced
    ''' here.
    ''' </summary>
    Private _SheduleType As Char = "M"c
    Private _Cancel As Boolean = False
    ''' <summary>
    ''' Has no initializer, so DPDetailsList is Nothing until a list is assigned, and calling Add on
    ''' it before then throws NullReferenceException.
    ''' </summary>
    Private _DPDetailsList As List(Of HK_DutyPlanDetailDto)

    'encapsulation
    Public Property SerialNo() As Long
        Set(value As Long)
            _SerialNo = value
        End Set
        Get
            Return _SerialNo
        End Get
    End Property

    Public Property FromDate() As DateTime
        Set(value As DateTime)
            _FromDate = value
        End Set
        Get
            Return _FromDate
        End Get
    End Property


    ''' <summary>
    ''' Declared As Date, which is the Visual Basic name for DateTime, so ToDate and FromDate share
    ''' one type.
    ''' </summary>
    Public Property ToDate() As Date
        Set(value As Date)
            _ToDate = value
        End Set
        Get
            Return _ToDate
        End Get
    End Property

    Public Property Remarks() As String
        Set(value As String)
            _Remarks = value
        End Set
        Get
            Return _Remarks
        End Get
    End Property

    Public Property EditDate() As DateTime
        Set(value As DateTime)
            _EditDate = value
        End Set
        Get
            Return _EditDate
        End Get
    End Property
    Public Property SheduleType() As Char
        Set(value As Char)
            _SheduleType = value
        End Set
        Get
            Return _SheduleType
        End Get
    End Property
    Public Property Cancel() As Boolean
        Set(value As Boolean)
            _Cancel = value
        End Set
        Get
            Return _Cancel
        End Get
    End Property

    Public Property DPDetailsList() As List(Of HK_DutyPlanDetailDto)
        Set(value As List(Of HK_DutyPlanDetailDto))
            _DPDetailsList = value
        End Set
        Get
            Return _DPDetailsList
        End Get
    End Property

End Class
