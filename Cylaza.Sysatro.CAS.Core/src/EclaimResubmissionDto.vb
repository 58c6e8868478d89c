' Defines the request shape for a resubmission step, built from filter flags, a date range, bill,
' activity and item identifiers, and user and menu context. EclaimResubmissionDto extends DTO, so
' any members of that base come along with these. It owns two child lists, one of Diganocis rows
' and one of Eclaimdenial rows. Both lists are created with the object, so callers can add rows
' straight away.
Imports System.Collections.Generic

Public NotInheritable Class EclaimResubmissionDto
    Inherits DTO
    Public Property TpCode() As String
    Public Property InCode() As String
    Public Property Filename() As String
    Public Property TopUp() As Boolean
    Public Property pharmacy() As Boolean
    Public Property Tpa() As Boolean
    Public Property Insurance() As Boolean
    Public Property FullyPaid() As Boolean
    Public Property GenerateBill() As Boolean
    Public Property Remno() As String
    ''' <summary>
    ''' When unset, Fdate and Tdate default to Date.MinValue, and no ordering between them is
    ''' enforced here.
    ''' </summary>
    Public Property Fdate() As Date
    Public Property Tdate() As Date
    Public Property chkfile() As Boolean
    Public Property Billno() As String
    Public Property Year() As String
    Public Property network() As Boolean
    Public Property Incodelist() As String
    Public Property Pocodelist() As String
    Public Property Hosmulti() As String
    Public Property MHcode() As String
    Public Property split() As String
    Public Property BillSlno() As String
    Public Property Modules() As String
    Public Property BillType() As String
    Public Property CptCode() As String
    Public Property sBillno() As String
    Public Property PdCode() As String
    Public Property Activity() As String
    Public Property ActivityId() As String
    Public Property ItemCode() As String
    Public Property Insslno() As String
    Public Property Diaslno() As String
    Public Property Ipno() As String
    Public Property ClinicUsid() As String
    Public Property IcCode() As String
    Public Property PolicyNo() As String
    Public Property CardNo() As String
    Public Property Approv() As String
    Public Property Calimno() As String
    Public Property Slno() As String
    Public Property VscSlno() As String
    Public Property Genfile() As String
    Public Property UserId() As String
    Public Property paramid() As String
    Public Property MenuId() As String
    Public Property Nsubmenuid() As String
    Public Property grpID() As String
    Public Property stdcon() As String
    Public Property stdcon1() As String
    Public Property eType() As String
    Public Property prevSlno() As String
    Public Property sccode() As String
    Public Property senderType() As String
    Public Property senderId() As String
    Public Property NegAmount() As Boolean
    Public Property genstatus() As String
    ''' <summary>
    ''' Defaults to 0 when unset, whereas the String identifiers default to Nothing.
    ''' </summary>
    Public Property inssubno() As Integer
    ''' <summary>
    ''' The As New initializer gives each instance its own empty list rather than a shared one.
    ''' After construction the list is never Nothing unless a caller sets it so.
    ''' </summary>
    Public Property DiganocisList() As New List(Of Diganocis)()
    Public Property EclaimdenialList() As New List(Of Eclaimdenial)()
End Class
''' <summary>
''' Row type for DiganocisList. Every value is held as a String, including amounts such as
''' correctionAmt and correctionCopay, so parsing and validation fall to the code that reads them.
''' </summary>
Public Class Diganocis
    Public Property eClaimComment() As String
    Public Property eClaimtype() As String
    Public Property rejectioncat() As String
    Public Property correctionAmt() As String
    Public Property internalComment() As String
    Public Property SaveStatus() As String
    Public Property pdCode() As String
    Public Property UsCode() As String
    Public Property eclaimwriteoff() As String
    Public Property billNo() As String
    Public Property cptCode() As String
    Public Property billSlno() As String
    Public Property REMNO() As String
    Public Property serialno() As String
    Public Property correctionCopay() As String
    Public Property modules() As String
    Public Property drgproc() As String
    Public Property IPActivity() As String
    Public Property ModType() As String
End Class

''' <summary>
''' Row type for EclaimdenialList, pairing a bill and activity with its own fDate and tDate range.
''' That range is separate from the parent's Fdate and Tdate and is not checked against it.
''' </summary>
Public Class Eclaimdenial
    Public Property billNo() As String
    Public Property billSlno() As String
    Public Property activityId() As String
    Public Property fDate() As Date
    Public Property tDate() As Date
End Class
