Public NotInheritable Class AppReceiptMastDTO
    Inherits DTO

    '-- Column Name : RpcSlno
    Public Property RpcSlno As String

    '-- Column Name : RpNo
    Public Property RpNo As String

    '-- Column Name : RpcType
    Public Property RpcType As String = "O"

    '-- Column Name : RpcCACR
    Public Property RpcCACR As String = "C"

    '-- Column Name : RpcEnt
    Public Property RpcEnt As String = "A"

    '-- Column Name : CnCode
    Public Property CnCode As String

    '-- Column Name : Blcode
    Public Property Blcode As String

    '-- Column Name : Sacode
    Public Property Sacode As String

    '-- Column Name : PtNo
    Public Property PtNo As String

    '-- Column Name : Ptname
    Public Property Ptname As String

    '-- Column Name : RPNGROAMT
    Public Property RPNGROAMT As Double

    '-- Column Name : RPNDISAMT
    Public Property RPNDISAMT As Double = 0.0#

    '-- Column Name : RPNNETAMT
    Public Property RPNNETAMT As Double

    '-- Column Name : RPNREFUND
    Public Property RPNREFUND As Double = 0.0#

    '-- Column Name : RPNCOLLECTED
    Public Property RPNCOLLECTED As Double = 0.0#

    '-- Column Name : RPNPTPAYABLE
    Public Property RPNPTPAYABLE As Double = 0.0#

    '-- Column Name : RPCFINYEAR
    Public Property RPCFINYEAR As Int32

    '-- Column Name : RPNCASH
    Public Property RPNCASH As Double = 0.0#

    '-- Column Name : RPNCARD
    Public Property RPNCARD As Double = 0.0#

    '-- Column Name : RPNCHEQUE
    Public Property RPNCHEQUE As Double = 0.0#

    '-- Column Name : RPCPATIENT
    Public Property RPCPATIENT As String = "N"

    '-- Column Name : DO_CODE
    Public Property DO_CODE As String

    '-- Column Name : RPCNAME
    Public Property RPCNAME As String

    '-- Column Name : RPCACCNO
    Public Property RPCACCNO As String

    '-- Column Name : RPDCHQDATE
    Public Property RPDCHQDATE As Date

    '-- Column Name : RPCNO
    Public Property RPCNO As String

    '-- Column Name : RPDEXPDATE
    Public Property RPDEXPDATE As Date

    '-- Column Name : RPCCARDNO
    Public Property RPCCARDNO As String

    '-- Column Name : RPCCARDNAME
    Public Property RPCCARDNAME As String

    '-- Column Name : RPCCARDAPPCODE
    Public Property RPCCARDAPPCODE As String

    '-- Column Name : RPNBALANCECASHRETURN
    Public Property RPNBALANCECASHRETURN As Int32

    '-- Column Name : RPCCCAUTHCODE
    Public Property RPCCCAUTHCODE As String

    '-- Column Name : RPCCARDBANKNAME
    Public Property RPCCARDBANKNAME As String

    '-- Column Name : RPCMACHINE
    Public Property RPCMACHINE As String = System.Environment.MachineName

    '-- Column Name : RPCOSUSER
    Public Property RPCOSUSER As String

    '-- Column Name : RPCMODULE
    Public Property RPCMODULE As String = "CAS Ver " & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(4)

    '-- Column Name : RPCOPDCODE
    Public Property RPCOPDCODE As String

    '-- Column Name : BKCCODE
    Public Property BKCCODE As String = ""

    '-- Column Name : SWCODE
    Public Property SWCODE As String = ""

    '-- Column Name : BPCODE
    Public Property BPCODE As String = ""

    '-- Column Name : BANK TRANSFER TYPE
    Public Property BANKTRANSFERTYPE As String = ""

    ''' <summary>
    ''' Not initialised, so it stays Nothing until a list is assigned; adding detail lines before
    ''' that throws.
    ''' </summary>
    Public Property LstDetlDto As List(Of AppReceiptDetlDTO)

End Class
