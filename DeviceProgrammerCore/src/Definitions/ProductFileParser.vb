Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Collections.Generic

Namespace Definitions
    Friend NotInheritable Class ProductFileParser

        ''' <summary>
        ''' Multiline lets ^ match at every line start, so each line beginning with a bracketed name
        ''' starts a command. Group 1 holds the text inside the brackets.
        ''' </summary>
        Private Shared commandExpr As New Regex("^\s*\[([^\]]+)\]", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline)
        ''' <summary>
        ''' Matches name = value. The value is either a brace block of one or more parameter
        ''' definitions, each a run of key: value pairs joined by commas and ending in a semicolon,
        ''' with each definition captured in "params", or the rest of the line in "value". Quoted
        ''' values may contain commas and semicolons.
        ''' </summary>
        Private Shared commandDataExpr As New Regex("\s*(?<name>[^=\s]+)\s*=\s*(?(\{)\{(?<params>(?:\s*\w+\s*:\s*(?(['""])(?<open>['""]).+?(?<close-open>\k<open>)|[^,;]+)\s*,)*(?:\s*\w+\s*:\s*(?(['""])(?<open>['""]).+?(?<close-open>\k<open>)|[^;]+)\s*;))+\s*}|(?<value>[^\r\n]+))", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline)
        ''' <summary>
        ''' Matches one entry of a values list: a decimal or 0x hex number, then - or =, then a name
        ''' running up to a slash or the end. For example, "0=Off/1=On" yields 0 with Off and 1 with
        ''' On.
        ''' </summary>
        Private Shared enumExpr As New Regex("(0x[\dA-F]+|\d+)\s*[-=]\s*([^/]+?)\s*(?:[/]|$)", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline)
        ''' <summary>
        ''' Matches one key: value pair ending in a comma or semicolon. For a quoted value, the
        ''' balancing group leaves the text between the quotes in "close".
        ''' </summary>
        Private Shared propertyExpr As New Regex("\s*(?<property>(?<name>\w+)\s*:\s*(?<value>(?(['""])(?<open>['""]).+?(?<close-open>\k<open>)|[^,;]+)))\s*[,;]", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline)
        ''' <summary>
        ''' Matches a paired tag with its content, non-greedily, so each element ends at the first
        ''' closing tag of the same name. "oc" holds the tag name and "att" the rest of the opening
        ''' tag.
        ''' </summary>
        Private Shared infoExpr As New Regex("(?<open><(?<oc>[^ >]+)(?<att>[^>]*)>)(?<content>.*?)(?<close-open></\k<oc>>)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Private Sub New()

        End Sub
        ''' <summary>
        ''' Records where a version element sits in the text and which range it declares. Command
        ''' headers inside that span belong to the version.
        ''' </summary>
        Private NotInheritable Class VersionStart
            Public StartIndex As Integer
            Public EndIndex As Integer
            Public Min As Version
            Public Max As Version
        End Class
        Public Shared Function ParseFile(ByVal fileName As String) As IEnumerable(Of ProductDef)
            ' Returns Nothing both for a missing file and, below, for a file with no command
            ' headers or no name = value lines.
            If Not File.Exists(fileName) Then Return Nothing

            Dim text As String = File.ReadAllText(fileName)
            Dim cInfos As MatchCollection = infoExpr.Matches(text)
            Dim cNames As MatchCollection = commandExpr.Matches(text)
            ' All three searches run over the whole text. Values are later assigned to commands by
            ' character position alone.
            Dim cDatas As MatchCollection = commandDataExpr.Matches(text)

            If cNames.Count = 0 OrElse cDatas.Count = 0 Then Return Nothing

            Dim instructions As String = Nothing
            Dim productFamily As String
            Dim products As List(Of ProductDef)
            Dim globalName As String = Nothing

            Dim versionLocator As New List(Of VersionStart)
            Dim val As String
            Dim versionDetails As String

            If cInfos.Count > 0 Then
                'handle infos
                For i As Integer = 0 To cInfos.Count - 1
                    val = cInfos(i).Groups("content").Value
                    ' Runs of two or more spaces or tabs collapse to one space, so indented text
                    ' reads as a single line.
                    val = Regex.Replace(val, "[\t ]{2,}", " ")
                    ' Tag names are matched ignoring case, and unknown tags are skipped. If
                    ' instructions or globalname appears twice, the later one wins.
                    Select Case cInfos(i).Groups("oc").Value.ToLowerInvariant()
                        Case "instructions"
                            instructions = val
                        Case "globalname"
                            globalName = val
                        Case "version"
                            versionDetails = cInfos(i).Groups("att").Value
                            ' Only major.minor is read from the attributes, for example min=1.2. A
                            ' missing min becomes 0.0 and a missing max becomes MaxValue.MaxValue,
                            ' which are the open-bound markers that ProductDef.VersionName checks
                            ' for.
                            Dim minV As Match = Regex.Match(versionDetails, "min=(\d+)\.(\d+)")
                            Dim maxV As Match = Regex.Match(versionDetails, "max=(\d+)\.(\d+)")
                            Dim minVers As Version
                            Dim maxVers As Version
                            If minV.Success Then _
                                minVers = New Version(Integer.Parse(minV.Groups(1).Value), Integer.Parse(minV.Groups(2).Value)) _
                            Else _
                                minVers = New Version(0, 0)
                            If maxV.Success Then _
                                maxVers = New Version(Integer.Parse(maxV.Groups(1).Value), Integer.Parse(maxV.Groups(2).Value)) _
                            Else _
                                maxVers = New Version(Integer.MaxValue, Integer.MaxValue)
                            Dim vl As New VersionStart()
                            ' The span runs from the opening tag to the end of the closing tag, so
                            ' only headers written inside the element are picked up.
                            vl.StartIndex = cInfos(i).Index
                            vl.EndIndex = cInfos(i).Index + cInfos(i).Length
                            vl.Min = minVers
                            vl.Max = maxVers
                            versionLocator.Add(vl)
                    End Select
                Next
            End If

            ' The family name comes from the file name, so Widgets.txt gives products named
            ' Widgets.
            productFamily = Path.GetFileNameWithoutExtension(fileName)
            products = New List(Of ProductDef)

            ' There is one product per version element, each with its own command set. Headers
            ' outside every version element are then left out.
            If versionLocator.Count > 0 Then
                For Each vl As VersionStart In versionLocator
                    'Create each new product and add it to the list.
                    products.Add(New ProductDef( _
                                 productFamily, _
                                 CreateCommands(cNames, cDatas, vl.StartIndex, vl.EndIndex), _
                                  vl.Min, _
                                  vl.Max _
                                  ))
                Next
            Else
                products.Add(New ProductDef( _
                             productFamily, _
                             CreateCommands(cNames, cDatas, 0, text.Length), _
                             New Version(0, 0), _
                             New Version(Integer.MaxValue, Integer.MaxValue) _
                             ))
            End If

            'Set shared information for each product.
            For Each pd As ProductDef In products
                pd.Instructions = instructions
                ' Every product gets the same text. Files without these tags set both properties
                ' to Nothing.
                pd.SecondaryName = globalName
            Next
            Return products
        End Function
        ''' <summary>
        ''' Builds a command for each header whose index lies in [startIndex, endIndex). Matches
        ''' come in text order, so the loop stops at the first header past the range.
        ''' </summary>
        Private Shared Function CreateCommands(ByVal nameMatches As MatchCollection, ByVal propertyMatches As MatchCollection, ByVal startIndex As Integer, ByVal endIndex As Integer) As CommandDef()
            Dim toRet As New List(Of CommandDef)
            Dim name As Match
            Dim properties As List(Of Match)
            For m As Integer = 0 To nameMatches.Count - 1
                name = nameMatches(m)
                If name.Index < startIndex Then
                    Continue For
                ElseIf name.Index >= endIndex Then
                    Exit For
                End If
                Dim nameVal As String = name.Groups(1).Value.Trim()
                'Get command details here
                Dim prevIndex As Integer = name.Index

                Dim nextIndex As Integer
                ' A command's values are the name = value matches after its header and before the
                ' next header, or before endIndex where that comes first.
                If m + 1 < nameMatches.Count Then
                    nextIndex = Math.Min(nameMatches(m + 1).Index, endIndex)
                Else
                    nextIndex = endIndex
                End If
                properties = New List(Of Match)()
                For Each prop As Match In propertyMatches
                    If prop.Index > prevIndex AndAlso prop.Index < nextIndex Then
                        properties.Add(prop)
                    End If
                Next
                toRet.Add(CreateCommand(nameVal, properties))
            Next
            Return toRet.ToArray()
        End Function
        ''' <summary>
        ''' Keys are compared ignoring case, and unknown keys are skipped. A repeated key overrides
        ''' the earlier one, except that parameters and data add to their lists.
        ''' </summary>
        Private Shared Function CreateCommand(ByVal name As String, ByVal properties As List(Of Match)) As CommandDef
            Dim rr As Integer = -1
            Dim rrs As Integer = -1
            Dim wr As Integer = -1
            Dim wrs As Integer = -1
            Dim type As CommandType
            Dim lst As New List(Of ParamDef)
            Dim outputList As New List(Of ParamDef)
            Dim code As String = String.Empty

            Dim pVal As String
            Dim pLow As String
            Dim value As Match
            For i As Integer = 0 To properties.Count - 1
                value = properties(i)
                pVal = value.Groups("value").Value.Trim()
                pLow = value.Groups("name").Value.Trim().ToLower(CultureManager.DefaultCulture)
                If pLow = "type" Then
                    ' An unknown type name makes Enum.Parse throw ArgumentException. With no type
                    ' key, the first CommandType member is used.
                    type = CType([Enum].Parse(GetType(CommandType), pVal, True), CommandType)
                ElseIf pLow = "read" Then
                    rr = ParseInt(pVal)
                ElseIf pLow = "readresponse" Then
                    rrs = ParseInt(pVal)
                ElseIf pLow = "write" Then
                    wr = ParseInt(pVal)
                ElseIf pLow = "writeresponse" Then
                    wrs = ParseInt(pVal)
                ElseIf pLow = "parameters" Then
                    ' Each definition captured inside the braces becomes one ParamDef, in file
                    ' order.
                    For Each cp As Capture In value.Groups("params").Captures
                        lst.Add(CreateParameter(cp))
                    Next
                ElseIf pLow = "data" Then
                    For Each cp As Capture In value.Groups("params").Captures
                        outputList.Add(CreateParameter(cp))
                    Next
                ElseIf pLow = "code" Then
                    code = pVal
                End If
            Next
            ' With no read key, rr stays -1 and CByte(-1) throws OverflowException, so every
            ' command needs a read code. The other codes pass -1 on to CommandDef, which derives
            ' them.
            Dim toRet As New CommandDef(name, CByte(rr), rrs, wr, wrs)
            toRet.Type = type
            toRet.Code = code
            toRet.Parameters = lst.ToArray()
            toRet.Data = outputList.ToArray()
            Return toRet
        End Function
        Private Shared Function CreateParameter(ByVal data As Capture) As ParamDef
            Dim toRet As New ParamDef()
            ' Parses the pairs of one captured definition. Any key not handled below is ignored.
            Dim values As MatchCollection = propertyExpr.Matches(data.Value)
            Dim pVal As String
            Dim pLow As String
            For Each value As Match In values
                pVal = value.Groups("value").Value.Trim()
                pLow = value.Groups("name").Value.Trim().ToLower(CultureManager.DefaultCulture)
                If pLow = "name" Then
                    toRet.Name = pVal
                ElseIf pLow = "scale" Then
                    toRet.Scale = Integer.Parse(pVal, CultureManager.NumberFormatter)
                ElseIf pLow = "type" Then
                    toRet.Type = CType([Enum].Parse(GetType(ParamType), pVal, True), ParamType)
                ElseIf pLow = "min" Then
                    toRet.Minimum = Integer.Parse(pVal, CultureManager.NumberFormatter)
                ElseIf pLow = "max" Then
                    toRet.Maximum = Integer.Parse(pVal, CultureManager.NumberFormatter)
                ElseIf pLow = "units" Then
                    ' A quoted value uses the text between the quotes. An unquoted value is used
                    ' trimmed.
                    If value.Groups("close").Value.Length > 0 Then
                        toRet.Units = value.Groups("close").Value
                    Else
                        toRet.Units = pVal
                    End If
                ElseIf pLow = "length" Then
                    toRet.Length = ParseInt(pVal)
                ElseIf pLow = "values" Then
                    Dim enums As New List(Of EnumValue)()
                    Dim m As MatchCollection = enumExpr.Matches(pVal)
                    For Each v As Match In m
                        ' Each entry's number must fit in a byte, or CByte throws
                        ' OverflowException.
                        enums.Add(New EnumValue(v.Groups(2).Value, CByte(ParseInt(v.Groups(1).Value))))
                    Next
                    toRet.Values = enums.ToArray()
                ElseIf pLow = "flags" Then
                    ' Uses the same list syntax as values and also sets IsFlags.
                    toRet.IsFlags = True
                    Dim enums As New List(Of EnumValue)()
                    Dim m As MatchCollection = enumExpr.Matches(pVal)
                    For Each v As Match In m
                        enums.Add(New EnumValue(v.Groups(2).Value, CByte(ParseInt(v.Groups(1).Value))))
                    Next
                    toRet.Values = enums.ToArray()
                ElseIf pLow = "visible" Then
                    ' Boolean.Parse accepts only true or false, ignoring case and surrounding
                    ' whitespace, and throws on anything else.
                    toRet.Visible = Boolean.Parse(pVal)
                ElseIf pLow = "order" Then
                    toRet.Order = CType([Enum].Parse(GetType(ByteOrder), pVal, True), ByteOrder)
                End If
            Next
            Return toRet
        End Function
        Private Shared Function ParseInt(ByVal value As String) As Integer
            ' Only a lowercase 0x prefix is read as hex, so "0x1F" gives 31, while "0X1F" goes to
            ' the decimal branch and throws FormatException.
            If value.StartsWith("0x") Then
                Return Integer.Parse(value.Substring(2), Globalization.NumberStyles.AllowHexSpecifier, CultureManager.NumberFormatter)
            Else
                Return Integer.Parse(value, CultureManager.NumberFormatter)
            End If
        End Function
    End Class
End Namespace
