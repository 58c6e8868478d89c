' One part of a partial class: a string field that starts empty, and a constructor that only calls
' the base constructor.
Option Strict Off
Option Explicit On

Imports FentaVo.Sysatro.CAS.Common

Partial Public Class InvestigationDAL

#Region "Declarations"
    Dim sClinicalUser As String = ""
#End Region 'Declarations


#Region "Public Methods"

    ''' <summary>
    ''' VB runs field initializers right after MyBase.New, so the string field holds "" once
    ''' construction finishes.
    ''' </summary>
    Sub New()
        MyBase.New()


    End Sub


#End Region

End Class
