#Region " Namespaces "
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
#End Region

Partial Public Class AppointmentDAL

End Class
