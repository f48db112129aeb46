''' <summary>
''' Mutable progress record whose text fields default to "" and percentages to 0.
''' </summary>
Friend Class cStatus
    Public Text As String = ""
    Public Percent As Double = 0.0
    Public OnePercent As Double = 0
    Public ToDo As String = ""
    Public Typ As String = ""
    Public File As String
    Public Endtime As String = ""
    Public Runtime As String = ""
End Class
