''' <summary>
''' Pairs a Number with an Episode list that the constructor starts empty rather than Nothing.
''' </summary>
Friend Class cSeason_Missing

	Property Number As Integer
	Property Episode As List(Of cEpisodes_Missing)
	Sub New()
		MyBase.New()
		Episode = New List(Of cEpisodes_Missing)
	End Sub

End Class
