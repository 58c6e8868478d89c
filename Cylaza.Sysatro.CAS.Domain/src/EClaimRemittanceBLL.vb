' Forwards e-claim remittance requests from callers to EClaimRemittanceDAL and returns whatever
' the data layer returns, unchanged. No state is kept between calls, because each method creates
' its own EClaimRemittanceDAL instance, so the methods can be called in any order. Every method
' except GetHospitalAddr catches any exception and throws a new plain Exception that carries only
' the original message, so callers cannot catch by the original exception type.
Option Strict On

Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class EClaimRemittanceBLL
    ''' <summary>
    ''' This method has no Try block, so data-layer exceptions reach the caller with their original
    ''' type.
    ''' </summary>
    Public Function GetHospitalAddr(ByVal hosmulti As String, ByVal MHcode As String) As DataTable

        Dim ObjBAL As New EClaimRemittanceDAL
        Return ObjBAL.GetHospitalAddr(hosmulti, MHcode)
    End Function
    Public Function GetUsername(ByVal usercode As String) As String
        Try
            Dim ObjBAL As New EClaimRemittanceDAL
            Return ObjBAL.Getusername(usercode)
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' The optional type and gen default to an empty string and are passed on as such, and all nine
    ''' arguments go to the data layer in the same order.
    ''' </summary>
    Public Function GetRemitanceDetails(ByVal Remno As String, ByVal Filename As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal insval As String, ByVal ddlvalue As String, ByVal ddltext As String, Optional ByVal type As String = "", Optional ByVal gen As String = "") As DataTable
        Try
            Dim ObjDAL As New EClaimRemittanceDAL
            Return ObjDAL.GetRemitanceDetails(Remno, Filename, Fdate, Tdate, insval, ddlvalue, ddltext, type, gen)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Takes the same arguments as GetRemitanceDetails but calls the data layer's dummy variant.
    ''' </summary>
    Public Function GetRemitanceDummyDetails(ByVal Remno As String, ByVal Filename As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal insval As String, ByVal ddlvalue As String, ByVal ddltext As String, Optional ByVal type As String = "", Optional ByVal gen As String = "") As DataTable
        Try
            Dim ObjDAL As New EClaimRemittanceDAL
            Return ObjDAL.GetRemitanceDummyDetails(Remno, Filename, Fdate, Tdate, insval, ddlvalue, ddltext, type, gen)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function Getloadremitance(ByVal nRemitanceNo As Int64) As DataTable
        Try
            Dim ObjDAL As New EClaimRemittanceDAL
            Return ObjDAL.Getloadremitance(nRemitanceNo)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function Gethossenderid(ByVal hosmulti As String, ByVal MHCode As String) As DataTable
        Try
            Dim ObjDAL As New EClaimRemittanceDAL
            Return ObjDAL.Gethossenderid(hosmulti, MHCode)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Takes no input, and the returned string comes straight from the data layer.
    ''' </summary>
    Public Function Getrem_no() As String
        Try
            Dim ObjDAL As New EClaimRemittanceDAL
            Return ObjDAL.Getrem_no
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Rtnerrstr is passed ByVal, so anything the data layer assigns to it does not reach the
    ''' caller's variable, and only the return value comes back.
    ''' </summary>
    Public Function LoadXMLfile(ByVal _EclaimRemitanceLoadxmlDto As EclaimRemitanceLoadxmlDto, ByVal Rtnerrstr As String) As String
        Try
            Dim ObjDAL As New EClaimRemittanceDAL
            Return ObjDAL.LoadXMLfile(_EclaimRemitanceLoadxmlDto, Rtnerrstr)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Does the same pass-through as LoadXMLfile but is routed to the dummy load, with the same
    ''' ByVal handling of Rtnerrstr.
    ''' </summary>
    Public Function LoaddummyXMLfile(ByVal _EclaimRemitanceLoadxmlDto As EclaimRemitanceLoadxmlDto, ByVal Rtnerrstr As String) As String
        Try
            Dim ObjDAL As New EClaimRemittanceDAL
            Return ObjDAL.LoaddummyXMLfile(_EclaimRemitanceLoadxmlDto, Rtnerrstr)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
