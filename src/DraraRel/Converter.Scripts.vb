Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Xml

Namespace pelleno.DraraRel
Partial Public Class Converter

    ''' <summary>
    ''' Applies the server-side renames for the given product code. Null or empty input, or a code
    ''' matching neither branch, is returned unchanged. The replacements are case-sensitive regexes
    ''' applied one after another, so each step sees the output of the one before it.
    ''' </summary>
    Private Function ConvertAspNetServerFn(sScript As String, sProduct As String) As String
        Dim sResult As String = sScript
        ' Built once and shared by both branches; it maps every EW_x_y (ASPX) or EWR_x_y (ASRX)
        ' match through ConvertConfig.
        Dim oEvaluator As MatchEvaluator = New MatchEvaluator(AddressOf ConvertConfig)
        If Not String.IsNullOrEmpty(sResult) Then
            ' Under Option Compare Text this comparison ignores case, so "aspx" also selects this
            ' branch.
            If sProduct = "ASPX" Then
                ' Must run before the generic EW_x_y rule on the next line, because that rule
                ' would otherwise capture this name and hand it to ConvertConfig.
                sResult = Regex.Replace(sResult, "\bEW_BASIC_SEARCH_IGNORE_PATTERN\b", "Config.BasicSearchIgnorePattern")
                sResult = Regex.Replace(sResult, "\bEW_(\w+)_(\w+)\b", oEvaluator)
                sResult = Regex.Replace(sResult, "\bew_Env\b", "Environment")
                sResult = Regex.Replace(sResult, "\bew_GetConn\b", "GetConnection")
                sResult = Regex.Replace(sResult, "\bew_NotEmpty\b", "!Empty")
                sResult = Regex.Replace(sResult, "\bew_ArrayToJson\b", "ConvertToJson")
                sResult = Regex.Replace(sResult, "\bew_SameStr\b", "SameString")
                sResult = Regex.Replace(sResult, "\bew_SameInt\b", "SameInteger")
                sResult = Regex.Replace(sResult, "\bew_StrToFloat\b", "ConvertToFloatString")
                sResult = Regex.Replace(sResult, "\bew_VarPrint\b", "VarDump")
                sResult = Regex.Replace(sResult, "\bew_CurrentUserIP\b", "CurrentUserIpAddress")
                sResult = Regex.Replace(sResult, "\bforeach\s+\(OrderedDictionary\b", "foreach (var")
                ' Runs after the foreach rule above, which would otherwise no longer find its type.
                ' Drops an optional leading "ref " along with the type name, e.g. "ref
                ' OrderedDictionary d" becomes "Dictionary<string, object> d".
                sResult = Regex.Replace(sResult, "\b(ref\s+)?OrderedDictionary\b", "Dictionary<string, object>")
                sResult = Regex.Replace(sResult, "\bnew\s+OrderedDictionary\b", "new Dictionary<string, object>")
                sResult = Regex.Replace(sResult, "\bCustomMsg\b", "CustomMessage")
                sResult = Regex.Replace(sResult, "\.TableCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\.FldName\b", ".Name")
                sResult = Regex.Replace(sResult, "\.FldCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\.FldIsDetailKey\b", ".IsDetailKey")
                sResult = Regex.Replace(sResult, "\bFldErrMsg\b", "ErrorMessage")
                sResult = Regex.Replace(sResult, "\bObjForm\b", "CurrentForm")
                sResult = Regex.Replace(sResult, "\bBreadcrumb\b", "CurrentBreadcrumb")
                sResult = Regex.Replace(sResult, "\bgsLanguage\b", "CurrentLanguage")
                sResult = Regex.Replace(sResult, "\bgbSkipHeaderFooter\b", "SkipHeaderFooter")
                sResult = Regex.Replace(sResult, "\bgsFormError\b", "FormError")
                sResult = Regex.Replace(sResult, "\bgsSearchError\b", "SearchError")
                sResult = Regex.Replace(sResult, "\bgsExport\b", "ExportType")
                sResult = Regex.Replace(sResult, "\bgsExportFile\b", "ExportFileName")
                sResult = Regex.Replace(sResult, "\bgsCustomExport\b", "CustomExportType")
                sResult = Regex.Replace(sResult, "\bgsEmailErrDesc\b", "EmailError")
                sResult = Regex.Replace(sResult, "\bgsDebugMsg\b", "DebugMessage")
                sResult = Regex.Replace(sResult, "\bgsToken\b", "CurrentToken")
                sResult = Regex.Replace(sResult, "\bgTmpImages\b", "TempImages")
                sResult = Regex.Replace(sResult, "\bEW_P_CS_PRECEDES\b", "CurrencySymbolPrecedesPositive")
                sResult = Regex.Replace(sResult, "\bEW_P_SEP_BY_SPACE\b", "CurrencySymbolSpacePositive")
                sResult = Regex.Replace(sResult, "\bEW_N_CS_PRECEDES\b", "CurrencySymbolPrecedesNegative")
                sResult = Regex.Replace(sResult, "\bEW_N_SEP_BY_SPACE\b", "CurrencySymbolSpaceNegative")
                sResult = Regex.Replace(sResult, "\bEW_P_SIGN_POSN\b", "PositiveSignPosition")
                sResult = Regex.Replace(sResult, "\bEW_N_SIGN_POSN\b", "NegativeSignPosition")
                sResult = Regex.Replace(sResult, "\bEW_DATE_SEPARATOR\b", "DateSeparator")
                sResult = Regex.Replace(sResult, "\bEW_TIME_SEPARATOR\b", "TimeSeparator")
                sResult = Regex.Replace(sResult, "\bEW_DATE_FORMAT\b", "DateFormat")
                sResult = Regex.Replace(sResult, "\bEW_DATE_FORMAT_ID\b", "DateFormatId")
                sResult = Regex.Replace(sResult, "\bLoadTxt\b", "LoadText")
                sResult = Regex.Replace(sResult, "\bcListOption\b", "ListOption")
                ' The lookahead leaves calls alone: "Post(" keeps its name, while a bare "Post"
                ' becomes "_Post". The word boundaries keep names such as "GetConnection" or
                ' "ew_Post" from matching.
                sResult = Regex.Replace(sResult, "\bPost(?!\()\b", "_Post")
                sResult = Regex.Replace(sResult, "\bGet(?!\()\b", "_Get")
                ' Catch-all that must stay last. If it ran earlier, ew_Env would lose only its
                ' prefix and become "Env" instead of "Environment". It is case-sensitive, so EW_
                ' names are not touched here.
                sResult = Regex.Replace(sResult, "\bew_", "")
            ElseIf sProduct = "ASRX" Then
                ' Same pattern as the ASPX branch, but with the EWR_/ewr_ prefixes. The final ewr_
                ' strip at the end likewise has to follow every specific rename.
                sResult = Regex.Replace(sResult, "\bEWR_(\w+)_(\w+)\b", oEvaluator)
                sResult = Regex.Replace(sResult, "\bewr_Env\b", "Environment")
                sResult = Regex.Replace(sResult, "\bewr_GetConn\b", "GetConnection")
                sResult = Regex.Replace(sResult, "\bewr_NotEmpty\b", "!Empty")
                sResult = Regex.Replace(sResult, "\bewr_ArrayToJson\b", "ConvertToJson")
                sResult = Regex.Replace(sResult, "\bewr_SameStr\b", "SameString")
                sResult = Regex.Replace(sResult, "\bewr_SameInt\b", "SameInteger")
                sResult = Regex.Replace(sResult, "\bewr_StrToFloat\b", "ConvertToFloatString")
                sResult = Regex.Replace(sResult, "\bewr_VarPrint\b", "VarDump")
                sResult = Regex.Replace(sResult, "\bewr_CurrentUserIP\b", "CurrentUserIpAddress")
                sResult = Regex.Replace(sResult, "\bforeach\s+\(OrderedDictionary\b", "foreach (var")
                sResult = Regex.Replace(sResult, "\b(ref\s+)?OrderedDictionary\b", "Dictionary<string, object>")
                sResult = Regex.Replace(sResult, "\bnew\s+OrderedDictionary\b", "new Dictionary<string, object>")
                sResult = Regex.Replace(sResult, "\.TableCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\.FldName\b", ".Name")
                sResult = Regex.Replace(sResult, "\.FldCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\bFldErrMsg\b", "ErrorMessage")
                sResult = Regex.Replace(sResult, "\bgsLanguage\b", "CurrentLanguage")
                sResult = Regex.Replace(sResult, "\bgbSkipHeaderFooter\b", "SkipHeaderFooter")
                sResult = Regex.Replace(sResult, "\bgsFormError\b", "FormError")
                sResult = Regex.Replace(sResult, "\bgsSearchError\b", "SearchError")
                sResult = Regex.Replace(sResult, "\bgsExport\b", "ExportType")
                sResult = Regex.Replace(sResult, "\bgsExportFile\b", "ExportFileName")
                sResult = Regex.Replace(sResult, "\bgsCustomExport\b", "CustomExportType")
                sResult = Regex.Replace(sResult, "\bcrField\b", "ReportField")
                sResult = Regex.Replace(sResult, "\bewr_", "")
            End If
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Client-script renames for the two ASP.NET product codes. It returns the input unchanged when
    ''' the input is empty or the code is unknown.
    ''' </summary>
    Private Function ConvertAspNetClientFn(sScript As String, sProduct As String) As String
        Dim sResult As String = sScript
        If Not String.IsNullOrEmpty(sResult) Then
            If sProduct = "ASPX" Then
                sResult = Regex.Replace(sResult, "\bew_ExecuteScalar\b", "ExecuteScalar")
                sResult = Regex.Replace(sResult, "\bew_RemoveHtml\b", "RemoveHtml")
                sResult = Regex.Replace(sResult, "\bew_JsEncode2\b", "JsEncode")
                ' Runs after the specific renames above. Otherwise "@ew_JsEncode2" would become
                ' "@JsEncode2" and the JsEncode rename would no longer match it.
                sResult = Regex.Replace(sResult, "@ew_", "@")
                sResult = Regex.Replace(sResult, "\.TableCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\.FldCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\bgsLanguage\b", "CurrentLanguage")
                sResult = Regex.Replace(sResult, "\bCustomMsg\b", "CustomMessage")
            ElseIf sProduct = "ASRX" Then
                sResult = Regex.Replace(sResult, "\bewr_ExecuteScalar\b", "ExecuteScalar")
                sResult = Regex.Replace(sResult, "\bewr_JsEncode2\b", "JsEncode")
                sResult = Regex.Replace(sResult, "@ewr_", "@")
                sResult = Regex.Replace(sResult, "\.TableCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\.FldCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\bgsLanguage\b", "CurrentLanguage")
            End If
        End If
        Return sResult
    End Function

    Private Function ConvertAspNetTemplateFn(sScript As String, sProduct As String) As String
        Dim sResult As String = sScript
        If Not String.IsNullOrEmpty(sResult) Then
            If sProduct = "ASPX" Then
                sResult = Regex.Replace(sResult, "@ew_", "@")
                sResult = Regex.Replace(sResult, "\.TableCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\.FldCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\.CustomMsg\b", ".CustomMessage")
            ElseIf sProduct = "ASRX" Then
                sResult = Regex.Replace(sResult, "@ewr_", "@")
                sResult = Regex.Replace(sResult, "\.TableCaption\b", ".Caption")
                sResult = Regex.Replace(sResult, "\.FldCaption\b", ".Caption")
            End If
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' PHP server-code renames. It also runs on every &lt;?php ... ?&gt; block found by
    ''' ConvertPhpClientFn, through the two evaluators below.
    ''' </summary>
    Private Function ConvertPhpServerFn(sScript As String, sProduct As String) As String
        Dim sResult As String = sScript
        If Not String.IsNullOrEmpty(sResult) Then
            If sProduct = "PHP" Then
                ' Has to come before the prefix strip on the next line; otherwise EW_TOKEN would
                ' become just "TOKEN".
                sResult = Regex.Replace(sResult, "\bEW_TOKEN\b", "ANTIFORGERY_TOKEN")
                sResult = Regex.Replace(sResult, "\bEW_", "")
                sResult = Regex.Replace(sResult, "\bew_", "")
                sResult = Regex.Replace(sResult, "\bPage_Terminate\b", "terminate")
            ElseIf sProduct = "PHR" Then
                sResult = Regex.Replace(sResult, "\bEWR_TOKEN\b", "ANTIFORGERY_TOKEN")
                sResult = Regex.Replace(sResult, "\bEWR_", "")
                sResult = Regex.Replace(sResult, "\bewr_", "")
                ' The leading \b needs a word character before "->", so "$this->TblVar" matches
                ' and becomes "$this->TableVar".
                sResult = Regex.Replace(sResult, "\b->TblVar\b", "->TableVar")
                sResult = Regex.Replace(sResult, "\b->FldName\b", "->Name")
                ' .NET treats only "$" as special in replacement text, so the backslash is written
                ' as-is, giving "new \DOMDocument".
                sResult = Regex.Replace(sResult, "\bnew\s+DOMDocument\b", "new \DOMDocument")
                sResult = Regex.Replace(sResult, "\bPage_Terminate\b", "terminate")
            End If
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Rewrites client JavaScript in PHP projects: uppercase constants and ew_ functions move onto
    ''' the "ew." object with lower-camel names. Server code embedded in the script is converted
    ''' first.
    ''' </summary>
    Private Function ConvertPhpClientFn(sScript As String, sProduct As String) As String
        Dim sResult As String = sScript
        If Not String.IsNullOrEmpty(sResult) Then
            If sProduct = "PHP" Then
                ' Converts embedded PHP blocks before the EW_ to "ew." rewrite, so constants
                ' inside <?php ?> lose their prefix instead of gaining "ew.". The lazy match
                ' handles each block separately. RegexOptions.Singleline lets "." cross line
                ' breaks, so a block spanning several lines is matched too.
                sResult = Regex.Replace(sResult, "<\?php(.+?)\?>", New MatchEvaluator(AddressOf ConvertPhpMakerServerFn), RegexOptions.Singleline)
                ' For example, EW_DATE_SEPARATOR becomes ew.DATE_SEPARATOR; the rest of the name
                ' is left as it is.
                sResult = Regex.Replace(sResult, "\bEW_", "ew.")
                sResult = Regex.Replace(sResult, "\bewLanguage.Phrase", "ew.language.phrase")
                sResult = Regex.Replace(sResult, "\bewVars\b", "ew.vars")
                sResult = Regex.Replace(sResult, "\bOnError\b", "onError")
                ' The two MultiPage rules must run before CurrentForm is lowercased below, since
                ' they match the capitalised "CurrentForm." prefix.
                sResult = Regex.Replace(sResult, "\bCurrentForm.MultiPage.Set\b", "currentForm.multiPage.set")
                sResult = Regex.Replace(sResult, "\bCurrentForm.MultiPage.TogglePage\b", "currentForm.multiPage.togglePage")
                sResult = Regex.Replace(sResult, "\bCurrentPageID\b", "currentPageID")
                sResult = Regex.Replace(sResult, "\bCurrentForm\b", "currentForm")
                sResult = Regex.Replace(sResult, "\bCurrentSearchForm\b", "currentSearchForm")
                sResult = Regex.Replace(sResult, "\bCurrentAdvancedSearchForm\b", "currentAdvancedSearchForm")
                ' Each ew_ name gets a lowercase first letter through ConvertPhpMakerClientFn, e.g.
                ' ew_ShowMessage becomes ew.showMessage.
                sResult = Regex.Replace(sResult, "\bew_(\w+)", New MatchEvaluator(AddressOf ConvertPhpMakerClientFn))
                ' The combined selector lists are replaced first, so ".btn-google, .btn-facebook"
                ' becomes a single ".social-auth-links a" rather than two copies joined by a
                ' comma.
                sResult = Regex.Replace(sResult, "\.btn-google,\s*\.btn-facebook\b", ".social-auth-links a")
                sResult = Regex.Replace(sResult, "\.btn-facebook,\s*\.btn-google\b", ".social-auth-links a")
                sResult = Regex.Replace(sResult, "\.btn-google\b", ".social-auth-links a")
                sResult = Regex.Replace(sResult, "\.btn-facebook\b", ".social-auth-links a")
            ElseIf sProduct = "PHR" Then
                sResult = Regex.Replace(sResult, "<\?php(.+?)\?>", New MatchEvaluator(AddressOf ConvertPhpReportMakerServerFn), RegexOptions.Singleline)
                sResult = Regex.Replace(sResult, "\bEWR_", "ew.")
                sResult = Regex.Replace(sResult, "\bewLanguage.Phrase", "ew.language.phrase")
                sResult = Regex.Replace(sResult, "\bewrVar\b", "ew.vars")
                sResult = Regex.Replace(sResult, "\bOnError\b", "onError")
                sResult = Regex.Replace(sResult, "\bCurrentPageID\b", "currentPageID")
                sResult = Regex.Replace(sResult, "\bCurrentForm\b", "currentForm")
                sResult = Regex.Replace(sResult, "\bewr_(\w+)", New MatchEvaluator(AddressOf ConvertPhpReportMakerClientFn))
                sResult = Regex.Replace(sResult, "\.btn-google,\s*\.btn-facebook\b", ".social-auth-links a")
                sResult = Regex.Replace(sResult, "\.btn-facebook,\s*\.btn-google\b", ".social-auth-links a")
                sResult = Regex.Replace(sResult, "\.btn-google\b", ".social-auth-links a")
                sResult = Regex.Replace(sResult, "\.btn-facebook\b", ".social-auth-links a")
            End If
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Match evaluator that passes the whole matched &lt;?php ... ?&gt; text through the "PHP"
    ''' server renames, tags included.
    ''' </summary>
    Private Function ConvertPhpMakerServerFn(m As Match) As String
        Return ConvertPhpServerFn(m.ToString(), "PHP")
    End Function

    ''' <summary>
    ''' Same as the evaluator above, but applies the "PHR" renames.
    ''' </summary>
    Private Function ConvertPhpReportMakerServerFn(m As Match) As String
        Return ConvertPhpServerFn(m.ToString(), "PHR")
    End Function

    ''' <summary>
    ''' Gets its name from capture group 1. The whole match is "ew_" followed by that name, so the
    ''' Replace swaps the entire match.
    ''' </summary>
    Private Function ConvertPhpMakerClientFn(m As Match) As String
        Dim sName As String = m.Groups(1).Value
        ' \w+ guarantees at least one character, so Substring(0, 1) always succeeds. "Alert"
        ' becomes "alert".
        Dim sNewName As String = sName.Substring(0, 1).ToLowerInvariant() & sName.Substring(1)
        Return m.ToString().Replace("ew_" & sName, "ew." & sNewName)
    End Function

    Private Function ConvertPhpReportMakerClientFn(m As Match) As String
        Dim sName As String = m.Groups(1).Value
        Dim sNewName As String = sName.Substring(0, 1).ToLowerInvariant() & sName.Substring(1)
        Return m.ToString().Replace("ewr_" & sName, "ew." & sNewName)
    End Function

    ''' <summary>
    ''' Template renames for "PHP": ew_ExecuteScalar loses its prefix and camel-case table class
    ''' names become hyphenated. The \b boundaries keep ewTable from matching inside
    ''' ewTableSeparate, so the order of these rules does not matter.
    ''' </summary>
    Private Function ConvertPhpTemplateFn(sScript As String, sProduct As String) As String
        Dim sResult As String = sScript
        If Not String.IsNullOrEmpty(sResult) Then
            If sProduct = "PHP" Then
                sResult = Regex.Replace(sResult, "\bew_ExecuteScalar\b", "ExecuteScalar")
                sResult = Regex.Replace(sResult, "\bewTable\b", "ew-table")
                sResult = Regex.Replace(sResult, "\bewTableSeparate\b", "ew-table-separate")
                sResult = Regex.Replace(sResult, "\bewRow\b", "ew-row")
                sResult = Regex.Replace(sResult, "\bewCell\b", "ew-cell")
                sResult = Regex.Replace(sResult, "\bewTableHeader\b", "ew-table-header")
                sResult = Regex.Replace(sResult, "\bewTableFooter\b", "ew-table-footer")
            ElseIf sProduct = "PHR" Then
            End If
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Wraps the value of group 1 as " {{{dbvalue X}}} ". String.Replace changes every copy of that
    ''' text within the whole match, not only the captured one. For example, with group 1 "a" in the
    ''' match "a=a", both copies are wrapped.
    ''' </summary>
    Private Function ConvertPhpTemplateValueFn(m As Match) As String
        Dim sValue As String = m.Groups(1).Value
        Return m.ToString().Replace(sValue, " {{{dbvalue " & sValue & "}}} ")
    End Function

    ''' <summary>
    ''' Changes the project element in place over two passes across every table element with
    ''' TblLoaded "1" under each database element. The first pass sets the multi-page flags. The
    ''' second pass creates the per-page captions and then the joined caption list.
    ''' </summary>
    Private Sub ProcessMultiPage(ByRef ProjNode As XmlElement)
        Dim sTblLoaded, sPageIndex As String
        Dim bMultiPage As Boolean
        Dim sPageNo As String
        Dim arParts As String()
        Dim sLabels As String
        Dim arLabels As String()
        Dim sCaption As String
        ' A table counts as multi-page as soon as one of its field elements has an FldPageIndex
        ' other than "1" or "0", e.g. "2". The loop then exits early.
        For Each dbNode As XmlNode In ProjNode.ChildNodes
            If dbNode.Name.ToLower() = "database" Then
                For Each tblNode As XmlNode In dbNode.ChildNodes
                    If tblNode.Name.ToLower() = "table" Then
                        sTblLoaded = CType(tblNode, XmlElement).GetAttribute("TblLoaded")
                        If sTblLoaded = "1" Then
                            bMultiPage = False
                            For Each fldNode As XmlNode In tblNode.ChildNodes
                                If fldNode.Name.ToLower() = "field" Then
                                    sPageIndex = CType(fldNode, XmlElement).GetAttribute("FldPageIndex")
                                    If sPageIndex <> "1" And sPageIndex <> "0" Then
                                        bMultiPage = True
                                        Exit For
                                    End If
                                End If
                            Next
                            ' Applies only to sources below version 2. All three flags are set
                            ' together, and only on tables found to be multi-page; other tables
                            ' keep their attributes.
                            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetPrdType = TargetProductType.Web Then
                                If bMultiPage Then
                                    CType(tblNode, XmlElement).SetAttribute("TblMultiPageAdd", "1")
                                    CType(tblNode, XmlElement).SetAttribute("TblMultiPageEdit", "1")
                                    CType(tblNode, XmlElement).SetAttribute("TblMultiPageView", "1")
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next
        ' Runs after the first pass. For one table, the version-3 step below can write
        ' TblPageCaption attributes that the version-9 step then reads in the same iteration.
        For Each dbNode As XmlNode In ProjNode.ChildNodes
            If dbNode.Name.ToLower() = "database" Then
                For Each tblNode As XmlNode In dbNode.ChildNodes
                    If tblNode.Name.ToLower() = "table" Then
                        sTblLoaded = CType(tblNode, XmlElement).GetAttribute("TblLoaded")
                        If sTblLoaded = "1" Then
                            ' Upgrades from below 3 to 3 or later turn TblMultiPageLabels entries
                            ' of the form caption=page into separate attributes. For example,
                            ' "\"Main=1\",\"Extra=2\"" gives TblPageCaption1="Main" and
                            ' TblPageCaption2="Extra".
                            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 3 And m_TargetIntVer >= 3 And m_TargetPrdType = TargetProductType.Web Then
                                sLabels = CType(tblNode, XmlElement).GetAttribute("TblMultiPageLabels")
                                If Not String.IsNullOrEmpty(sLabels) Then
                                    ' The split on commas ignores quotes, so a comma inside a
                                    ' caption starts a new entry.
                                    arLabels = sLabels.Split(","c)
                                    For i As Integer = 0 To arLabels.GetUpperBound(0)
                                        If Not String.IsNullOrEmpty(arLabels(i)) Then
                                            ' Quotes are removed before splitting on "=". The
                                            ' caption is the text before the first "=" and the
                                            ' page number is the text after it; any further parts
                                            ' are ignored.
                                            arParts = UnQuote(arLabels(i)).Split("="c)
                                            ' Entries without an "=" give a single part and are
                                            ' skipped.
                                            If Not (arParts.GetUpperBound(0) < 1) Then
                                                sPageNo = arParts(1)
                                                sCaption = arParts(0)
                                                CType(tblNode, XmlElement).SetAttribute("TblPageCaption" & sPageNo, sCaption)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            ' Upgrades from below 9 to 9 or later join TblPageCaption1,
                            ' TblPageCaption2 and so on with "|". Collection stops at the first
                            ' missing or empty number, so captions after a gap are not included.
                            If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 9 And m_TargetIntVer >= 9 And m_TargetPrdType = TargetProductType.Web Then
                                Dim sCaptions As String = ""
                                Dim iPage As Integer = 1
                                sCaption = CType(tblNode, XmlElement).GetAttribute("TblPageCaption" & iPage)
                                While Not String.IsNullOrEmpty(sCaption)
                                    If sCaptions <> "" Then sCaptions &= "|"
                                    ' A caption containing a space or a quote is wrapped in
                                    ' quotes, with inner quotes doubled. For example, Main and
                                    ' More Info give Main|"More Info".
                                    If sCaption.Contains(" ") Or sCaption.Contains("""") Then sCaption = """" & sCaption.Replace("""", """""") & """"
                                    sCaptions &= sCaption
                                    iPage += 1
                                    sCaption = CType(tblNode, XmlElement).GetAttribute("TblPageCaption" & iPage)
                                End While
                                ' Always written when the gate passes; a table with no
                                ' TblPageCaption1 gets an empty TblPageCaptions.
                                CType(tblNode, XmlElement).SetAttribute("TblPageCaptions", sCaptions)
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes one pair of surrounding double quotes. A lone quote character, null or empty input,
    ''' and values not quoted at both ends are returned unchanged; "\"\"" becomes empty.
    ''' </summary>
    Private Function UnQuote(val As String) As String
        If Not String.IsNullOrEmpty(val) AndAlso val.Length > 1 Then
            If val.StartsWith("""") And val.EndsWith("""") Then
                Return val.Substring(1, val.Length - 2)
            Else
                Return val
            End If
        Else
            Return val
        End If
    End Function

    ''' <summary>
    ''' Turns the single TblSrchType value into three separate search flags on every table element,
    ''' whether or not it is loaded.
    ''' </summary>
    Private Sub ProcessTblSrchType(ByRef ProjNode As XmlElement)
        Dim sSrchType As String
        ' Applies only to upgrades from below version 4 to version 4 or later, with product type 1
        ' and both upgrade flags set.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = TargetProductType.Web Then
            For Each dbNode As XmlNode In ProjNode.ChildNodes
                If dbNode.Name.ToLower() = "database" Then
                    For Each tblNode As XmlNode In dbNode.ChildNodes
                        If tblNode.Name.ToLower() = "table" Then
                            sSrchType = CType(tblNode, XmlElement).GetAttribute("TblSrchType")
                            ' Option Compare Text makes these comparisons ignore case, so "basic"
                            ' also matches. BASIC and BOTH both enable the extended basic search.
                            If sSrchType = "BASIC" Then
                                CType(tblNode, XmlElement).SetAttribute("TblSearch", "0")
                                CType(tblNode, XmlElement).SetAttribute("TblBasicSearch", "1")
                                CType(tblNode, XmlElement).SetAttribute("TblExtendedBasicSearch", "1")
                            ElseIf sSrchType = "ADVANCED" Then
                                CType(tblNode, XmlElement).SetAttribute("TblSearch", "1")
                                CType(tblNode, XmlElement).SetAttribute("TblBasicSearch", "0")
                                CType(tblNode, XmlElement).SetAttribute("TblExtendedBasicSearch", "0")
                            ElseIf sSrchType = "BOTH" Then
                                CType(tblNode, XmlElement).SetAttribute("TblSearch", "1")
                                CType(tblNode, XmlElement).SetAttribute("TblBasicSearch", "1")
                                CType(tblNode, XmlElement).SetAttribute("TblExtendedBasicSearch", "1")
                            Else
                                ' A missing attribute reads as empty and ends up here, so any
                                ' value other than the three known ones turns all three flags off.
                                CType(tblNode, XmlElement).SetAttribute("TblSearch", "0")
                                CType(tblNode, XmlElement).SetAttribute("TblBasicSearch", "0")
                                CType(tblNode, XmlElement).SetAttribute("TblExtendedBasicSearch", "0")
                            End If
                        End If
                    Next
                End If
            Next
        End If
    End Sub

End Class
End Namespace
