''' <summary>
''' Array helpers shared by the modules of this project.
''' </summary>
Module CollectionX

	''' <summary>
	''' Returns the item that stands Index places back from the last one, so -1 gives the item
	''' before the last and -2 the one before that. Index must be negative or zero.
	''' </summary>
	Public Function Peek(Of T)(Items As T(), Index As Integer) As T

		Return Items(Items.Length - 1 + Index)

	End Function

End Module
