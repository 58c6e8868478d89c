' Adds to the partial class a parameterless, untyped function that returns Nothing, since its body
' is empty.
Imports FentaVo.Sysatro.CAS
Imports SautinSoft

Partial Public Class EMRIPDynamicPageDisplayBLL

    Public Function GetDynamicFormAsHtml()

    End Function
End Class
