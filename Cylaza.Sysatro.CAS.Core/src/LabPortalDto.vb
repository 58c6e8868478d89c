' Empty DTO subclass that adds no members to its base type.
Imports Cylaza.Sysatro.CAS.Infrastructure

Public Class LabPortalDto : Inherits DTO


End Class
