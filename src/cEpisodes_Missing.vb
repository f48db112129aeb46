''' <summary>
''' Holds one integer Number and has no other state or behavior.
''' </summary>
Friend Class cEpisodes_Missing

	Property Number As Integer

End Class
