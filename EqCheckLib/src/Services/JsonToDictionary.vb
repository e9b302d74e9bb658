Namespace Services
Module JsonToDictionary
    ''' <summary>
    ''' Flattens JSON text into string pairs with regular expressions instead of a JSON parser.
    ''' Nested arrays are handled by calling this function again.
    ''' </summary>
    Public Function ToDictionary(JsonData As String) As Dictionary(Of String, String)
        Dim ItemData As Object = Nothing
        Dim ReturnData As New Dictionary(Of String, String)
        ' For a top-level array, each non-greedy {…} match, which runs to the first closing brace,
        ' is parsed again. The result has a single key "List" holding the serialized list of
        ' dictionaries.
        If JsonData.StartsWith("[") Then
            Dim AryData As New System.Collections.Generic.List(Of Dictionary(Of String, String))  '宣告字典對象清單
            For Each AryMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(JsonData, "{[\s\S]+?}")
                AryData.Add(ToDictionary(AryMatch.ToString))
            Next
            ItemData = AryData
            ReturnData.Add("List", Newtonsoft.Json.JsonConvert.SerializeObject(ItemData))
        Else
            ' Group 1 is the key. Group 2 is a bracketed array, null, a quoted string with its
            ' quotes kept, or an optional minus and digits. For {"id": 5, "name": "Tom"}, id maps
            ' to 5 and name maps to "Tom" with the quotes. A value such as true matches the digit
            ' branch with zero characters, so it is stored as an empty string.
            For Each ItemMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(JsonData, """(.+?)"": {0,1}(\[[\s\S]+?\]|null|"".+?""|-{0,1}\d*)")
                Try
                    If ItemMatch.Groups(2).ToString.StartsWith("[") Then
                        Dim AryData As New System.Collections.Generic.List(Of Dictionary(Of String, String))  '宣告字典對象清單
                        For Each AryMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(ItemMatch.Groups(2).ToString, "{[\s\S]+?}")
                            AryData.Add(ToDictionary(AryMatch.ToString))
                        Next
                        ItemData = AryData
                    ElseIf ItemMatch.Groups(2).ToString.ToLower = "null" Then
                        ' Nothing is not a String, so it is serialized and stored as the text
                        ' null.
                        ItemData = Nothing
                    Else
                        ItemData = ItemMatch.Groups(2).ToString
                    End If
                    ' The indexer is used instead of Add, so for a repeated key the last value
                    ' wins. A failing entry is skipped by the empty Catch.
                    ReturnData(ItemMatch.Groups(1).ToString) = If(TypeOf ItemData Is String, ItemData, Newtonsoft.Json.JsonConvert.SerializeObject(ItemData)) '加入新物件
                Catch Exc As Exception

                End Try
            Next
        End If
        Return ReturnData
    End Function
End Module
End Namespace
