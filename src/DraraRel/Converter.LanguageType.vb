Option Compare Text

Imports System
Imports System.IO
Imports Newtonsoft.Json

Namespace pelleno.DraraRel

    Partial Public Class Converter

        ''' <summary>
        ''' Walks the tree depth first: database and table elements are converted and then recursed
        ''' into, field elements are converted but not recursed into, and every other element, with
        ''' its subtree, is skipped. The first False from ConvertAttributes stops the walk and is
        ''' passed up unchanged.
        ''' </summary>
        Private Function ConvertNode(ByRef oNode As Xml.XmlElement) As Boolean
            Dim oChildNode As Xml.XmlNode
            Dim iFieldType As Integer

            For Each oChildNode In oNode.ChildNodes

                ' Lowercased so the Select Case matches "Table", "TABLE" and so on alike.
                m_NodeType = oChildNode.Name.ToLower

                Select Case m_NodeType
                    Case "database", "table"

                        ' Parent elements are converted before their children, so each field is
                        ' converted after its table's attributes have already been rewritten.
                        If Not ConvertAttributes(CType(oChildNode, Xml.XmlElement), m_NodeType) Then Return False

                        If m_NodeType = "table" Then
                            ' The table name is captured before GetTableInfo and GetFieldInfo so
                            ' they, and the field conversions that follow in the recursive call,
                            ' work against this table.
                            m_CurTable = CType(oChildNode, Xml.XmlElement).GetAttribute("TblName")
                            GetTableInfo(CType(oChildNode, Xml.XmlElement))
                            GetFieldInfo(CType(oChildNode, Xml.XmlElement))
                        End If

                        ' Recursion from database reaches tables, and from tables reaches fields;
                        ' a False anywhere below ends the whole walk.
                        If Not ConvertNode(CType(oChildNode, Xml.XmlElement)) Then Return False

                    Case "field"
                        m_CurField = CType(oChildNode, Xml.XmlElement).GetAttribute("FldName")
                        ' Convert.ToInt32 throws on an empty or non-numeric FldType, so every
                        ' field element must carry a numeric type.
                        iFieldType = Convert.ToInt32(CType(oChildNode, Xml.XmlElement).GetAttribute("FldType"))

                        ' Date conversion only applies when staying on ASR with a source major
                        ' version below 2, or when staying on XML; VB's And/Or evaluate both sides
                        ' but all operands are plain comparisons.
                        If (m_TargetProduct = "ASR" And m_SourceProduct = "ASR" And m_SourceMjVer < 2) Or (m_TargetProduct = "XML" And m_SourceProduct = "XML") Then
                            If iFieldType = OleDbType.Date Or iFieldType = OleDbType.DBDate Or iFieldType = OleDbType.DBTime Or iFieldType = OleDbType.DBTimeStamp Then ' date/time field
                                ConvertFieldDate(CType(oChildNode, Xml.XmlElement))
                            End If
                        End If

                        ' The HTML tag and upload path helpers run for every field, before its
                        ' attributes are converted.
                        ConvertFieldHtmlTag(CType(oChildNode, Xml.XmlElement))

                        ConvertFieldUploadPath(CType(oChildNode, Xml.XmlElement))

                        If Not ConvertAttributes(CType(oChildNode, Xml.XmlElement), m_NodeType) Then Return False
                End Select
            Next
            ' Reached only when every database, table and field under this node converted without
            ' a False.
            Return True
        End Function

        Private Function NewGuid() As String
            ' The "B" format gives the 32 hex digits in braces, as in
            ' {XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}, then uppercased.
            NewGuid = Guid.NewGuid().ToString("B").ToUpperInvariant
        End Function

        ''' <summary>
        ''' Rewrites the project root for a change of language type. It returns False for an
        ''' unsupported database type when targeting PHP, or for a non-DIRECT MySQL or PostgreSQL
        ''' connection when leaving PHP; by then ProjID and HeaderLogo have already been changed, so the node is
        ''' left partly converted.
        ''' </summary>
        Private Function ProcessLanguageType(ByRef oNode As Xml.XmlElement) As Boolean
            ' Runs even when source and target language match, since it sits before the early
            ' return.
            If m_TargetProduct = "ASPX" Then
                RemoveProjectProperty(oNode, "UseADOdb")
            End If

            ' Same language on both sides: nothing else below is touched.
            If m_SourceLangType = m_TargetLangType Then Return True

            Dim oChildNode As Xml.XmlNode
            Dim sNodeName, sConnstr, sDBName, sDBType, sDBConnectionMethod, sDBHost, sDBPort, sDBUID, sDBPwd As String
            Dim aTokens() As String
            Dim aElements() As String
            Dim sToken, sValue, sName As String

            ' Defaults keep every later comparison and concatenation working when the project has
            ' no database element.
            sDBType = ""
            sConnstr = ""
            sDBName = ""
            sDBConnectionMethod = ""
            sDBHost = ""
            sDBPort = ""
            sDBUID = ""
            sDBPwd = ""

            ' Only the first database element is read; GetAttribute yields an empty string for a
            ' missing attribute.
            For Each oChildNode In oNode.ChildNodes
                sNodeName = oChildNode.Name.ToLower
                If sNodeName = "database" Then
                    sDBType = CType(oChildNode, Xml.XmlElement).GetAttribute("DBType")?.ToLower
                    sConnstr = CType(oChildNode, Xml.XmlElement).GetAttribute("DBConnstr")
                    sDBName = CType(oChildNode, Xml.XmlElement).GetAttribute("DBName")
                    sDBConnectionMethod = CType(oChildNode, Xml.XmlElement).GetAttribute("DBConnectionMethod")
                    sDBHost = CType(oChildNode, Xml.XmlElement).GetAttribute("DBHost")
                    sDBPort = CType(oChildNode, Xml.XmlElement).GetAttribute("DBPort")
                    sDBUID = CType(oChildNode, Xml.XmlElement).GetAttribute("DBUID")
                    sDBPwd = CType(oChildNode, Xml.XmlElement).GetAttribute("DBPwd")
                    Exit For
                End If
            Next

            ' Every converted project gets a fresh identifier.
            oNode.SetAttribute("ProjID", NewGuid())

            Dim sHeaderLogo As String
            sHeaderLogo = oNode.GetAttribute("HeaderLogo")
            If Not String.IsNullOrEmpty(sHeaderLogo) Then
                ' For example "C:\img\xyz5.png" is cut to "xyz5.png" and, if that matches the
                ' source's default logo name, the attribute is emptied; names without a backslash
                ' are kept.
                If sHeaderLogo.IndexOf("\"c) >= 0 Then ' it's a file path if a backslash is there
                    sHeaderLogo = sHeaderLogo.Substring(sHeaderLogo.LastIndexOf("\") + 1)
                    If sHeaderLogo.ToLower = (m_SourceLogo & m_SourceMjVer & ".png").ToLower Then
                        oNode.SetAttribute("HeaderLogo", "")
                    End If
                End If
            End If

            ' Taken for any source when the target is PHP, including sources other than ASP.
            If m_TargetLangType = 2 Then ' ASP -> PHP
                ' StartsWith accepts any database type text beginning with "microsoft sql server";
                ' an empty type, such as from a project with no database element, also ends in
                ' False here.
                If sDBType <> "access" And Not sDBType.StartsWith("microsoft sql server") And sDBType <> "mysql" And sDBType <> "postgresql" And sDBType <> "oracle" Then
                    Return False 'unsupported db type
                End If

                For Each oChildNode In oNode.ChildNodes
                    If oChildNode.Name.ToLower = "properties" Then
                        ' The properties element must hold a CDATA first child containing a JSON
                        ' array of AGProperty; any other first child makes the cast throw.
                        Dim JSON As String = CType(oChildNode.FirstChild, Xml.XmlCDataSection).Data
                        Dim properties As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(JSON)
                        Dim oProp As AGProperty

                        ' Find returns Nothing when the property id is absent, so missing
                        ' properties are simply not added.
                        oProp = properties.Find(Function(x) x.Id = "ApiJwtAlgorithm") 'JWT Algorithm
                        If oProp IsNot Nothing Then oProp.Value = "HS512" ' in PHP can't use HMAC because Enigma's variants require extra PHP extensions
                        oProp = properties.Find(Function(x) x.Id = "ApiJwtAuthHeader") 'JWT auth header name
                        If oProp IsNot Nothing Then oProp.Value = "X-Authorization" ' conflicts with Authorization (Basic auth)

                        ' The whole list is serialized again and written back into the same CDATA
                        ' node.
                        JSON = JsonConvert.SerializeObject(properties)
                        CType(oChildNode.FirstChild, Xml.XmlCDataSection).Data = JSON
                    End If
                Next

                ' PHP platform defaults follow, overwriting whatever the source project had.
                oNode.SetAttribute("AppRelatedProject", "") 'this property applies to ASPX only

                oNode.SetAttribute("SetLocale", "0")
                oNode.SetAttribute("Locale", "")
                oNode.SetAttribute("CGI", "0")
                oNode.SetAttribute("CGIPath", "")
                oNode.SetAttribute("Ext", "php")
                oNode.SetAttribute("DefaultPage", "index.php")
                oNode.SetAttribute("UseMySqli", "0")
                oNode.SetAttribute("RootRelativePath", ".")
                oNode.SetAttribute("EmailComponent", "PHP")

                ' Only for these type values is the connection string split into discrete host,
                ' port, name and credential attributes; other types keep their DBConnstr.
                If sDBType = "mysql" Or sDBType = "postgresql" Then
                    ' For example "Server=db1;Port=3306;Database=shop;Uid=u;Pwd=p" yields host
                    ' db1, port 3306, name shop, user u and password p.
                    aTokens = sConnstr.Split(";"c)
                    For Each sToken In aTokens
                        aElements = sToken.Split("="c)
                        ' Tokens without an "=", such as the empty one after a trailing ";", are
                        ' skipped.
                        If aElements.GetUpperBound(0) >= 1 Then
                            ' Key names match case-insensitively; keys not listed below are
                            ' ignored, and any key absent from the string leaves the value read
                            ' from the database attribute in place.
                            sName = aElements(0).Trim.ToLower
                            sValue = aElements(1).Trim
                            If sName = "server" Then
                                sDBHost = sValue
                            ElseIf sName = "port" Then
                                sDBPort = sValue
                            ElseIf sName = "database" Then
                                sDBName = sValue
                            ElseIf sName = "uid" Then
                                sDBUID = sValue
                            ElseIf sName = "pwd" Then
                                sDBPwd = sValue
                            End If
                        End If
                    Next

                    ' A port of "0" is treated as no port.
                    If sDBPort = "" Or sDBPort = "0" Then
                        sDBPort = ""
                    End If

                    For Each oChildNode In oNode.ChildNodes
                        sNodeName = oChildNode.Name.ToLower
                        If sNodeName = "database" Then
                            ' With DIRECT as the method and DBConnstr emptied, the discrete fields
                            ' become the only connection description.
                            CType(oChildNode, Xml.XmlElement).SetAttribute("DBConnectionMethod", "DIRECT")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("DBHost", sDBHost)
                            CType(oChildNode, Xml.XmlElement).SetAttribute("DBPort", sDBPort)
                            CType(oChildNode, Xml.XmlElement).SetAttribute("DBName", sDBName)
                            CType(oChildNode, Xml.XmlElement).SetAttribute("DBUID", sDBUID)
                            CType(oChildNode, Xml.XmlElement).SetAttribute("DBPwd", sDBPwd)
                            CType(oChildNode, Xml.XmlElement).SetAttribute("DBConnstr", "")
                            Exit For
                        End If
                    Next
                End If

            ElseIf m_SourceLangType = 2 Then ' PHP -> ASP
                ' Reached when leaving PHP for a non-PHP target.
                oNode.SetAttribute("AppRelatedProject", "") 'this property applies to ASPX only

                oNode.SetAttribute("SessTimeOut", "20")
                oNode.SetAttribute("ServerScriptTimeout", "0")

                ' Classic ASP only needs OptionExplicit switched off beyond the session settings
                ' above.
                If m_TargetLangType = 1 Then ' PHP -> Classic ASP
                    oNode.SetAttribute("OptionExplicit", "0")

                Else ' PHP -> ASP.NET
                    ' Fixed ASP.NET defaults, also written when the target is Angular because
                    ' every target other than 1 lands here.
                    oNode.SetAttribute("SessionMode", "Inproc")
                    oNode.SetAttribute("StateConnectionString", "")
                    oNode.SetAttribute("StateNetworkTimeout", "10")
                    oNode.SetAttribute("SQLConnectionString", "")
                    oNode.SetAttribute("SessionCookieless", "0")
                    oNode.SetAttribute("RequestEncoding", "utf-8")
                    oNode.SetAttribute("ResponseEncoding", "utf-8")
                    oNode.SetAttribute("FileEncoding", "")
                    oNode.SetAttribute("TraceEnabled", "0")
                    oNode.SetAttribute("TraceRequestLimit", "10")
                    oNode.SetAttribute("TracePageOutput", "0")
                    oNode.SetAttribute("TraceMode", "SortByTime")
                    oNode.SetAttribute("TraceLocalOnly", "0")
                    oNode.SetAttribute("DebugEnabled", "1")
                    oNode.SetAttribute("CustomErrors", "")
                    oNode.SetAttribute("AuthenticateMode", "None")
                    oNode.SetAttribute("IdentityImpersonate", "0")
                    oNode.SetAttribute("TestWebServer", "1")
                    oNode.SetAttribute("ProgramStyle", "1")
                    oNode.SetAttribute("ProgramLanguage", "C#")
                    oNode.SetAttribute("DotNetFrameworkVersion", "2.0")
                    oNode.SetAttribute("VisualStudioProject", "0")
                    oNode.SetAttribute("PasswordFormat", "")
                    oNode.SetAttribute("MessageTextColor", "")
                    oNode.SetAttribute("UseCodeSeparation", "0")
                    oNode.SetAttribute("UseASPNetSecurity", "0")
                    oNode.SetAttribute("UseASPNetProfile", "0")
                    oNode.SetAttribute("DatabaseLayer", "0")
                    oNode.SetAttribute("WebConfigGen", "1")
                    oNode.SetAttribute("WebConfigOverwrite", "1")
                End If

                For Each oChildNode In oNode.ChildNodes
                    If oChildNode.Name.ToLower = "properties" Then
                        Dim JSON As String = CType(oChildNode.FirstChild, Xml.XmlCDataSection).Data
                        Dim properties As List(Of AGProperty) = JsonConvert.DeserializeObject(Of List(Of AGProperty))(JSON)
                        Dim oProp As AGProperty

                        ' The JWT settings are set back to the non-PHP values, the reverse of the
                        ' PHP branch above.
                        oProp = properties.Find(Function(x) x.Id = "ApiJwtAlgorithm") 'JWT Algorithm
                        If oProp IsNot Nothing Then oProp.Value = "HmacSha256"

                        oProp = properties.Find(Function(x) x.Id = "ApiJwtAuthHeader") 'JWT auth header name
                        If oProp IsNot Nothing Then oProp.Value = "Authorization"

                        JSON = JsonConvert.SerializeObject(properties)
                        CType(oChildNode.FirstChild, Xml.XmlCDataSection).Data = JSON
                    End If
                Next

                ' Leaving PHP, the discrete connection fields are folded back into one connection
                ' string; only DIRECT projects can be converted.
                If sDBType = "mysql" Or sDBType = "postgresql" Then
                    If sDBConnectionMethod <> "DIRECT" Then
                        Return False 'unsupported connection method
                    End If
                    ' For example host db1, port 3306, name shop, user u, password p and an
                    ' ASP.NET target give "Server=db1;Port=3306;Database=shop;Uid=u;Pwd=p"; for
                    ' Classic ASP a driver token is prefixed and an options token inserted before
                    ' Database.
                    If sDBType = "mysql" Then
                        sConnstr = ""
                        If m_TargetLangType = 1 Then
                            sConnstr = sConnstr & "Driver={MySQL ODBC 5.1 Driver};"
                        End If
                        sConnstr = sConnstr & "Server=" & sDBHost & ";"
                        ' An empty port leaves out the Port token entirely.
                        If sDBPort <> "" Then
                            sConnstr = sConnstr & "Port=" & sDBPort & ";"
                        End If
                        If m_TargetLangType = 1 Then
                            sConnstr = sConnstr & "Option=16419;Stmt=;"
                        End If
                        sConnstr = sConnstr & "Database=" & sDBName & ";Uid=" & sDBUID & ";Pwd=" & sDBPwd
                    ElseIf sDBType = "postgresql" Then
                        sConnstr = ""
                        If m_TargetLangType = 1 Then
                            sConnstr = "Driver={PostgreSQL Unicode};"
                        End If
                        sConnstr = sConnstr & "Server=" & sDBHost & ";"
                        If sDBPort <> "" Then
                            sConnstr = sConnstr & "Port=" & sDBPort & ";"
                        End If
                        sConnstr = sConnstr & "Database=" & sDBName & ";Uid=" & sDBUID & ";Pwd=" & sDBPwd
                    End If

                    For Each oChildNode In oNode.ChildNodes
                        sNodeName = oChildNode.Name.ToLower
                        If sNodeName = "database" Then
                            ' No Exit For here, so every database element receives the rebuilt
                            ' string.
                            CType(oChildNode, Xml.XmlElement).SetAttribute("DBConnstr", sConnstr)
                        End If
                    Next
                End If
            End If

            ' From here on the steps run for every change of language type.
            Dim sFldStrFunc As String
            Dim sTblName As String
            Dim sMenuUrl As String

            sFldStrFunc = String.Empty
            sTblName = String.Empty

            For Each oChildNode In oNode.ChildNodes
                sNodeName = oChildNode.Name.ToLower
                If sNodeName = "database" Then
                    For Each oGrandChildNode As Xml.XmlNode In oChildNode.ChildNodes
                        If oGrandChildNode.Name.ToLower = "table" Then
                            sTblName = CType(oGrandChildNode, Xml.XmlElement).GetAttribute("TblName")
                            ' Keeps only the text before the first dot of the table name.
                            If m_TargetLangType = 3 Then 'Angular table name shouldn't contain schema name
                                If sTblName.Contains(".") Then
                                    sTblName = sTblName.Substring(0, sTblName.IndexOf("."))
                                    CType(oGrandChildNode, Xml.XmlElement).SetAttribute("TblName", sTblName)
                                End If
                            End If
                            For Each oFieldNode As Xml.XmlNode In oGrandChildNode.ChildNodes
                                If oFieldNode.Name.ToLower = "field" Then
                                    sFldStrFunc = CType(oFieldNode, Xml.XmlElement).GetAttribute("FldStrFunc")
                                    If Not String.IsNullOrEmpty(sFldStrFunc) Then
                                        ' Rewritten from the source language's form to the
                                        ' target's; empty values are left as they are.
                                        sFldStrFunc = ConvertFldStrFunc(sFldStrFunc, m_SourceLangType, m_TargetLangType)
                                        CType(oFieldNode, Xml.XmlElement).SetAttribute("FldStrFunc", sFldStrFunc)
                                    End If
                                    ' The view template is cleared for every field of every table.
                                    CType(oFieldNode, Xml.XmlElement).SetAttribute("FldViewTemplate", "")
                                End If
                            Next
                        End If
                    Next
                End If
                ' Menu elements are direct children of the project node, checked in the same pass
                ' as the database element.
                sMenuUrl = String.Empty
                If sNodeName = "menu" Then
                    sMenuUrl = CType(oChildNode, Xml.XmlElement).GetAttribute("MenuUrl")
                    If m_TargetLangType = 3 Then 'Angular menu URL shouldn't contain .php/.aspx suffix
                        ' For example "list.php" becomes "list"; "a.b.aspx" becomes "a", since the
                        ' cut is at the first dot.
                        If sMenuUrl.Contains(".") Then
                            sMenuUrl = sMenuUrl.Substring(0, sMenuUrl.IndexOf("."))
                            CType(oChildNode, Xml.XmlElement).SetAttribute("MenuUrl", sMenuUrl)
                        End If
                    End If
                End If
            Next

            For Each oChildNode In oNode.ChildNodes
                sNodeName = oChildNode.Name.ToLower
                If sNodeName = "extension" Then
                    ' GetAttribute returns an empty string when the attribute is missing, so a
                    ' nameless extension matches none of the cases below.
                    sName = CType(oChildNode, Xml.XmlElement).GetAttribute("Name")?.ToLower
                    ' Captcha extensions from any platform are renamed to the target's own captcha
                    ' package; any other target code leaves the element unchanged.
                    If sName = "aspcaptcha" Or sName = "aspnetcaptcha" Or sName = "captcha" Then
                        If m_TargetLangType = 1 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "AspCaptcha")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "aspcaptcha.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "aspcaptcha.xml")
                        ElseIf m_TargetLangType = 2 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "CAPTCHA")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "captcha.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "captcha.xml")
                        ElseIf m_TargetLangType = 3 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "Captcha")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "captcha.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "captcha.xml")
                        End If
                    End If
                    If sName = "asprecaptcha" Or sName = "aspnetrecaptcha" Or sName = "recaptcha" Then
                        If m_TargetLangType = 1 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "reCAPTCHA")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "recaptcha.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "recaptcha.xml")
                        ElseIf m_TargetLangType = 2 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "reCAPTCHA")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "recaptcha.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "recaptcha.xml")
                        ElseIf m_TargetLangType = 3 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "reCAPTCHA")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "recaptcha.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "recaptcha.xml")
                        End If
                    End If
                    ' This extension is disabled whatever the target.
                    If sName = "aspupload" Then
                        CType(oChildNode, Xml.XmlElement).SetAttribute("Enabled", "0")
                    End If
                    ' Image resize extensions become AspNetResize for target 1 and are disabled
                    ' for PHP and Angular.
                    If sName = "aspjpeg" Or sName = "aspnetresize" Or sName = "php thumbnailer Class" Or sName = "php thumb library" Or sName = "webimageresize" Then
                        If m_TargetLangType = 1 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "AspNetResize")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "aspnetresize.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "aspnetresize.xml")
                        ElseIf m_TargetLangType = 2 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Enabled", "0")
                        ElseIf m_TargetLangType = 3 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Enabled", "0")
                        End If
                    End If
                    ' PDF export maps to DOMPDF for PHP and to the iTextSharp package for the
                    ' other targets.
                    If sName = "dompdf" Or sName = "itextsharp" Then
                        If m_TargetLangType = 1 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "iTextSharp")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "pdfexport.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "pdfexport.xml")
                        ElseIf m_TargetLangType = 2 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "DOMPDF")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "dompdf.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "dompdf.xml")
                        ElseIf m_TargetLangType = 3 Then
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Name", "iTextSharp")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("Template", "pdfexport.zip")
                            CType(oChildNode, Xml.XmlElement).SetAttribute("XmlFile", "pdfexport.xml")
                        End If
                    End If

                    ' For Angular, exttable elements reached from this extension have their
                    ' TblName cut at the first dot, the same rule as for project tables above.
                    If m_TargetLangType = 3 Then 'convert the table and menu relative aspx pages to components for Angular projects
                        For Each oGrandChildNode As Xml.XmlNode In oChildNode.ChildNodes
                            If oGrandChildNode.Name.ToLower = "extproject" Then
                                For Each oChildChildNode As Xml.XmlNode In oGrandChildNode.ChildNodes
                                    If oChildChildNode.Name.ToLower = "extdatabase" Then
                                        For Each oGrandGrandChildNode As Xml.XmlNode In oChildChildNode.ChildNodes
                                            If oGrandGrandChildNode.Name.ToLower = "exttable" Then
                                                sTblName = CType(oGrandGrandChildNode, Xml.XmlElement).GetAttribute("TblName")
                                                'Angular table name shouldn't contain schema name
                                                If sTblName.Contains(".") Then
                                                    sTblName = sTblName.Substring(0, sTblName.IndexOf("."))
                                                    CType(oGrandGrandChildNode, Xml.XmlElement).SetAttribute("TblName", sTblName)
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            Next

            For Each oChildNode In oNode.ChildNodes
                sNodeName = oChildNode.Name.ToLower
                If sNodeName = "customscript" Then
                    ' Custom scripts are rebuilt in place; the script text is the first child node
                    ' of the element.
                    Dim sScriptType, sCodeType, sScriptName, sScript, sScriptLanguage, sScriptL1Key As String
                    sScriptType = CType(oChildNode, Xml.XmlElement).GetAttribute("ScriptType")
                    sCodeType = CType(oChildNode, Xml.XmlElement).GetAttribute("ScriptCodeType")
                    sScriptName = CType(oChildNode, Xml.XmlElement).GetAttribute("ScriptName")
                    sScriptLanguage = CType(oChildNode, Xml.XmlElement).GetAttribute("ScriptLanguage")
                    sScriptL1Key = CType(oChildNode, Xml.XmlElement).GetAttribute("ScriptL1Key")
                    sScript = If(oChildNode.ChildNodes(0)?.InnerText, "")
                    ' Server scripts become the target's base code from LoadCodeBase followed by
                    ' the old text passed through CommentCodes; client and template scripts keep
                    ' their text as is.
                    If sScriptType.ToLower = "server" Then
                        sScript = LoadCodeBase(sScriptType, sCodeType, sScriptName) & CommentCodes(sScript)
                    End If

                    If m_TargetLangType = 3 Then
                        If String.IsNullOrEmpty(sScriptLanguage) Then
                            ' Only filled when no language is set; with Option Compare Text these
                            ' comparisons ignore case.
                            If sScriptType = "Server" Then
                                CType(oChildNode, Xml.XmlElement).SetAttribute("ScriptLanguage", "C#")
                            ElseIf sScriptType = "Template" Then
                                CType(oChildNode, Xml.XmlElement).SetAttribute("ScriptLanguage", "Template")
                            ElseIf sScriptType = "Client" Then
                                CType(oChildNode, Xml.XmlElement).SetAttribute("ScriptLanguage", "JavaScript")
                            End If
                        End If

                        ' For example "list.php" becomes "list", matching the menu URLs trimmed
                        ' above.
                        If sScriptL1Key.Contains(".") Then
                            sScriptL1Key = sScriptL1Key.Substring(0, sScriptL1Key.IndexOf("."))
                            CType(oChildNode, Xml.XmlElement).SetAttribute("ScriptL1Key", sScriptL1Key)
                        End If
                    End If

                    ' Written back for every script with a text node, changed or not.
                    If oChildNode.HasChildNodes Then oChildNode.ChildNodes(0).InnerText = sScript
                End If
            Next

            ' Runs last, after extensions have been renamed and disabled above.
            RemoveUnusedExtensions(oNode)
            ' Only the early checks above return False; reaching here means the conversion
            ' completed.
            Return True

        End Function

    End Class

End Namespace
