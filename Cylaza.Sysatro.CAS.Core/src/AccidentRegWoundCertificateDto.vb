''' <summary>
''' One accident register cum wound certificate (ACCIDENTREG) with the patient details printed on
''' it. OPIP is "OP" or "IP"; DataExist is "Y" when the row was read from the table.
''' </summary>
Public Class AccidentRegWoundCertificateDto
    ''' <summary>
    ''' Has no initializer, so a new instance carries 0 here until a serial is assigned.
    ''' </summary>
    Public Property ArSlno As Integer
    ''' <summary>
    ''' Text properties in this class start as an empty string, so a new instance returns "" from
    ''' them rather than Nothing until Nothing is assigned.
    ''' </summary>
    Public Property PtNo As String = ""
    Public Property DoCode As String = ""
    Public Property VscIpNo As String = ""
    Public Property OPIP As String = ""
    Public Property IpPtno As String = ""
    Public Property OpPtno As String = ""
    ''' <summary>
    ''' Starts "N" on a new instance, and nothing in this class changes it to "Y" by itself.
    ''' </summary>
    Public Property DataExist As String = "N"
    Public Property WCNo As String = ""
    ''' <summary>
    ''' DOI, DTExam, AdmDate, DisDate and InfoDate have no initializer, so each starts at
    ''' DateTime.MinValue rather than Nothing, and a test for an unset date has to compare against
    ''' that value.
    ''' </summary>
    Public Property DOI As DateTime
    Public Property DTExam As DateTime
    Public Property AdmDate As DateTime
    Public Property DisDate As DateTime
    Public Property Idf1 As String = ""
    Public Property Idf2 As String = ""
    Public Property WhomBRT As String = ""
    Public Property Cause As String = ""
    Public Property ClinicalInj As String = ""
    Public Property Invgst As String = ""
    Public Property InjuryOpinion As String = ""
    Public Property MedOfficer As String = ""
    Public Property Med_Docode As String = ""
    Public Property IssuedTo As String = ""
    Public Property ReqNo As String = ""
    Public Property station As String = ""
    Public Property Sheets As String = ""
    ''' <summary>
    ''' Dying, PMInform and police are Booleans that start False. The text fields beside them, such
    ''' as PMInformPlace and policerptno, are stored separately, so a False flag does not clear
    ''' them.
    ''' </summary>
    Public Property Dying As Boolean
    Public Property PMInform As Boolean
    Public Property PMInformPlace As String = ""
    Public Property police As Boolean
    Public Property policerptno As String = ""
    Public Property HowPoliceInformed As String = ""
    Public Property policestation As String = ""
    Public Property InfoDate As DateTime
    Public Property AccePlace As String = ""
    Public Property DisCondition As String = ""
    Public Property diagnosis As String = ""
    Public Property WponorPoisn As String = ""
    Public Property Remarks As String = ""
    Public Property NatureInjuri As String = ""
    Public Property PayType As String = ""
    Public Property PayNo As String = ""
    Public Property ApproveDocname As String = ""
    Public Property ApproveDocode As String = ""
    Public Property PtName As String = ""
    Public Property PtAge As String = ""
    Public Property PtSex As String = ""
    Public Property PtAddr As String = ""
    Public Property PtFname As String = ""
    Public Property PtOccupation As String = ""
    Public Property PtRelegion As String = ""
    Public Property PatientPhoto As String = ""
End Class
