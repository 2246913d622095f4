''' <summary>
''' Two plain data holders: BatchOperation carries one request's URL, body, headers, method (GET
''' unless set), paging and cache settings, and BatchOperationResult carries the matching response's
''' status, success flag, body and headers.
''' </summary>
Public Class BatchOperation
	Property RelativeUrl As String
	Property Body As String = ""
	Property Headers As New List(Of (String, String))
	Property ResultVariable As String = ""
	Property MessageVariable As String = ""
	Property NewEtagVariable As String = ""
	Property IsV2 As Boolean = True
	Property Options As String = ""

	Property IsRead As Boolean = False

	Property Mode As String = "GET"
	Property HttpStatus As String = ""

	Property SingleEntityUrl As Boolean = False

	Property RequestedTop As String = ""
	Property RequestedSkip As String = ""

	Property ResultArray As List(Of String) = Nothing
	Property ExpandArray As List(Of String) = Nothing
	Property MainColumnList As List(Of String) = Nothing
	Property ColumnListArray As List(Of String) = Nothing

	' Caching
	Property CacheMode As String = ""
	Property CacheKey As String = ""
	''' <summary>
	''' Defaults to Nothing rather than the empty string the other string properties use.
	''' </summary>
	Property CachedResult As String = Nothing
End Class

Public Class BatchOperationResult
	Property HttpStatus As String
	Property Success As Boolean
	Property Body As String
	''' <summary>
	''' Keys compare case-insensitively, so a header stored as "etag" is still found by the ETag
	''' lookup below.
	''' </summary>
	Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

	Public ReadOnly Property ETag As String
		Get
			Dim etagString As String = Nothing
			' A missing header yields Nothing instead of throwing.
			If Headers.TryGetValue("ETag", etagString) = False Then
				Return Nothing
			End If

			Return etagString
		End Get
	End Property
End Class
