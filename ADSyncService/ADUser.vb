' An Active Directory user as the sync maps it (MembersOfADSGroup) and sends it to the DMS libraries (APISyncUsers).
Public Class ADUser
    Public Name As String = ""
    Public Fullname As String = ""
    Public Login As String = ""
    Public Email As String = ""
    Public Phone As String = ""
    Public Extension As String = ""
    Public Fax As String = ""
    Public Location As String = ""
    Public Custom1 As String = ""
    Public Custom2 As String = ""
    Public Custom3 As String = ""
    Public Container As String = ""
    Public SourceGroup As String = ""
End Class

Public Class ADUserCollection
    Inherits List(Of ADUser)
End Class
