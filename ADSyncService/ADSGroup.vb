' An Active Directory group found inside another (GetSubGroups).
Public Class ADSGroup
    Public GroupID As String = ""
    Public FullName As String = ""
    Public ADSPath As String = ""
End Class

Public Class ADSGroupCollection
    Inherits List(Of ADSGroup)
End Class
