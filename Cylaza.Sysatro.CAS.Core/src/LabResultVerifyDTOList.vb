''' <summary>
''' One entry of codes and a count, kept as strings that start empty.
''' </summary>
Public NotInheritable Class LabResultVerifyDTOList


    Public Property PdCode As String = ""

    Public Property PdCodeSub As String = ""

    Public Property pdcodemain As String = ""

    Public Property bmc_cnt As String = ""
End Class
