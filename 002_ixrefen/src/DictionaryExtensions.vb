Public Module DictionaryExtensions

	''' <summary>
	''' Tries to get a nested value from a dictionary using a sequence of keys.
	''' </summary>
	Public Function GetNestedValue(dict As Dictionary(Of String, Object), ParamArray keys As String()) As Object
		' With no keys, the dictionary itself is returned.
		Dim current As Object = dict

		' A missing key, a non-dictionary step and a stored Nothing value all yield the same
		' Nothing.
		For Each key In keys
			If current Is Nothing Then Return Nothing

			Dim currentDict = TryCast(current, Dictionary(Of String, Object))
			If currentDict Is Nothing Then Return Nothing

			If Not currentDict.TryGetValue(key, current) Then
				Return Nothing
			End If
		Next

		Return current
	End Function

End Module
