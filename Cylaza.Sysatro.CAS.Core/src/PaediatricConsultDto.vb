''' <summary>
''' Holds one paediatric consultation record: patient number, doctor and user codes, visit serial,
''' OpenKey, and entry, edit and visit dates. It also holds history items such as father name,
''' informant, three YN flags each paired with a date, a contact flag with contact text, and
''' development and immunisation flags with history text. Nothing links a flag to its date or text,
''' so setting ChkPoxYN to "Y" leaves ChkPoxDate at Date.MinValue until it is assigned. Flags start
''' at "N" or "Y" and history texts at "", so an untouched instance already has defined values for
''' them.
''' </summary>
Public Class PaediatricConsultDto

    ''' <summary>
    ''' Identifiers and dates have no initializer. Strings start as Nothing, OpenKey at 0 and the
    ''' three dates at Date.MinValue, unlike the history fields below, which start as "" or a flag
    ''' letter.
    ''' </summary>
    Private _OpenKey As Integer
    Private _PtNo As String
    Private _DocCode As String
    Private _UserCode As String
    Private _VscSlno As String
    Private _EditDate As Date
    Private _EntDate As Date
    Private _VsdDate As Date
    Private _FatherName As String = ""
    Private _Informant As String = ""
    ''' <summary>
    ''' Each YN flag here is a Char compared as a single letter, so "y" and "Y" are different
    ''' values; no setter normalises case.
    ''' </summary>
    Private _ChkPoxYN As Char = "N"
    Private _ChkPoxDate As Date
    Private _PertussisYN As Char = "N"
    Private _PertussisDate As Date
    Private _TBYN As Char = "N"
    Private _TBDate As Date
    ''' <summary>
    ''' ContNoneYN is a String rather than a Char, so it can hold more than one character and
    ''' compares as text.
    ''' </summary>
    Private _ContNoneYN As String = "N"
    Private _ContactInfo As String = ""
    ''' <summary>
    ''' DevpNormalYN and ImunUptDtYN start at "Y", the opposite of the other flags, while
    ''' DevpHistory and ImunHistry start as "".
    ''' </summary>
    Private _DevpNormalYN As Char = "Y"
    Private _DevpHistory As String = ""
    Private _ImunUptDtYN As Char = "Y"
    Private _ImunHistry As String = ""

    Public Property OpenKey() As Integer
        Get
            Return Me._OpenKey
        End Get
        Set(ByVal value As Integer)
            Me._OpenKey = value
        End Set
    End Property

    Public Property PtNo() As String
        Get
            Return Me._PtNo
        End Get
        Set(ByVal value As String)
            Me._PtNo = value
        End Set
    End Property

    Public Property DocCode() As String
        Get
            Return Me._DocCode
        End Get
        Set(ByVal value As String)
            Me._DocCode = value
        End Set
    End Property

    Public Property UserCode() As String
        Get
            Return Me._UserCode
        End Get
        Set(ByVal value As String)
            Me._UserCode = value
        End Set
    End Property

    Public Property VscSlno() As String
        Get
            Return Me._VscSlno
        End Get
        Set(ByVal value As String)
            Me._VscSlno = value
        End Set
    End Property

    Public Property EditDate() As Date
        Get
            Return Me._EditDate
        End Get
        Set(ByVal value As Date)
            Me._EditDate = value
        End Set
    End Property

    Public Property EntDate() As Date
        Get
            Return Me._EntDate
        End Get
        Set(ByVal value As Date)
            Me._EntDate = value
        End Set
    End Property

    Public Property VsdDate() As Date
        Get
            Return Me._VsdDate
        End Get
        Set(ByVal value As Date)
            Me._VsdDate = value
        End Set
    End Property

    Public Property FatherName() As String
        Get
            Return Me._FatherName
        End Get
        Set(ByVal value As String)
            Me._FatherName = value
        End Set
    End Property
    Public Property Informant() As String
        Get
            Return Me._Informant
        End Get
        Set(ByVal value As String)
            Me._Informant = value
        End Set
    End Property
    ''' <summary>
    ''' Flag and date are independent: setting the flag back to "N" does not reset ChkPoxDate, so a
    ''' reader should check the flag before using the date.
    ''' </summary>
    Public Property ChkPoxYN() As Char
        Get
            Return Me._ChkPoxYN
        End Get
        Set(ByVal value As Char)
            Me._ChkPoxYN = value
        End Set
    End Property
    Public Property ChkPoxDate() As Date
        Get
            Return Me._ChkPoxDate
        End Get
        Set(ByVal value As Date)
            Me._ChkPoxDate = value
        End Set
    End Property

    Public Property PertussisYN() As Char
        Get
            Return Me._PertussisYN
        End Get
        Set(ByVal value As Char)
            Me._PertussisYN = value
        End Set
    End Property

    Public Property PertussisDate() As Date
        Get
            Return Me._PertussisDate
        End Get
        Set(ByVal value As Date)
            Me._PertussisDate = value
        End Set
    End Property

    Public Property TBYN() As Char
        Get
            Return Me._TBYN
        End Get
        Set(ByVal value As Char)
            Me._TBYN = value
        End Set
    End Property

    Public Property TBDate() As Date
        Get
            Return Me._TBDate
        End Get
        Set(ByVal value As Date)
            Me._TBDate = value
        End Set
    End Property

    ''' <summary>
    ''' Typed as String to match its backing field. Assigning a Char here widens it to a
    ''' one-character string.
    ''' </summary>
    Public Property ContNoneYN() As String
        Get
            Return Me._ContNoneYN
        End Get
        Set(ByVal value As String)
            Me._ContNoneYN = value
        End Set
    End Property
    Public Property ContactInfo() As String
        Get
            Return Me._ContactInfo
        End Get
        Set(ByVal value As String)
            Me._ContactInfo = value
        End Set
    End Property

    Public Property DevpNormalYN() As Char
        Get
            Return Me._DevpNormalYN
        End Get
        Set(ByVal value As Char)
            Me._DevpNormalYN = value
        End Set
    End Property

    Public Property DevpHistory() As String
        Get
            Return Me._DevpHistory
        End Get
        Set(ByVal value As String)
            Me._DevpHistory = value
        End Set
    End Property

    Public Property ImunUptDtYN() As Char
        Get
            Return Me._ImunUptDtYN
        End Get
        Set(ByVal value As Char)
            Me._ImunUptDtYN = value
        End Set
    End Property

    Public Property ImunHistry() As String
        Get
            Return Me._ImunHistry
        End Get
        Set(ByVal value As String)
            Me._ImunHistry = value
        End Set
    End Property

End Class
