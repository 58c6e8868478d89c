''' <summary>
''' Pairs a PdCode with a PdcDesc, and neither is initialised here.
''' </summary>
Public Class PhysioProceduredto


    Property PdCode() As String
    Property PdcDesc() As String

End Class
