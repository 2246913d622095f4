Imports System.Collections
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Web.Script.Serialization

''' <summary>
''' Thin, robust wrapper around the JSON serialiser already used in this code base
''' (<see cref="System.Web.Script.Serialization.JavaScriptSerializer"/>, i.e.
''' System.Web.Extensions.dll).  Used for serialising/parsing catalogue and
''' tool argument/result payloads.
''' There is no Newtonsoft.Json reference in the project, so this avoids a new
''' third-party dependency.  All conversions favour a tolerant behaviour
''' (missing/unexpected values return sensible defaults rather than throwing).
''' </summary>
Friend Module Json

    '*  MaxJsonLength is raised well above the 2 MB default so a single catalogue
    '*  (_aitools_) or a large result payload can never trip the serialiser limit
    Private ReadOnly Serializer As New JavaScriptSerializer() With {.MaxJsonLength = Int32.MaxValue}

#Region "Serialise / parse"

    ''' <summary>Serialises any value to a JSON string.</summary>
    Public Function Serialize(value As Object) As String
        Return Serializer.Serialize(value)
    End Function

    ''' <summary>Parses a JSON string into nested Dictionary/ArrayList/values.</summary>
    Public Function Parse(text As String) As Object
        ' Malformed text throws here, so callers such as ParseCatalog fail before changing any
        ' state.
        Return Serializer.DeserializeObject(text)
    End Function

#End Region

#Region "Tolerant value extractors"

    Public Function AsObject(value As Object) As Dictionary(Of String, Object)
        ' Returns Nothing for anything that is not a JSON object, including arrays, scalars and
        ' null.
        Return TryCast(value, Dictionary(Of String, Object))
    End Function

    Public Function [Str](obj As Dictionary(Of String, Object), key As String) As String
        If obj Is Nothing Then Return Nothing
        Dim value As Object = Nothing
        ' A key holding null gives Nothing, the same as a missing key. Numbers are converted with
        ' the invariant culture, so 1.5 reads "1.5" on every machine.
        If obj.TryGetValue(key, value) AndAlso value IsNot Nothing Then _
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        Return Nothing
    End Function

    Public Function [Int](obj As Dictionary(Of String, Object), key As String) As Integer
        Dim text As String = [Str](obj, key)
        Dim result As Integer
        ' Missing, non-integer or out-of-range values all give 0, which cannot be told apart from
        ' a stored 0.
        If text IsNot Nothing AndAlso Integer.TryParse(text, NumberStyles.Integer, _
                CultureInfo.InvariantCulture, result) Then Return result
        Return 0
    End Function

    ''' <summary>Reads a json array member as an <see cref="IList"/>, or Nothing.</summary>
    Public Function List(obj As Dictionary(Of String, Object), key As String) As IList
        If obj Is Nothing Then Return Nothing
        Dim value As Object = Nothing
        ' A key that is present but holds a non-array value also gives Nothing.
        If obj.TryGetValue(key, value) Then Return TryCast(value, IList)
        Return Nothing
    End Function

#End Region

End Module
