''' <summary>
''' Helpers for whole-file text I/O, lenient number and date parsing, reading JSON fields and
''' formatting dates; each JSON call parses the payload anew.
''' </summary>
Public Module kmtUtils

    Public Function GetTempFolder() As String
        ' The trailing separator is trimmed, so callers must add their own before a file name.
        Return IO.Path.GetTempPath().TrimEnd(IO.Path.DirectorySeparatorChar)
    End Function

    Public Sub WriteCompleteFile(ByVal sFile As String, ByVal sText As String)
        IO.File.WriteAllText(sFile, sText)
    End Sub

    Public Function ReadCompleteFile(ByVal sFile As String) As String
        Return IO.File.ReadAllText(sFile)
    End Function

    Public Function ToInt(ByVal s As String) As Integer
        Dim i As Integer
        ' A failed parse, including Nothing, leaves i at 0, so 0 doubles as the failure value.
        Integer.TryParse(s, i)
        Return i
    End Function

    Public Function ToDate(ByVal s As String) As Date
        Dim d As Date
        If Date.TryParse(s, d) Then Return d
        ' Unparseable text falls back to the current local time instead of failing.
        Return Date.Now
    End Function

    Private Function ParseJSON(ByVal sPayload As String) As Dictionary(Of String, Object)
        Return New Script.Serialization.JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(sPayload)
    End Function

    Public Function ExtractJSONFieldNames(ByVal sPayload As String) As List(Of String)
        Return ParseJSON(sPayload).Keys.ToList
    End Function

    Public Function ExtractJSONfield(ByVal sName As String, ByVal sPayload As String) As String
        Dim oValue As Object = Nothing
        ' A missing key leaves oValue Nothing, which Convert.ToString returns as an empty string.
        ParseJSON(sPayload).TryGetValue(sName, oValue)
        Return Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function StandardDate(ByVal d As Date, ByVal bIncludeTime As Boolean) As String
        If bIncludeTime Then Return d.ToString("yyyy-MM-dd HH:mm:ss")
        Return d.ToString("yyyy-MM-dd")
    End Function

End Module
