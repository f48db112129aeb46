''' <summary>
''' Top of a Name, Season and Episode tree, with the Season list starting empty.
''' </summary>
Friend Class cSeries_Missing

	Property Name As String
	Property Season As List(Of cSeason_Missing)
	Sub New()
		MyBase.New()
		Season = New List(Of cSeason_Missing)
	End Sub

End Class
