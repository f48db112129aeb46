''' <summary>
''' Two plain records pairing Name and Profil with Character or Job.
''' </summary>
Friend Class CCast
    Public Name As String
    Public Character As String
    Public Profil As String
End Class
Friend Class CCrew
    Public Name As String
    Public Job As String
    Public Profil As String
End Class
