Option Compare Text

Imports System.Xml
Imports System.Text.RegularExpressions

Namespace pelleno.DraraRel
Partial Public Class Converter

    ''' <summary>
    ''' Rewrites every CustomScript child of ProjNode in place, in passes ordered by the version
    ''' that introduced each change: 2, 4, 5, 6, 8, 10, a combined 11/13 loop, 11 for ASP.NET, then
    ''' 12. Each gated pass needs m_UpgradeRequired and m_AllowUpgrade, a source version below the
    ''' step and a target at or above it. A project that crosses several steps gets all of them, and
    ''' each pass reads the text the previous pass wrote back. Moving a pass therefore changes what
    ''' the exact-text matches of later passes see.
    ''' </summary>
    Private Sub ProcessEvents(ByRef ProjNode As XmlElement)
        Dim tStr As String
        ' LangStr is shared by the passes rather than scoped to one node. After the version 5 loop
        ' it still holds the ScriptLanguage of the last CustomScript visited. The generated ASRX
        ' chart nodes take the language of the table scripts merged into them (ChartLangStr).
        Dim LangStr As String = ""
        Dim ChartLangStr As String = ""

        ' Remove all CustomScript nodes when upgrading a DBAPP project to version 2
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 2 And m_TargetIntVer >= 2 And m_TargetProduct = "DBAPP" Then
            ' Only direct CustomScript children of ProjNode are selected. CustomScript elements
            ' nested deeper in the project are left in place.
            Dim cslist As XmlNodeList = ProjNode.SelectNodes("CustomScript")
            ' The matches are copied into a List before the loop, so the removals below never run
            ' against the collection being iterated.
            For Each scriptNode As XmlNode In cslist.Cast(Of XmlNode)().ToList()
                ProjNode.RemoveChild(scriptNode)
            Next
        End If

        ' Convert event parameters as per version 4 (Web)
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 4 And m_TargetIntVer >= 4 And m_TargetPrdType = TargetProductType.Web Then ' Target is Web
            ' This pass neither adds nor removes nodes and only replaces script text, so
            ' ChildNodes can be walked directly.
            For Each tNode As XmlNode In ProjNode.ChildNodes
                ' The name check also keeps the DirectCast calls below from meeting text or
                ' comment nodes, whose names begin with "#".
                If tNode.Name.ToLower() = "customscript" Then
                    ' GetAttribute returns an empty string, not Nothing, when the attribute is
                    ' absent. A script without ScriptType or ScriptName therefore matches none of
                    ' the branches below and is written back unchanged.
                    Dim scripttype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptType")
                    Dim scriptcodetype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCodeType")
                    Dim scriptname As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptName")
                    LangStr = DirectCast(tNode, XmlElement).GetAttribute("ScriptLanguage")
                    ' The script source is the first child of the CustomScript element, and the
                    ' same child is overwritten at the end of the iteration. An element with no
                    ' children is read as "" and not written back.
                    tStr = If(tNode.ChildNodes(0)?.InnerText, "")

                    ' Everything in this block is limited to server-side table scripts. The global
                    ' events handled further down (field access, Message_Showing, User_LoggingIn)
                    ' are tested on their own conditions.
                    If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" Then

                        ' Add $rs param for PHP row inserting/inserted/updating/updated/updateconflict events
                        If m_TargetProduct = "PHP" Then
                            ' The exact header text and the lower-cased ScriptName must both
                            ' match. Another script that merely contains this header is not
                            ' touched. The IndexOf here is a case-sensitive culture comparison.
                            If tStr?.IndexOf("Function Row_Inserting(&$rs) {") >= 0 And scriptname?.ToLower() = "row_inserting" Then
                                ' The single parameter becomes the old/new pair, and an alias line
                                ' is injected right after the opening brace, so the unchanged body
                                ' still reads and writes $rs. Example: "Function
                                ' Row_Inserting(&$rs) {" becomes "Function Row_Inserting($rsold,
                                ' &$rsnew) {", then a new line "$rs =& $rsnew;", then the original
                                ' body.
                                tStr = tStr.Replace("Function Row_Inserting(&$rs) {",
                                        "Function Row_Inserting($rsold, &$rsnew) {" & System.Environment.NewLine &
                                        "$rs =& $rsnew;" & System.Environment.NewLine)
                            End If

                            If tStr?.IndexOf("Function Row_Inserted(&$rs) {") >= 0 And scriptname?.ToLower() = "row_inserted" Then
                                ' Same aliasing as Row_Inserting: the body keeps using $rs, which
                                ' now refers to $rsnew by reference.
                                tStr = tStr.Replace("Function Row_Inserted(&$rs) {",
                                        "Function Row_Inserted($rsold, &$rsnew) {" & System.Environment.NewLine &
                                        "$rs =& $rsnew;" & System.Environment.NewLine)
                            End If

                            ' Row_Updating already has both parameters. Only the by-reference
                            ' marker on $rsold is dropped, so $rsnew stays the one passed by
                            ' reference.
                            If tStr?.IndexOf("Function Row_Updating(&$rsold, &$rsnew) {") >= 0 And scriptname?.ToLower() = "row_updating" Then
                                tStr = tStr.Replace("Function Row_Updating(&$rsold, &$rsnew) {",
                                        "Function Row_Updating($rsold, &$rsnew) {")
                            End If

                            ' Same edit as Row_Updating: $rsold loses its "&" and $rsnew keeps it.
                            If tStr?.IndexOf("Function Row_Updated(&$rsold, &$rsnew) {") >= 0 And scriptname?.ToLower() = "row_updated" Then
                                tStr = tStr.Replace("Function Row_Updated(&$rsold, &$rsnew) {",
                                        "Function Row_Updated($rsold, &$rsnew) {")
                            End If

                            ' Same edit for the update-conflict event: $rsold becomes by value.
                            If tStr?.IndexOf("Function Row_UpdateConflict(&$rsold, &$rsnew) {") >= 0 And scriptname?.ToLower() = "row_updateconflict" Then
                                tStr = tStr.Replace("Function Row_UpdateConflict(&$rsold, &$rsnew) {",
                                        "Function Row_UpdateConflict($rsold, &$rsnew) {")
                            End If
                        End If

                        ' Add rs param for Classic ASP row inserted/inserting events
                        If m_TargetProduct = "ASP" Then
                            If tStr?.IndexOf("Function Row_Inserting(rs)", StringComparison.CurrentCultureIgnoreCase) >= 0 And scriptname?.ToLower() = "row_inserting" Then
                                ' VBScript has no reference alias, so the header gains rsold and
                                ' rsnew, and two lines follow it: "Dim rs" and "Set rs = rsnew".
                                ' The existing body's uses of rs then point at the new record.
                                ' Example: "Function Row_Inserting(rs)" becomes "Function
                                ' Row_Inserting(rsold, rsnew)", "Dim rs", "Set rs = rsnew".
                                tStr = tStr.Replace("Function Row_Inserting(rs)",
                                        "Function Row_Inserting(rsold, rsnew)" & System.Environment.NewLine &
                                        "Dim rs" & System.Environment.NewLine &
                                        "Set rs = rsnew" & System.Environment.NewLine)
                            End If

                            If tStr?.IndexOf("Sub Row_Inserted(rs)", StringComparison.CurrentCultureIgnoreCase) >= 0 And scriptname?.ToLower() = "row_inserted" Then
                                ' Same rewrite for the Sub form of Row_Inserted: the body's rs is
                                ' set to rsnew.
                                tStr = tStr.Replace("Sub Row_Inserted(rs)",
                                        "Sub Row_Inserted(rsold, rsnew)" & System.Environment.NewLine &
                                        "Dim rs" & System.Environment.NewLine &
                                        "Set rs = rsnew" & System.Environment.NewLine)
                            End If
                        End If

                        ' Add rs param for ASPX row inserting/inserted events
                        If m_TargetProduct = "ASPX" Then
                            ' Under Option Compare Text this "=" ignores case, so "vb" also counts
                            ' as VB. Any other value, including an empty ScriptLanguage, takes the
                            ' C# branch.
                            If LangStr = "VB" Then
                                If tStr?.IndexOf("Function Row_Inserting(ByRef rs As OrderedDictionary) As Boolean", StringComparison.CurrentCultureIgnoreCase) >= 0 And scriptname?.ToLower() = "row_inserting" Then
                                    ' The VB header gains rsold by value and rsnew ByRef. A "Dim
                                    ' rs As OrderedDictionary = rsnew" line keeps the old body's
                                    ' rs references working.
                                    tStr = tStr.Replace("Function Row_Inserting(ByRef rs As OrderedDictionary) As Boolean",
                                            "Function Row_Inserting(rsold As OrderedDictionary, ByRef rsnew As OrderedDictionary) As Boolean" & System.Environment.NewLine &
                                            "Dim rs As OrderedDictionary = rsnew" & System.Environment.NewLine)
                                End If

                                If tStr?.IndexOf("Sub Row_Inserted(rs As OrderedDictionary)", StringComparison.CurrentCultureIgnoreCase) >= 0 And scriptname?.ToLower() = "row_inserted" Then
                                    ' Row_Inserted gets both parameters by value, plus the same rs
                                    ' alias line.
                                    tStr = tStr.Replace("Sub Row_Inserted(rs As OrderedDictionary)",
                                            "Sub Row_Inserted(rsold As OrderedDictionary, rsnew As OrderedDictionary)" & System.Environment.NewLine &
                                            "Dim rs As OrderedDictionary = rsnew" & System.Environment.NewLine)
                                End If
                            Else
                                ' The C# match starts at the method name, so whatever access
                                ' modifier and return type precede it are kept as written.
                                If tStr?.IndexOf("Row_Inserting(ref OrderedDictionary rs) {", StringComparison.CurrentCultureIgnoreCase) >= 0 And scriptname?.ToLower() = "row_inserting" Then
                                    ' The inserted "OrderedDictionary rs = rsnew;" line lets the
                                    ' body keep using rs after the parameter list changes.
                                    tStr = tStr.Replace("Row_Inserting(ref OrderedDictionary rs) {",
                                            "Row_Inserting(OrderedDictionary rsold, ref OrderedDictionary rsnew) {" & System.Environment.NewLine &
                                            "OrderedDictionary rs = rsnew;" & System.Environment.NewLine)
                                End If

                                If tStr?.IndexOf("Row_Inserted(OrderedDictionary rs) {", StringComparison.CurrentCultureIgnoreCase) >= 0 And scriptname?.ToLower() = "row_inserted" Then
                                    ' Same C# aliasing for Row_Inserted, where both dictionaries
                                    ' are passed by value.
                                    tStr = tStr.Replace("Row_Inserted(OrderedDictionary rs) {",
                                            "Row_Inserted(OrderedDictionary rsold, OrderedDictionary rsnew) {" & System.Environment.NewLine &
                                            "OrderedDictionary rs = rsnew;" & System.Environment.NewLine)
                                End If
                            End If
                        End If
                    End If

                    ' Replace $rs->fields('FieldName') with $rs['FieldName'] (PHP)
                    If m_TargetProduct = "PHP" Then
                        ' This applies to three named server events whatever their ScriptCodeType,
                        ' unlike the table-only block above.
                        If scripttype?.ToLower() = "server" And (scriptname?.ToLower() = "user_validated" Or scriptname?.ToLower() = "user_passwordexpired" Or scriptname?.ToLower() = "row_selected") Then
                            ' The capture "([^\)]+)" takes the text between the parentheses, and
                            ' "$1" puts it back between brackets. Example: "$rs->fields('Email')"
                            ' becomes "$rs['Email']".
                            tStr = Regex.Replace(tStr, "\$rs->fields\(([^\)]+)\)", "$rs[$1]")
                        End If

                        ' Add $type param for PHP message_showing event (global)
                        If scripttype?.ToLower() = "server" And scriptname?.ToLower() = "message_showing" Then
                            ' Nothing changes unless this exact header is present. That includes
                            ' the closing brace appended below.
                            If tStr?.IndexOf("Function Message_Showing(&$msg) {") >= 0 Then
                                ' The new header opens an If on an empty $type, and one "}" plus a
                                ' newline is appended to the whole text. The script's original
                                ' closing brace now closes the If, and the appended one closes the
                                ' function. Example: header, body, "}" becomes "Function
                                ' Message_Showing(&$msg, $type) {", "If ($type == "") {", body,
                                ' "}", "}".
                                tStr = tStr.Replace("Function Message_Showing(&$msg) {",
                                        "Function Message_Showing(&$msg, $type) {" & System.Environment.NewLine &
                                        "If ($type == """") {" & System.Environment.NewLine
                                ) & "}" & System.Environment.NewLine
                            End If
                        End If

                        ' Passing $pwd as reference in PHP user_loggingin event (global)
                        If scripttype?.ToLower() = "server" And scriptname?.ToLower() = "user_loggingin" Then
                            If tStr?.IndexOf("Function User_LoggingIn($usr, $pwd) {") >= 0 Then
                                ' Only the exact header with this spacing is matched. $pwd becomes
                                ' by reference and the body is untouched.
                                tStr = tStr.Replace("Function User_LoggingIn($usr, $pwd) {",
                                        "Function User_LoggingIn($usr, &$pwd) {"
                                )
                            End If
                        End If
                    End If

                    ' Add $type param for Classic ASP message_showing event (global)
                    If m_TargetProduct = "ASP" Then
                        If scripttype?.ToLower() = "server" And scriptname?.ToLower() = "message_showing" Then
                            ' Both the header and an End Sub must be present, because the If
                            ' opened after the header is closed by rewriting End Sub.
                            If tStr?.IndexOf("Sub Message_Showing(msg)") >= 0 And tStr?.IndexOf("End Sub") >= 0 Then
                                ' The header gains a typ parameter, and an "If typ = "" Then" line
                                ' follows it, so the old body runs only for an empty typ.
                                tStr = tStr.Replace("Sub Message_Showing(msg)",
                                        "Sub Message_Showing(msg, typ)" & System.Environment.NewLine &
                                        "If typ = """" Then" & System.Environment.NewLine
                                )
                                ' String.Replace rewrites every End Sub in the text, and each one
                                ' gets an End If before it. With a single Sub the result is:
                                ' header, "If typ = "" Then", old body, "End If", "End Sub".
                                tStr = tStr.Replace("End Sub",
                                        "End If" & System.Environment.NewLine &
                                        "End Sub"
                                )
                            End If
                        End If
                    End If

                    ' Add $type param for ASPX message_showing event (global)
                    If m_TargetProduct = "ASPX" Then
                        If LangStr = "VB" Then
                            If scripttype?.ToLower() = "server" And scriptname?.ToLower() = "message_showing" Then
                                ' As in the ASP branch, both header and End Sub must exist because
                                ' the injected If is closed by the End Sub rewrite.
                                If tStr?.IndexOf("Sub Message_Showing(ByRef msg As String)") >= 0 And tStr?.IndexOf("End Sub") >= 0 Then
                                    ' A by-value type string parameter is added, and the old body
                                    ' is wrapped in "If type = "" Then".
                                    tStr = tStr.Replace("Sub Message_Showing(ByRef msg As String)",
                                            "Sub Message_Showing(ByRef msg As String, type As String)" & System.Environment.NewLine &
                                            "If type = """" Then" & System.Environment.NewLine
                                    )
                                    ' Every End Sub in the script receives an End If line before
                                    ' it.
                                    tStr = tStr.Replace("End Sub",
                                            "End If" & System.Environment.NewLine &
                                            "End Sub"
                                    )
                                End If
                            End If
                        Else
                            If scripttype?.ToLower() = "server" And scriptname?.ToLower() = "message_showing" Then
                                ' The C# branch uses the same scheme as PHP. An If on an empty
                                ' type opens after the header, and a "}" appended to the end of
                                ' the text closes the function.
                                If tStr?.IndexOf("Message_Showing(ref String msg) {") >= 0 Then
                                    tStr = tStr.Replace("Message_Showing(ref String msg) {",
                                            "Message_Showing(ref String msg, String type) {" & System.Environment.NewLine &
                                            "If (type == """") {" & System.Environment.NewLine
                                    ) & "}" & System.Environment.NewLine
                                End If
                            End If
                        End If
                    End If

                    ' Each CustomScript visited in this pass is written back, whether or not any
                    ' edit applied.
                    If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr
                End If
            Next
        End If

        ' Convert events as per version 5 (PHR/ASR filters_load / cell_rendered event / chart_rendering/chart_rendered event)
        Dim tL1Key As String
        ' cbStr and caStr collect the bodies of per-table Chart_Rendering and Chart_Rendered
        ' scripts across the whole loop. After the loop, each non-empty one is wrapped into a
        ' single global event node.
        Dim cbStr As String = ""
        Dim caStr As String = ""
        ' This pass has no product-type gate. Each product is handled by its own block inside the
        ' loop.
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 5 And m_TargetIntVer >= 5 Then
            ' The children are snapshotted into a List because the PHR, ASR and ASRX blocks remove
            ' the current CustomScript from ProjNode during the loop. Walking the live ChildNodes
            ' instead would lose its position after a removal.
            For Each tNode As XmlNode In ProjNode.ChildNodes.Cast(Of XmlNode)().ToList()
                If tNode.Name.ToLower() = "customscript" Then
                    Dim scripttype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptType")
                    Dim scriptcodetype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCodeType")
                    Dim scriptname As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptName")
                    LangStr = DirectCast(tNode, XmlElement).GetAttribute("ScriptLanguage")
                    tStr = If(tNode.ChildNodes(0)?.InnerText, "")

                    ' m_TargetProduct is compared with "=", which under Option Compare Text
                    ' ignores case. The String.Replace edits inside are case-sensitive.
                    If m_TargetProduct = "PHP" Then
                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" Then
                            ' Table server scripts run as methods of the table object. Example:
                            ' "CurrentTable()->Visible = FALSE;" becomes "$this->Visible =
                            ' FALSE;".
                            tStr = tStr.Replace("CurrentTable()", "$this")
                        End If
                        ' PHP scripts are written back inside the PHP block. The other products
                        ' write back in their own blocks.
                        If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr
                    End If

                    If m_TargetProduct = "ASPX" Then

                        ' Ref parameter
                        If LangStr = "VB" Then
                            ' This applies to every ASPX script, of any type or name, before the
                            ' event-specific edits below.
                            tStr = tStr.Replace("Args As Hashtable", "Args As Object")
                        Else
                            tStr = tStr.Replace("Hashtable Args", "dynamic Args")
                        End If

                        ' Add User_RecoverPassword return type
                        If scripttype?.ToLower() = "server" And scriptname?.ToLower() = "user_recoverpassword" Then
                            ' VB: the header is renamed, and every End Sub in the text is replaced
                            ' by a Return True line followed by End Function.
                            If LangStr = "VB" Then
                                tStr = tStr.Replace("Public Sub User_RecoverPassword", "Public Boolean Function User_RecoverPassword")
                                tStr = tStr.Replace("End Sub", "Return True" & System.Environment.NewLine & "End Function")
                            Else
                                tStr = tStr.Replace("Public void User_RecoverPassword", "Public bool User_RecoverPassword")
                                ' C#: the last "}" and anything after it are dropped, then a
                                ' return line and a fresh "}" are appended. When the text has no
                                ' "}", only the header rename takes effect.
                                If tStr.LastIndexOf("}") >= 0 Then
                                    tStr = tStr.Substring(0, tStr.LastIndexOf("}"))
                                    tStr = tStr & System.Environment.NewLine & "Return True;" & System.Environment.NewLine & "}"
                                End If
                            End If
                        End If

                        ' Remove shared
                        If scripttype?.ToLower() = "server" And scriptname?.ToLower() = "page_unloaded" Then
                            ' VB drops Shared and the other branch drops Static from the exact
                            ' Page_Unloaded header, so the handler becomes an instance method.
                            If LangStr = "VB" Then
                                tStr = tStr.Replace("Public Shared Sub Page_Unloaded", "Public Sub Page_Unloaded")
                            Else
                                tStr = tStr.Replace("Public Static void Page_Unloaded", "Public void Page_Unloaded")
                            End If
                        End If
                        ' These apply to every ASPX script. "ParentPage." is removed anywhere,
                        ' while "Page." is removed only after "(" or a space. So "x = Page.Foo"
                        ' becomes "x = Foo" and "F(Page.Foo)" becomes "F(Foo)". A "Page." at the
                        ' start of a line or after a tab is kept.
                        tStr = tStr.Replace("ParentPage.", "")
                        tStr = tStr.Replace("(Page.", "(")
                        tStr = tStr.Replace(" Page.", " ")
                        ' The temporary reader call becomes OpenDataReader. The matching close
                        ' call's text is deleted outright, leaving whatever followed it on its
                        ' line.
                        tStr = tStr.Replace("Conn.GetTempDataReader(", "Conn.OpenDataReader(")
                        tStr = tStr.Replace("Conn.CloseTempDataReader()", "")

                        ' Order matters here. The Session-prefixed names must go first; otherwise
                        ' the shorter pattern would turn SessionBasicSearchKeyword into
                        ' SessionBasicSearch.Keyword, and the longer rename would never match.
                        tStr = tStr.Replace("SessionBasicSearchKeyword", "BasicSearch.Keyword")
                        tStr = tStr.Replace("BasicSearchKeyword", "BasicSearch.Keyword")
                        tStr = tStr.Replace("SessionBasicSearchType", "BasicSearch.Type")
                        tStr = tStr.Replace("BasicSearchType", "BasicSearch.Type")

                        If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr
                    End If

                    If m_TargetProduct = "PHR" Then
                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" Then
                            ' The specific RegisterCustomFilter rename must run before the general
                            ' prefix swap. Otherwise the swap would turn it into
                            ' ewr_RegisterCustomFilter first, and this line would never match.
                            tStr = tStr.Replace("ewrpt_RegisterCustomFilter", "ewr_RegisterFilter")
                            tStr = tStr.Replace("ewrpt_", "ewr_")
                        End If
                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" And scriptname?.ToLower() = "filters_load" Then
                            ' The node's ScriptName attribute is renamed. The local scriptname
                            ' still holds "Filters_Load" for the rest of this iteration, so later
                            ' tests in this pass see the old name.
                            DirectCast(tNode, XmlElement).SetAttribute("ScriptName", "Page_FilterLoad")
                            tStr = tStr.Replace("Function Filters_Load() {", "Function Page_FilterLoad() {")
                        End If

                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" And scriptname?.ToLower() = "cell_rendered" Then
                            ' The exact old header gains a trailing by-reference &$LinkAttrs
                            ' parameter. A header written any other way stays as it is.
                            tStr = tStr.Replace("Function Cell_Rendered(&$Field, $CurrentValue, &$ViewValue, &$ViewAttrs, &$CellAttrs, &$HrefValue) {",
                            "Function Cell_Rendered(&$Field, $CurrentValue, &$ViewValue, &$ViewAttrs, &$CellAttrs, &$HrefValue, &$LinkAttrs) {")
                        End If

                        ' The converted text is stored before the chart extraction below. A table
                        ' script that is not a chart event keeps its full rewritten text.
                        If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr

                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" Then
                            ' ScriptL1Key supplies the value compared with TblVar in the merged
                            ' global event. A missing key makes that comparison against "".
                            tL1Key = DirectCast(tNode, XmlElement).GetAttribute("ScriptL1Key")
                            ' The body is everything between the first "{" and the last "}".
                            ' Example: "Function Chart_Rendering(&$chart) {", "$chart->ID = 1;",
                            ' "}" leaves the middle line with its surrounding newlines, and the
                            ' rename below turns it into "$this->ID = 1;".
                            Dim nbs As Integer = tStr.IndexOf("{"c)
                            Dim nbe As Integer = tStr.LastIndexOf("}"c)
                            ' When either brace is missing or they are out of order, nothing is
                            ' merged. The node stays in the project with the text written above.
                            If nbs >= 0 And nbe >= 0 And nbe > nbs Then
                                tStr = tStr.Substring(nbs + 1, nbe - nbs - 1)
                                ' The generated Chart_Rendering takes no chart parameter, so
                                ' references to $chart become $this. Both member access and a
                                ' "$chart)" argument are rewritten.
                                tStr = tStr.Replace("$chart->", "$this->")
                                tStr = tStr.Replace("$chart)", "$this)")
                                If scriptname?.ToLower() = "chart_rendering" Then
                                    ' Each table contributes one If block keyed on its TblVar. For
                                    ' key "orders", cbStr gains a newline, "If ($this->TblVar ==
                                    ' "orders") {", the body, "}", and a newline. The per-table
                                    ' node is then removed, and the global event takes its place.
                                    cbStr = cbStr & System.Environment.NewLine & "If ($this->TblVar == """ & tL1Key & """) {" & System.Environment.NewLine & tStr & System.Environment.NewLine & "}" & System.Environment.NewLine
                                    ProjNode.RemoveChild(tNode)
                                ElseIf scriptname?.ToLower() = "chart_rendered" Then
                                    ' Same accumulation into caStr for Chart_Rendered. A
                                    ' chart-named script that is not a table script never reaches
                                    ' this point and is kept.
                                    caStr = caStr & System.Environment.NewLine & "If ($this->TblVar == """ & tL1Key & """) {" & System.Environment.NewLine & tStr & System.Environment.NewLine & "}" & System.Environment.NewLine
                                    ProjNode.RemoveChild(tNode)
                                End If
                            End If

                        End If
                    End If

                    If m_TargetProduct = "ASR" Then
                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" Then
                            ' As for PHR, the specific filter rename must precede the general
                            ' ewrpt_ to ewr_ swap.
                            tStr = tStr.Replace("ewrpt_RegisterCustomFilter", "ewr_RegisterFilter")
                            tStr = tStr.Replace("ewrpt_", "ewr_")
                        End If
                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" And scriptname?.ToLower() = "filters_load" Then
                            DirectCast(tNode, XmlElement).SetAttribute("ScriptName", "Page_FilterLoad")
                            ' The ScriptName attribute and the Sub header are renamed together.
                            ' The local scriptname keeps the old name for the rest of the
                            ' iteration.
                            tStr = tStr.Replace("Sub Filters_Load()", "Sub Page_FilterLoad()")
                        End If

                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" And scriptname?.ToLower() = "cell_rendered" Then
                            ' LinkAttrs is appended to the exact old parameter list.
                            tStr = tStr.Replace("Sub Cell_Rendered(Field, CurrentValue, ViewValue, ViewAttrs, CellAttrs, HrefValue)",
                            "Sub Cell_Rendered(Field, CurrentValue, ViewValue, ViewAttrs, CellAttrs, HrefValue, LinkAttrs)")
                        End If

                        ' The rewritten text is saved before the chart bodies are cut out, so
                        ' non-chart table scripts keep it.
                        If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr

                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" Then
                            tL1Key = DirectCast(tNode, XmlElement).GetAttribute("ScriptL1Key")
                            ' The ASR body starts after the first ")", which closes the Sub's
                            ' parameter list, and ends before the last "End Sub". Example: "Sub
                            ' Chart_Rendering()", "x = 1", "End Sub" leaves "x = 1" with its
                            ' surrounding newlines.
                            Dim nbs As Integer = tStr.IndexOf(")"c)
                            Dim nbe As Integer = tStr.LastIndexOf("End Sub")
                            If nbs >= 0 And nbe >= 0 And nbe > nbs Then
                                tStr = tStr.Substring(nbs + 1, nbe - nbs - 1)

                                If scriptname?.ToLower() = "chart_rendering" Then
                                    ' The block is wrapped as "If TblVar = "key" Then" … "End If".
                                    ' The body is pasted unchanged, with no variable renaming,
                                    ' unlike the PHR branch.
                                    cbStr = cbStr & System.Environment.NewLine & "If TblVar = """ & tL1Key & """ Then" & System.Environment.NewLine & tStr & System.Environment.NewLine & "End If" & System.Environment.NewLine
                                    ProjNode.RemoveChild(tNode)
                                ElseIf scriptname?.ToLower() = "chart_rendered" Then
                                    caStr = caStr & System.Environment.NewLine & "If TblVar = """ & tL1Key & """ Then" & System.Environment.NewLine & tStr & System.Environment.NewLine & "End If" & System.Environment.NewLine
                                    ProjNode.RemoveChild(tNode)
                                End If
                            End If

                        End If
                    End If

                    If m_TargetProduct = "ASRX" Then
                        If LangStr = "VB" Then
                            If scripttype?.ToLower() = "server" And scriptname?.ToLower() = "email_sending" Then
                                ' Only Email_Sending's Args parameter is retyped: to Object in VB
                                ' and to dynamic in C#. The C# pattern includes "ref", which is
                                ' dropped with the type.
                                tStr = tStr.Replace("Args As Hashtable", "Args As Object")
                            End If
                        Else
                            If scripttype?.ToLower() = "server" And scriptname?.ToLower() = "email_sending" Then
                                tStr = tStr.Replace("ref Hashtable Args", "dynamic Args")
                            End If
                        End If

                        ' The text is saved before the chart extraction, so scripts that are not
                        ' merged keep the Args edit.
                        If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr

                        If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" Then
                            tL1Key = DirectCast(tNode, XmlElement).GetAttribute("ScriptL1Key")
                            ChartLangStr = LangStr

                            ' VB bodies are cut like ASR, from the first ")" to the last "End
                            ' Sub". C# bodies are cut like PHR, between the first "{" and the last
                            ' "}". No chart variable is renamed, because the generated ASRX
                            ' signatures keep a chart parameter.
                            If LangStr = "VB" Then
                                Dim nbs As Integer = tStr.IndexOf(")"c)
                                Dim nbe As Integer = tStr.LastIndexOf("End Sub")
                                If nbs >= 0 And nbe >= 0 And nbe > nbs Then
                                    tStr = tStr.Substring(nbs + 1, nbe - nbs - 1)

                                    If scriptname?.ToLower() = "chart_rendering" Then
                                        ' The VB-form If block is keyed on TblVar and appended to
                                        ' cbStr, and the per-table node is then removed.
                                        cbStr = cbStr & System.Environment.NewLine & "If TblVar = """ & tL1Key & """ Then" & System.Environment.NewLine & tStr & System.Environment.NewLine & "End If" & System.Environment.NewLine
                                        ProjNode.RemoveChild(tNode)
                                    ElseIf scriptname?.ToLower() = "chart_rendered" Then
                                        caStr = caStr & System.Environment.NewLine & "If TblVar = """ & tL1Key & """ Then" & System.Environment.NewLine & tStr & System.Environment.NewLine & "End If" & System.Environment.NewLine
                                        ProjNode.RemoveChild(tNode)
                                    End If
                                End If
                            Else
                                Dim nbs As Integer = tStr.IndexOf("{"c)
                                Dim nbe As Integer = tStr.LastIndexOf("}"c)
                                If nbs >= 0 And nbe >= 0 And nbe > nbs Then
                                    tStr = tStr.Substring(nbs + 1, nbe - nbs - 1)

                                    If scriptname?.ToLower() = "chart_rendering" Then
                                        ' The C#-form If block uses "==" and braces. Otherwise it
                                        ' accumulates exactly as in the VB branch.
                                        cbStr = cbStr & System.Environment.NewLine & "If (TblVar == """ & tL1Key & """) {" & System.Environment.NewLine & tStr & System.Environment.NewLine & "}" & System.Environment.NewLine
                                        ProjNode.RemoveChild(tNode)
                                    ElseIf scriptname?.ToLower() = "chart_rendered" Then
                                        caStr = caStr & System.Environment.NewLine & "If (TblVar == """ & tL1Key & """) {" & System.Environment.NewLine & tStr & System.Environment.NewLine & "}" & System.Environment.NewLine
                                        ProjNode.RemoveChild(tNode)
                                    End If
                                End If
                            End If

                        End If
                    End If

                End If
            Next

            If m_TargetProduct = "PHR" Then
                ' Runs once after the loop, so all tables' blocks end up in one function, in the
                ' order their scripts appeared. Example: with one collected block, the text
                ' becomes "// Chart Rendering Event", "Function Chart_Rendering() {", the If
                ' blocks, "}".
                If Not String.IsNullOrEmpty(cbStr) Then
                    cbStr = "// Chart Rendering Event" & System.Environment.NewLine &
                            "Function Chart_Rendering() {" & System.Environment.NewLine &
                            cbStr & System.Environment.NewLine &
                            "}"
                    Dim newnode As XmlElement
                    ' The element comes from currentXmlDoc. AppendChild raises an exception for a
                    ' node created by a different XmlDocument, so currentXmlDoc has to be the
                    ' owner of ProjNode.
                    newnode = currentXmlDoc.CreateElement("CustomScript")
                    SaveAttribute(newnode, "ScriptType", "Server")
                    SaveAttribute(newnode, "ScriptCodeType", "Global")
                    SaveAttribute(newnode, "ScriptName", "Chart_Rendering")
                    ' ScriptCtrlID, ScriptL1Key and ScriptL2Key are all empty because the merged
                    ' script belongs to no single table. Its ScriptCodeType is Global.
                    SaveAttribute(newnode, "ScriptCtrlID", "")
                    SaveAttribute(newnode, "ScriptL1Key", "")
                    SaveAttribute(newnode, "ScriptL2Key", "")
                    SaveCData(newnode, cbStr)
                    ' The node is appended after the loop, so this pass never converts it again.
                    ' The later passes below do iterate over it.
                    ProjNode.AppendChild(newnode)
                End If

                ' This "<>" test is equivalent to the IsNullOrEmpty test above, since caStr starts
                ' as "" and is never set to Nothing.
                If caStr <> "" Then
                    ' The global Chart_Rendered keeps a by-reference &$chartxml parameter. The
                    ' collected If blocks are pasted inside it unchanged.
                    caStr = "// Chart Rendered Event" & System.Environment.NewLine &
                            "Function Chart_Rendered(&$chartxml) {" & System.Environment.NewLine &
                            caStr & System.Environment.NewLine &
                            "}"
                    Dim newnode As XmlElement
                    newnode = currentXmlDoc.CreateElement("CustomScript")
                    SaveAttribute(newnode, "ScriptType", "Server")
                    SaveAttribute(newnode, "ScriptCodeType", "Global")
                    SaveAttribute(newnode, "ScriptName", "Chart_Rendered")
                    SaveAttribute(newnode, "ScriptCtrlID", "")
                    SaveAttribute(newnode, "ScriptL1Key", "")
                    SaveAttribute(newnode, "ScriptL2Key", "")
                    SaveCData(newnode, caStr)
                    ProjNode.AppendChild(newnode)
                End If

            End If

            If m_TargetProduct = "ASR" Then
                If Not String.IsNullOrEmpty(cbStr) Then
                    ' ASR uses the VBScript Sub form with a comment line above it. The collected
                    ' If … End If blocks form its body.
                    cbStr = "' Chart Rendering event" & System.Environment.NewLine &
                            "Sub Chart_Rendering()" & System.Environment.NewLine &
                            cbStr & System.Environment.NewLine &
                            "End Sub"
                    Dim newnode As XmlElement
                    newnode = currentXmlDoc.CreateElement("CustomScript")
                    SaveAttribute(newnode, "ScriptType", "Server")
                    SaveAttribute(newnode, "ScriptCodeType", "Global")
                    SaveAttribute(newnode, "ScriptName", "Chart_Rendering")
                    SaveAttribute(newnode, "ScriptCtrlID", "")
                    SaveAttribute(newnode, "ScriptL1Key", "")
                    SaveAttribute(newnode, "ScriptL2Key", "")
                    SaveCData(newnode, cbStr)
                    ProjNode.AppendChild(newnode)
                End If

                If Not String.IsNullOrEmpty(caStr) Then
                    ' The ASR Chart_Rendered Sub receives chartxml. The merged table blocks sit
                    ' between its header and End Sub.
                    caStr = "' Chart Rendered event" & System.Environment.NewLine &
                            "Sub Chart_Rendered(chartxml)" & System.Environment.NewLine &
                            caStr & System.Environment.NewLine &
                            "End Sub"
                    Dim newnode As XmlElement
                    newnode = currentXmlDoc.CreateElement("CustomScript")
                    SaveAttribute(newnode, "ScriptType", "Server")
                    SaveAttribute(newnode, "ScriptCodeType", "Global")
                    SaveAttribute(newnode, "ScriptName", "Chart_Rendered")
                    SaveAttribute(newnode, "ScriptCtrlID", "")
                    SaveAttribute(newnode, "ScriptL1Key", "")
                    SaveAttribute(newnode, "ScriptL2Key", "")
                    SaveCData(newnode, caStr)
                    ProjNode.AppendChild(newnode)
                End If
            End If

            If m_TargetProduct = "ASRX" Then
                If Not String.IsNullOrEmpty(cbStr) Then
                    Dim newnode As XmlElement
                    newnode = currentXmlDoc.CreateElement("CustomScript")
                    ' The language of the generated ASRX node follows ChartLangStr, the
                    ' ScriptLanguage of the last table server script visited in the loop, so it
                    ' is the language of the merged scripts. VB is chosen when ChartLangStr
                    ' equals "VB" in any case, and C# otherwise.
                    If ChartLangStr = "VB" Then
                        SaveAttribute(newnode, "ScriptLanguage", "VB")
                        ' The VB signature takes the chart as crChart, so the pasted bodies can
                        ' keep referring to chart.
                        cbStr = "' Chart Rendering event" & System.Environment.NewLine &
                                "Public Sub Chart_Rendering(chart As crChart)" & System.Environment.NewLine &
                                cbStr & System.Environment.NewLine &
                                "End Sub"
                    Else
                        SaveAttribute(newnode, "ScriptLanguage", "C#")
                        ' The C# form has the same chart parameter and wraps the collected blocks
                        ' in braces.
                        cbStr = "// Chart Rendering event" & System.Environment.NewLine &
                                "public void Chart_Rendering(crChart chart) {" & System.Environment.NewLine &
                                cbStr & System.Environment.NewLine &
                                "}"
                    End If
                    SaveAttribute(newnode, "ScriptType", "Server")
                    SaveAttribute(newnode, "ScriptCodeType", "Global")
                    SaveAttribute(newnode, "ScriptName", "Chart_Rendering")
                    SaveAttribute(newnode, "ScriptCtrlID", "")
                    SaveAttribute(newnode, "ScriptL1Key", "")
                    SaveAttribute(newnode, "ScriptL2Key", "")
                    SaveCData(newnode, cbStr)
                    ProjNode.AppendChild(newnode)
                End If

                If caStr <> "" Then
                    Dim newnode As XmlElement
                    newnode = currentXmlDoc.CreateElement("CustomScript")
                    ' The same language rule decides the form of the Chart_Rendered node.
                    If ChartLangStr = "VB" Then
                        SaveAttribute(newnode, "ScriptLanguage", "VB")
                        ' Chart_Rendered adds chartxml ByRef after the chart parameter.
                        caStr = "' Chart Rendered event" & System.Environment.NewLine &
                                "Public Sub Chart_Rendered(chart As crChart, ByRef chartxml As String)" & System.Environment.NewLine &
                                caStr & System.Environment.NewLine &
                                "End Sub"
                    Else
                        SaveAttribute(newnode, "ScriptLanguage", "C#")
                        ' The C# form passes chartxml with ref.
                        caStr = "// Chart Rendered event" & System.Environment.NewLine &
                                "public void Chart_Rendered(crChart chart, ref string chartxml) {" & System.Environment.NewLine &
                                caStr & System.Environment.NewLine &
                                "}"
                    End If
                    SaveAttribute(newnode, "ScriptType", "Server")
                    SaveAttribute(newnode, "ScriptCodeType", "Global")
                    SaveAttribute(newnode, "ScriptName", "Chart_Rendered")
                    SaveAttribute(newnode, "ScriptCtrlID", "")
                    SaveAttribute(newnode, "ScriptL1Key", "")
                    SaveAttribute(newnode, "ScriptL2Key", "")
                    SaveCData(newnode, caStr)
                    ProjNode.AppendChild(newnode)
                End If

            End If

        End If

        ' Update ScriptCtrlID for PHR detail table script (if available and ScriptCtrlID is empty)
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 6 And m_TargetIntVer >= 6 And m_TargetPrdType = TargetProductType.Report Then
            ' Only attributes change in this pass, so ChildNodes is walked directly.
            For Each tNode As XmlNode In ProjNode.ChildNodes
                If tNode.Name.ToLower() = "customscript" Then
                    Dim scripttype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptType")
                    Dim scriptcodetype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCodeType")
                    Dim scriptname As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptName")
                    Dim ctrlid As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCtrlID")
                    Dim l1key As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptL1Key")

                    ' The control ID is filled only when it is empty and a table key exists.
                    ' Scripts that already have an ID, or have no table key, are left as they are.
                    If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "table" And String.IsNullOrEmpty(ctrlid) And Not String.IsNullOrEmpty(l1key) Then
                        ' GetTableAtt receives ProjNode, the table key and the attribute name
                        ' TblReportType. Whatever string it returns is stored as ScriptCtrlID.
                        DirectCast(tNode, XmlElement).SetAttribute("ScriptCtrlID", GetTableAtt(ProjNode, l1key, "TblReportType"))
                    End If
                End If
            Next
        End If

        ' Add Classic ASP User validated event(global) smart result
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 8 And m_TargetIntVer >= 8 And m_TargetProduct = "ASP" Then
            For Each tNode As XmlNode In ProjNode.ChildNodes
                If tNode.Name.ToLower() = "customscript" Then
                    Dim scripttype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptType")
                    Dim scriptcodetype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCodeType")
                    Dim scriptname As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptName")
                    Dim ctrlid As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCtrlID")
                    Dim l1key As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptL1Key")
                    tStr = If(tNode.ChildNodes(0)?.InnerText, "")

                    ' Only the global User_Validated script is changed in this pass. Every other
                    ' CustomScript is rewritten with its own text.
                    If scripttype?.ToLower() = "server" And scriptcodetype?.ToLower() = "global" And scriptname?.ToLower() = "user_validated" Then
                        ' The Sub becomes a Function, and every End Sub gets an assignment of True
                        ' before it. Example: "Sub User_Validated(rs)", body, "End Sub" becomes
                        ' "Function User_Validated(rs)", body, "User_Validated = True", "End
                        ' Function".
                        tStr = tStr.Replace("Sub User_Validated(rs)", "Function User_Validated(rs)")
                        tStr = tStr.Replace("End Sub", "User_Validated = True" & System.Environment.NewLine & "End Function")
                    End If

                    If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr
                End If
            Next
        End If

        ' Convert events functions as per version 10
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 10 And m_TargetIntVer >= 10 And (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX") Then
            For Each tNode As XmlNode In ProjNode.ChildNodes
                If tNode.Name.ToLower() = "customscript" Then
                    Dim scripttype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptType")
                    Dim scriptcodetype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCodeType")
                    Dim scriptname As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptName")
                    Dim ctrlid As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCtrlID")
                    Dim l1key As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptL1Key")
                    tStr = If(tNode.ChildNodes(0)?.InnerText, "")

                    ' Under Option Compare Text these ScriptType tests ignore case. The matching
                    ' ConvertAspNet helper takes the script and the target product and returns new
                    ' text. It runs before the per-event renames below, so they see its output.
                    If scripttype = "Server" Then
                        tStr = ConvertAspNetServerFn(tStr, m_TargetProduct)
                    ElseIf scripttype = "Client" Then
                        tStr = ConvertAspNetClientFn(tStr, m_TargetProduct)
                    ElseIf scripttype = "Template" Then
                        tStr = ConvertAspNetTemplateFn(tStr, m_TargetProduct)
                    End If

                    If m_TargetProduct = "ASPX" Then
                        ' Each event follows the same two steps. The header's parameter is
                        ' renamed, then every whole-word use is renamed by a case-sensitive regex.
                        ' So "Connstr" becomes "connstr", while "ConnstrX" and "connStr" stay.
                        If scriptname = "Database_Connecting" Then
                            tStr = tStr.Replace("Database_Connecting(ref string Connstr)", "Database_Connecting(ref string connstr)")

                            tStr = Regex.Replace(tStr, "\bConnstr\b", "connstr")
                        ElseIf scriptname = "Database_Connected" Then
                            ' Cnn becomes conn in the header, then wherever it appears as a whole
                            ' word.
                            tStr = tStr.Replace("Database_Connected(DbConnection Cnn)", "Database_Connected(DbConnection conn)")

                            tStr = Regex.Replace(tStr, "\bCnn\b", "conn")
                        ElseIf scriptname = "ContentType_Mapping" Then
                            ' Mappings becomes mappings in the header and in the body.
                            tStr = tStr.Replace("ContentType_Mapping(IDictionary<string, string> Mappings)", "ContentType_Mapping(IDictionary<string, string> mappings)")

                            tStr = Regex.Replace(tStr, "\bMappings\b", "mappings")
                        ElseIf scriptname = "User_Validated" Then
                            ' The return type switches from void to bool, so the body now needs a
                            ' return value, which the next line supplies.
                            tStr = tStr.Replace("void User_Validated(DbDataReader rs)", "bool User_Validated(DbDataReader rs)")

                            ' "}\s*$" matches only the final "}" followed by nothing but
                            ' whitespace. It is replaced, trailing whitespace included, by a
                            ' tab-indented "return true;" and a new "}". Example: "...\r\n}\r\n"
                            ' ends as "...\r\n\treturn true;\r\n}". If the text does not end in
                            ' "}", nothing is added.
                            tStr = Regex.Replace(tStr, "}\s*$", vbCrLf & vbTab & "return true;" & vbCrLf & "}")
                        ElseIf scriptname = "MenuItem_Adding" Then
                            ' The by-ref cMenuItem parameter becomes a by-value MenuItem named
                            ' item.
                            tStr = tStr.Replace("MenuItem_Adding(ref cMenuItem Item)", "MenuItem_Adding(MenuItem item)")

                            ' Whole-word matching leaves "MenuItem" and "Item_x" alone, because
                            ' there is no word boundary inside them.
                            tStr = Regex.Replace(tStr, "\bItem\b", "item")
                        ElseIf scriptname = "Menu_Rendering" Then
                            tStr = tStr.Replace("Menu_Rendering(cMenuBase Menu)", "Menu_Rendering(MenuBase menu)")

                            ' Only a standalone "Menu" becomes "menu". "MenuBase" and
                            ' "Menu_Rendering" are untouched, since no word boundary falls after
                            ' "Menu" in them.
                            tStr = Regex.Replace(tStr, "\bMenu\b", "menu")
                        ElseIf scriptname = "AuditTrail_Inserting" Then
                            tStr = tStr.Replace("AuditTrail_Inserting(OrderedDictionary rsnew)", "AuditTrail_Inserting(Dictionary<string, object> rsnew)")

                            ' The regex is whole-word and not tied to any variable, so every
                            ' Contains identifier in the script is renamed to ContainsKey.
                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Routes_Add" Then
                            ' Routes_Add is wrapped in a block comment, which disables the whole
                            ' body. When the target is 13 or higher, the version 13 step below
                            ' then wraps this commented text in a Route_Action method and renames
                            ' the script.
                            tStr = "/*" & vbCrLf & tStr & vbCrLf & "*/"
                        ElseIf scriptname = "Email_Sending" Then
                            ' Step one lowercases the parameter without touching the type.
                            ' "Email(?!\s+email)" skips an Email that is followed by whitespace
                            ' and "email". Example: "Email_Sending(ref cEmail Email, ...)" becomes
                            ' "ref cEmail email", since neither "cEmail" nor "Email_Sending" has a
                            ' boundary around "Email". The next line then gives "Email email".
                            tStr = Regex.Replace(tStr, "\bEmail(?!\s+email)\b", "email")

                            ' The by-ref legacy class type becomes the plain Email type. The
                            ' earlier lookahead left any type written as "Email" in front of
                            ' "email" as is.
                            tStr = Regex.Replace(tStr, "\bref\s+cEmail\b", "Email")
                            ' Whole-word Args becomes args in the header and the body.
                            tStr = Regex.Replace(tStr, "\bArgs\b", "args")
                        ElseIf scriptname = "Form_CustomValidate" Then
                            ' customError is renamed in the header and then in every whole-word
                            ' use.
                            tStr = tStr.Replace("Form_CustomValidate(ref string CustomError)", "Form_CustomValidate(ref string customError)")

                            tStr = Regex.Replace(tStr, "\bCustomError\b", "customError")
                        ElseIf scriptname = "Lookup_Selecting" Then
                            ' Only the field parameter type changes; the names stay.
                            tStr = tStr.Replace("Lookup_Selecting(cField fld, ref string filter)", "Lookup_Selecting(DbField fld, ref string filter)")
                        ElseIf scriptname = "Row_Selected" Then
                            ' The od parameter becomes a by-value Dictionary named row. Its uses
                            ' are renamed, and Contains becomes ContainsKey.
                            tStr = tStr.Replace("Row_Selected(ref OrderedDictionary od)", "Row_Selected(Dictionary<string, object> row)")

                            tStr = Regex.Replace(tStr, "\bod\b", "row")
                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Row_Inserting" Then
                            ' Besides the type change, the ref on rsnew is dropped.
                            tStr = tStr.Replace("Row_Inserting(OrderedDictionary rsold, ref OrderedDictionary rsnew)", "Row_Inserting(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Row_Inserted" Then
                            tStr = tStr.Replace("Row_Inserted(OrderedDictionary rsold, OrderedDictionary rsnew)", "Row_Inserted(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Row_Updating" Then
                            ' The same type change as Row_Inserting: ref on rsnew is dropped, and
                            ' both records become Dictionary<string, object>.
                            tStr = tStr.Replace("Row_Updating(OrderedDictionary rsold, ref OrderedDictionary rsnew)", "Row_Updating(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Row_Updated" Then
                            tStr = tStr.Replace("Row_Updated(OrderedDictionary rsold, OrderedDictionary rsnew)", "Row_Updated(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Row_UpdateConflict" Then
                            ' The conflict event's signature is converted the same way as
                            ' Row_Updating.
                            tStr = tStr.Replace("Row_UpdateConflict(OrderedDictionary rsold, ref OrderedDictionary rsnew)", "Row_UpdateConflict(Dictionary<string, object> rsold, Dictionary<string, object> rsnew)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Grid_Inserted" Then
                            ' Grid events keep their list parameters, and only the element type
                            ' becomes Dictionary<string, object>.
                            tStr = tStr.Replace("Grid_Inserted(List<OrderedDictionary> rsnew)", "Grid_Inserted(List<Dictionary<string, object>> rsnew)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Grid_Updating" Then
                            tStr = tStr.Replace("Grid_Updating(List<OrderedDictionary> rsold)", "Grid_Updating(List<Dictionary<string, object>> rsold)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Grid_Updated" Then
                            tStr = tStr.Replace("Grid_Updated(List<OrderedDictionary> rsold, List<OrderedDictionary> rsnew)", "Grid_Updated(List<Dictionary<string, object>> rsold, List<Dictionary<string, object>> rsnew)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Row_Deleting" Then
                            tStr = tStr.Replace("Row_Deleting(OrderedDictionary rs)", "Row_Deleting(Dictionary<string, object> rs)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Row_Deleted" Then
                            tStr = tStr.Replace("Row_Deleted(OrderedDictionary rs)", "Row_Deleted(Dictionary<string, object> rs)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "User_Registered" Then
                            ' The header type changes and the parameter is spelled rs. Only
                            ' Contains is rewritten in the body.
                            tStr = tStr.Replace("User_Registered(OrderedDictionary Rs)", "User_Registered(Dictionary<string, object> rs)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "User_Activated" Then
                            tStr = tStr.Replace("User_Activated(OrderedDictionary Rs)", "User_Activated(Dictionary<string, object> rs)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "User_RecoverPassword" Then
                            tStr = tStr.Replace("User_RecoverPassword(OrderedDictionary Rs)", "User_RecoverPassword(Dictionary<string, object> rs)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "User_ChangePassword" Then
                            ' User_ChangePassword also runs "\bRs\b" over the whole text, so body
                            ' references follow the lowercased parameter.
                            tStr = tStr.Replace("User_ChangePassword(OrderedDictionary Rs, string usr, string oldpwd, ref string newpwd)", "User_ChangePassword(Dictionary<string, object> rs, string usr, string oldpwd, ref string newpwd)")

                            tStr = Regex.Replace(tStr, "\bRs\b", "rs")
                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        ElseIf scriptname = "Row_CustomAction" Then
                            ' Row_CustomAction keeps its names, and only the row type changes.
                            tStr = tStr.Replace("Row_CustomAction(string action, OrderedDictionary row)", "Row_CustomAction(string action, Dictionary<string, object> row)")

                            tStr = Regex.Replace(tStr, "\bContains\b", "ContainsKey")
                        End If
                    ElseIf m_TargetProduct = "ASRX" Then
                        If scriptname = "Email_Sending" Then
                            ' Same three-step Email_Sending rename as ASPX, but the legacy type
                            ' matched is crEmail.
                            tStr = Regex.Replace(tStr, "\bEmail(?!\s+email)\b", "email")

                            tStr = Regex.Replace(tStr, "\bref\s+crEmail\b", "Email")
                            tStr = Regex.Replace(tStr, "\bArgs\b", "args")
                        ElseIf scriptname = "Cell_Rendered" Then
                            ' Cell_Rendered's value parameters change from string to object, and
                            ' the three attribute dictionaries become Attributes. The text is
                            ' matched from CurrentValue onward, so the method name and Field
                            ' parameter are not part of the match.
                            tStr = tStr.Replace("object CurrentValue, ref string ViewValue, Dictionary<string, string> ViewAttrs, Dictionary<string, string> CellAttrs, ref string HrefValue, Dictionary<string, string> LinkAttrs)", "object CurrentValue, ref object ViewValue, Attributes ViewAttrs, Attributes CellAttrs, ref object HrefValue, Attributes LinkAttrs)")

                            tStr = Regex.Replace(tStr, "\bItem\b", "item")
                        ElseIf scriptname = "MenuItem_Adding" Then
                            ' Unlike ASPX, the replacement is not anchored to the method name, so
                            ' any "ref cMenuItem Item" text in the script changes.
                            tStr = tStr.Replace("ref cMenuItem Item", "MenuItem item")

                            tStr = Regex.Replace(tStr, "\bItem\b", "item")
                        End If
                    End If

                    ' Every CustomScript visited that has a text node is written back, changed or not.
                    If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr
                End If
            Next
        End If

        ' Convert events functions as per version 11 and 13
        For Each tNode As XmlNode In ProjNode.ChildNodes
            ' This loop has no outer gate and visits every CustomScript on every run. The version
            ' 11 and version 13 checks sit inside, so a project crossing both gets the 11 edits
            ' and then the 13 edits on the same text, before one write-back.
            If tNode.Name.ToLower() = "customscript" Then
                Dim scripttype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptType")
                Dim scriptcodetype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCodeType")
                Dim scriptname As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptName")
                Dim ctrlid As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCtrlID")
                Dim l1key As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptL1Key")
                tStr = If(tNode.ChildNodes(0)?.InnerText, "")

                If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetProduct = "PHP" Or m_TargetProduct = "PHR") Then
                    If scripttype = "Server" Then
                        ' The PHP helpers each receive the text and the target product. Their
                        ' result feeds the per-event renames that follow.
                        tStr = ConvertPhpServerFn(tStr, m_TargetProduct)
                    ElseIf scripttype = "Client" Then
                        tStr = ConvertPhpClientFn(tStr, m_TargetProduct)
                    ElseIf scripttype = "Template" Then
                        tStr = ConvertPhpTemplateFn(tStr, m_TargetProduct)
                    End If

                    If m_TargetProduct = "PHP" Then
                        ' An EditTemplate whose text contains both placeholders and a
                        ' ".colorpicker(" call is replaced entirely by a fixed template. The
                        ' template keeps {{{old_tag}}} and adds a script that initialises the
                        ' picker in hex format on the element with id {{{id}}}. Contains is
                        ' case-sensitive.
                        If scriptname = "EditTemplate" And tStr.Contains("{{{old_tag}}}") And tStr.Contains("{{{id}}}") And tStr.Contains(".colorpicker(") Then
                            ' ":not([id*='$rowindex$'])" leaves out any element whose id contains
                            ' the text $rowindex$.
                            tStr = vbCrLf & "{{{old_tag}}}" & vbCrLf & "<script>" & vbCrLf & "$(""[id='{{{id}}}']:not([id*='$rowindex$'])"").colorpicker({ format: ""hex"" });" & vbCrLf & "</script>" & vbCrLf
                        ElseIf scriptname = "MenuItem_Adding" Then
                            ' By-reference &$Item becomes by-value $item. The regex below
                            ' lowercases the remaining whole-word uses, such as "$Item->Text".
                            tStr = tStr.Replace("MenuItem_Adding(&$Item)", "MenuItem_Adding($item)")

                            tStr = Regex.Replace(tStr, "\bItem\b", "item")
                        ElseIf scriptname = "Menu_Rendering" Then
                            ' Menu_Rendering takes $menu by value. The "\bMenu\b" rename that
                            ' follows also matches "$Menu", since "$" is not a word character.
                            tStr = tStr.Replace("Menu_Rendering(&$Menu)", "Menu_Rendering($menu)")

                            tStr = Regex.Replace(tStr, "\bMenu\b", "menu")
                        ElseIf scriptname = "Menu_Rendered" Then
                            tStr = tStr.Replace("Menu_Rendered(&$Menu)", "Menu_Rendered($menu)")

                            tStr = Regex.Replace(tStr, "\bMenu\b", "menu")
                        ElseIf scriptname = "Email_Sending" Then
                            ' $Email becomes by value and lowercased, while $args keeps its "&".
                            tStr = tStr.Replace("Email_Sending(&$Email, &$Args)", "Email_Sending($email, &$args)")

                            ' Body uses follow the header rename. Example: "$Email->Subject"
                            ' becomes "$email->Subject".
                            tStr = Regex.Replace(tStr, "\bEmail\b", "email")
                            tStr = Regex.Replace(tStr, "\bArgs\b", "args")
                        End If

                        ' These class renames run only on server scripts. Each pattern has \b at
                        ' both ends, so cListAction does not match inside cListActions, and the
                        ' order of these lines does not matter. "\bcExport" is the exception: it
                        ' has no end boundary, so any identifier starting with cExport loses its
                        ' "c", e.g. cExportPdf becomes ExportPdf.
                        If scripttype = "Server" Then
                            tStr = Regex.Replace(tStr, "\bcListActions\b", "ListActions")

                            tStr = Regex.Replace(tStr, "\bcListAction\b", "ListAction")

                            tStr = Regex.Replace(tStr, "\bcListOptions\b", "ListOptions")

                            tStr = Regex.Replace(tStr, "\bcListOption\b", "ListOption")

                            tStr = Regex.Replace(tStr, "\bcSubPages\b", "SubPages")

                            tStr = Regex.Replace(tStr, "\bcSubPage\b", "SubPage")

                            tStr = Regex.Replace(tStr, "\bcLdap\b", "LdapConn")

                            tStr = Regex.Replace(tStr, "\bcAdvancedSecurity\b", "AdvancedSecurity")

                            tStr = Regex.Replace(tStr, "\bcUserProfile\b", "UserProfile")

                            tStr = Regex.Replace(tStr, "\bcEmail\b", "Email")

                            tStr = Regex.Replace(tStr, "\bcExport", "Export")

                            ' The two legacy globals become ExportFileName and CurrentLanguage,
                            ' whole word only.
                            tStr = Regex.Replace(tStr, "\bgsExportFile\b", "ExportFileName")

                            tStr = Regex.Replace(tStr, "\bgsLanguage\b", "CurrentLanguage")
                        End If
                    ElseIf m_TargetProduct = "PHR" Then
                        ' PHR repeats the PHP menu and email signature renames, so report projects
                        ' get the same parameter names.
                        If scriptname = "MenuItem_Adding" Then
                            tStr = tStr.Replace("MenuItem_Adding(&$Item)", "MenuItem_Adding($item)")

                            tStr = Regex.Replace(tStr, "\bItem\b", "item")
                        ElseIf scriptname = "Menu_Rendering" Then
                            tStr = tStr.Replace("Menu_Rendering(&$Menu)", "Menu_Rendering($menu)")

                            tStr = Regex.Replace(tStr, "\bMenu\b", "menu")
                        ElseIf scriptname = "Menu_Rendered" Then
                            tStr = tStr.Replace("Menu_Rendered(&$Menu)", "Menu_Rendered($menu)")

                            tStr = Regex.Replace(tStr, "\bMenu\b", "menu")
                        ElseIf scriptname = "Email_Sending" Then
                            tStr = tStr.Replace("Email_Sending(&$Email, &$Args)", "Email_Sending($email, &$args)")

                            tStr = Regex.Replace(tStr, "\bEmail\b", "email")
                            tStr = Regex.Replace(tStr, "\bArgs\b", "args")
                        End If

                        ' The PHR class names use the cr prefix. grLanguage becomes
                        ' CurrentLanguage.
                        If scripttype = "Server" Then
                            tStr = Regex.Replace(tStr, "\bcrLanguage\b", "Language")

                            tStr = Regex.Replace(tStr, "\bcrListOptions\b", "ListOptions")

                            tStr = Regex.Replace(tStr, "\bcrListOption\b", "ListOption")

                            tStr = Regex.Replace(tStr, "\bcrLdap\b", "LdapConn")

                            tStr = Regex.Replace(tStr, "\bcrAdvancedSecurity\b", "AdvancedSecurity")

                            tStr = Regex.Replace(tStr, "\bcrUserProfile\b", "UserProfile")

                            tStr = Regex.Replace(tStr, "\bcrEmail\b", "Email")

                            tStr = Regex.Replace(tStr, "\bgrLanguage\b", "CurrentLanguage")
                        End If
                    End If
                End If

                ' The template placeholder and control ID conversions apply to any product. The
                ' server-script edits are limited to PHP and ASPX.
                If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 13 And m_TargetIntVer >= 13 Then
                    If scripttype = "Server" Then
                        If m_TargetProduct = "PHP" Then
                            ' The constants move under SMTP. and JWT. Each pattern is bounded, so
                            ' SMTP_SERVER does not match inside SMTP_SERVER_PORT, because the "_"
                            ' after it is a word character. The version gate keeps these edits
                            ' from repeating: "\bPHPMAILER_MAILER\b" also matches after the dot in
                            ' SMTP.PHPMAILER_MAILER, so a second application would yield
                            ' SMTP.SMTP.PHPMAILER_MAILER.
                            tStr = Regex.Replace(tStr, "\bPHPMAILER_MAILER\b", "SMTP.PHPMAILER_MAILER")

                            tStr = Regex.Replace(tStr, "\bSMTP_SERVER\b", "SMTP.SERVER")

                            tStr = Regex.Replace(tStr, "\bSMTP_SERVER_PORT\b", "SMTP.SERVER_PORT")

                            tStr = Regex.Replace(tStr, "\bSMTP_SECURE_OPTION\b", "SMTP.SECURE_OPTION")

                            tStr = Regex.Replace(tStr, "\bSMTP_SERVER_USERNAME\b", "SMTP.SERVER_USERNAME")

                            tStr = Regex.Replace(tStr, "\bSMTP_SERVER_PASSWORD\b", "SMTP.SERVER_PASSWORD")

                            ' API_* settings map onto JWT.* names, one exact whole-word identifier
                            ' per line.
                            tStr = Regex.Replace(tStr, "\bAPI_SECRET_KEY\b", "JWT.SECRET_KEY")

                            tStr = Regex.Replace(tStr, "\bAPI_ALGORITHM\b", "JWT.ALGORITHM")

                            tStr = Regex.Replace(tStr, "\bAPI_AUTH_HEADER\b", "JWT.AUTH_HEADER")

                            tStr = Regex.Replace(tStr, "\bAPI_NOT_BEFORE_TIME\b", "JWT.NOT_BEFORE_TIME")

                            tStr = Regex.Replace(tStr, "\bAPI_EXPIRE_TIME\b", "JWT.EXPIRE_TIME")
                        ElseIf m_TargetProduct = "ASPX" Then
                            If scriptname = "Routes_Add" Then
                                ' Prepending a CRLF and then replacing every CRLF with CRLF plus a
                                ' tab indents each line, including the first, and puts it on a new
                                ' line after "{". TrimEnd drops trailing whitespace before the
                                ' closing brace. Example: "a\r\nb" becomes the header, "\ta",
                                ' "\tb", "}". Lines ending in bare LF are not indented.
                                tStr = "// Route Action" & System.Environment.NewLine & "public bool Route_Action(IEndpointRouteBuilder endpoints) {" & Regex.Replace(vbCrLf & tStr, vbCrLf, vbCrLf & vbTab).TrimEnd() & System.Environment.NewLine & "}" & System.Environment.NewLine

                                ' The ScriptName attribute is renamed after the text is wrapped,
                                ' so later passes see Route_Action.
                                DirectCast(tNode, XmlElement).SetAttribute("ScriptName", "Route_Action")
                            ElseIf scriptname = "ApiController_Action" Then
                                ' Only the script name changes; the API action text is kept as
                                ' written.
                                DirectCast(tNode, XmlElement).SetAttribute("ScriptName", "Api_Action")
                            End If
                        End If
                    ElseIf scripttype = "Template" Then
                        ' "(?<!{){{[:>]\s*(\w+)\s*}}" matches "{{:name}}" or "{{> name }}" not
                        ' preceded by another "{", and hands each match to ConvertPhpTemplateValueFn
                        ' for its replacement. Triple-brace "{{{id}}}" is skipped: its first "{{"
                        ' is followed by "{" rather than ":" or ">", and its second is preceded by
                        ' "{".
                        tStr = Regex.Replace(tStr, "(?<!{){{[:>]\s*(\w+)\s*}}", AddressOf ConvertPhpTemplateValueFn)
                    End If

                    ' ConvertCtrlID maps the old control ID, and the attribute is written only
                    ' when the result differs from it.
                    Dim newctrlid As String = ConvertCtrlID(ctrlid)
                    If newctrlid <> ctrlid Then
                        DirectCast(tNode, XmlElement).SetAttribute("ScriptCtrlID", newctrlid)
                    End If
                End If

                ' Every CustomScript with a text node is written back on every run, even when none
                ' of the gated blocks ran; an empty element is read as "" and left as it is.
                If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr
            End If
        Next

        ' Convert event functions as per version 11 (ASPX only)
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 11 And m_TargetIntVer >= 11 And (m_TargetProduct = "ASPX" Or m_TargetProduct = "ASRX") Then
            ' This pass comes after the version 10 pass, which rewrites Menu_Rendering's header to
            ' "MenuBase menu". The exact text replaced here expects that form, so the two passes
            ' must stay in this order.
            For Each tNode As XmlNode In ProjNode.ChildNodes
                If tNode.Name.ToLower() = "customscript" Then
                    Dim scripttype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptType")
                    Dim scriptcodetype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCodeType")
                    Dim scriptname As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptName")
                    Dim ctrlid As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCtrlID")
                    Dim l1key As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptL1Key")
                    tStr = If(tNode.ChildNodes(0)?.InnerText, "")

                    If m_TargetProduct = "ASPX" Then
                        If scriptname = "Menu_Rendering" Then
                            tStr = tStr.Replace("Menu_Rendering(MenuBase menu)", "Menu_Rendering()")

                            ' "\bmenu\." strips the object prefix, so the body calls the members
                            ' directly. Example: "menu.AddItem(x);" becomes "AddItem(x);". Only
                            ' the lowercase form is matched.
                            tStr = Regex.Replace(tStr, "\bmenu\.", "")
                        ElseIf scriptname = "Menu_Rendered" Then
                            ' Menu_Rendered's menu parameter is replaced by a ref string json, and
                            ' menu. prefixes are stripped as for Menu_Rendering.
                            tStr = tStr.Replace("Menu_Rendered(MenuBase menu)", "Menu_Rendered(ref string json)")

                            tStr = Regex.Replace(tStr, "\bmenu\.", "")
                        End If
                    ElseIf m_TargetProduct = "ASRX" Then
                    End If

                    ' The ASRX branch makes no change, so its scripts are written back as read.
                    If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr
                End If
            Next
        End If

        ' Convert Chart_Rendered event function
        If m_UpgradeRequired And m_AllowUpgrade And m_SourceIntVer < 12 And m_TargetIntVer >= 12 And m_TargetProduct = "PHP" Then
            For Each tNode As XmlNode In ProjNode.ChildNodes
                If tNode.Name.ToLower() = "customscript" Then
                    Dim scripttype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptType")
                    Dim scriptcodetype As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCodeType")
                    Dim scriptname As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptName")
                    Dim ctrlid As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptCtrlID")
                    Dim l1key As String = DirectCast(tNode, XmlElement).GetAttribute("ScriptL1Key")
                    tStr = If(tNode.ChildNodes(0)?.InnerText, "")

                    ' Under Option Compare Text this name test ignores case.
                    If scriptname = "Chart_Rendered" Then
                        ' This is the header to look for. Each trimmed line is compared with it
                        ' using "=", which here also ignores case.
                        Dim skey As String = "function Chart_Rendered(&$data) {"
                        ' The trimmed text is split only on CRLF. Text with bare LF line ends
                        ' forms a single element, and then nothing is commented, because the last
                        ' element is never changed.
                        Dim sa() As String = tStr.Trim().Split(New String() {vbCrLf}, StringSplitOptions.None)
                        Dim started As Boolean = False
                        For i As Integer = 0 To UBound(sa)
                            ' The started flag is checked before the header test, so the header
                            ' line itself stays. Every later line except the last, which normally
                            ' holds the closing brace, gets "//". Example: "function
                            ' Chart_Rendered(&$data) {", "  $x = 1;", "}" becomes the header, "//
                            ' $x = 1;", "}". If the header is absent, nothing changes.
                            If started And i < UBound(sa) Then
                                sa(i) = "//" & sa(i)
                            End If
                            If sa(i).Trim() = skey Then
                                started = True
                            End If
                        Next
                        ' The lines are rejoined with CRLF. Leading and trailing whitespace
                        ' removed by the earlier Trim is not restored.
                        tStr = String.Join(vbCrLf, sa)
                    End If

                    ' Every CustomScript in this pass is written back. Only Chart_Rendered has any
                    ' lines commented out.
                    If tNode.HasChildNodes Then tNode.ChildNodes(0).InnerText = tStr
                End If
            Next
        End If

    End Sub

End Class
End Namespace
