Option Compare Text

Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Xml
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Namespace pelleno.DraraRel
Partial Public Class Converter


	''' <summary>
	''' Builds a .NET connection string only for SQL Server and Oracle ODBC sources, reading server
	''' details from the ODBC data source entry under HKLM; every other kind returns an empty
	''' string. For example, if the SQL Server entry has Database=Sales, Server=SRV1 and
	''' Trusted_Connection=Yes, the result is "Initial Catalog=Sales;Data Source=SRV1;Integrated
	''' Security=SSPI;".
	''' </summary>
	Private Function DBDotNetConnectionString() As String

		Dim RegPath As String = ""
		Dim RegSvrName As String = ""
		Dim sInitCat As String
		Dim sConnStr As String = ""
		Dim sDBType As String
		Dim sDBName As String
		Dim sUserId As String
		Dim sPwd As String
		Dim sDBMSName As String
		Dim sTrustedConn As String
		Dim sSvrName As String

		sDBType = GetAttributeValue("Database", "DBType")
		sDBName = GetAttributeValue("Database", "DBName")
		sUserId = GetAttributeValue("Database", "DBUID")
		sPwd = GetAttributeValue("Database", "DBPwd")
		sDBMSName = GetDBMSName()

		Select Case sDBMSName
			Case "ACCESS"
			Case "MSSQL"
				' From here to the end of the function, a failing registry read skips to the next
				' statement, so the string is still built with whatever parts were read.
				On Error Resume Next
				If sDBType = "ODBC" Then
					RegPath = "Software\ODBC\ODBC.INI\" & sDBName
					sInitCat = LoadRegValue("HKLM", RegPath, "Database")
					sSvrName = LoadRegValue("HKLM", RegPath, "Server")
					sTrustedConn = LoadRegValue("HKLM", RegPath, "Trusted_Connection")

					sConnStr = "Initial Catalog=" & sInitCat & ";Data Source=" & sSvrName & ";"
					' Under Option Compare Text this match ignores case, so "Yes" also selects
					' integrated security; otherwise the stored user ID and password are used.
					If sTrustedConn = "YES" Then
						sConnStr = sConnStr & "Integrated Security=SSPI;"
					Else
						sConnStr = sConnStr & "User ID=" & sUserId & ";Password=" & sPwd & ";"
					End If

				End If
			Case "ORACLE"
				On Error Resume Next
				If sDBType = "ODBC" Then
					RegPath = "Software\ODBC\ODBC.INI\" & sDBName
					RegSvrName = LoadRegValue("HKLM", RegPath, "ServerName")
					' The Oracle driver entry is read first as ServerName, with Server as the
					' fallback when that is empty.
					If String.IsNullOrEmpty(RegSvrName) Then
						RegSvrName = LoadRegValue("HKLM", RegPath, "Server")
					End If
					sConnStr = "Password=" & sPwd & ";User ID=" & sUserId & ";Data Source=" & RegSvrName & ";"
				End If
			Case "ODBC"
				Return sConnStr
			Case Else
		End Select

		Return sConnStr

	End Function

	''' <summary>
	''' Classifies the database from the DBType and DBDBMSName attributes: ACCESS, MSSQL, ORACLE or
	''' generic ODBC, and CONNSTR for any other DBType, including an empty one.
	''' </summary>
	Private Function GetDBMSName() As String

		Dim sDBMS As String = ""
		Dim sDBType As String
		Dim sDBMSName As String

		sDBType = GetAttributeValue("Database", "DBType")
		sDBMSName = GetAttributeValue("Database", "DBDBMSName")

		If sDBType = "ACCESS" Then
			sDBMS = "ACCESS"
		ElseIf sDBType = "ODBC" Then
			' A name must contain both "SQL" and "Microsoft", as in "Microsoft SQL Server", to
			' count as MSSQL. This test comes before the Oracle test, so a name matching both goes
			' to MSSQL.
			If (sDBMSName.IndexOf("SQL", StringComparison.CurrentCultureIgnoreCase) >= 0) And (sDBMSName.IndexOf("Microsoft", StringComparison.CurrentCultureIgnoreCase) >= 0) Then
				sDBMS = "MSSQL"
			ElseIf sDBMSName.IndexOf("ORA", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
				sDBMS = "ORACLE"
			Else
				sDBMS = "ODBC"
			End If
		Else
			sDBMS = "CONNSTR"
		End If

		Return sDBMS

	End Function

	''' <summary>
	''' Returns an attribute of the root element ("project") or of its first direct child named
	''' database ("database"), matching the level name in any case. An unknown level, a missing
	''' attribute or any exception, such as no loaded document, gives "".
	''' </summary>
	Private Function GetAttributeValue(ByVal sLvl As String, ByVal sAttribute As String) As String

		Dim sAttrVal As String = ""
		Dim sValue As String = ""
		Dim wNode As XmlElement

		Try

			Select Case sLvl.ToLower
				Case "project"
					wNode = currentXmlDoc.DocumentElement
					sValue = wNode.GetAttribute(sAttribute)
				Case "database"
					wNode = currentXmlDoc.DocumentElement
					For Each xNode As System.Xml.XmlNode In wNode.ChildNodes
						If xNode.Name.ToLower = "database" Then
							sValue = CType(xNode, XmlElement).GetAttribute(sAttribute)
							Exit For
						End If
					Next

			End Select

			If String.IsNullOrEmpty(sValue) Then
				sAttrVal = ""
			Else
				sAttrVal = sValue
			End If

		Catch ex As Exception

		End Try

		Return sAttrVal

	End Function

	''' <summary>
	''' Finds the remainder group for anonymous access when an older source is upgraded. It returns
	''' the third field of the first ";"-separated item whose first field is "0", if that field
	''' parses as an integer. Otherwise it returns sVal, or "0" when sVal is empty. For example,
	''' "1,Admins,2;0,Guests,5" gives "5".
	''' </summary>
	Private Function AnonymousSecurity(ByVal sSec As String, ByVal sVal As String) As String

		Dim sReturnVal As String = ""
		Dim sDefVal As String
		Dim sParts() As String
		Dim sRemainderParts() As String
		Dim sRemainderGroupId As String

		Try

			sReturnVal = sVal
			If sReturnVal = "" Then
				sReturnVal = "0"
			End If

			' And binds tighter than Or, so this reads (internal version < 1 with type 1) or
			' (internal version < 2 with type 2). Both flags must also be set.
			If m_UpgradeRequired And m_AllowUpgrade And (m_SourceIntVer < 1 And m_TargetPrdType = TargetProductType.Web Or m_SourceIntVer < 2 And m_TargetPrdType = TargetProductType.Report) Then
				' Version 1 introduces group column permissions
				' program security needs to be separated into default and column group permissions
				' EXEC+,,1,2:VIEW+,,3,4:DELETE,,1,2:UPDATE,,3,4
				' In this sample, groups 3 and 4 are the remainder groups.
				' These will become the column permission groups.
				If Not String.IsNullOrEmpty(sSec) Then
					sParts = sSec.Split(CChar(";"))
					For Each sPart As String In sParts
						sRemainderParts = sPart.Split(CChar(","))
						' Items with fewer than three comma fields cannot carry a group id and are
						' skipped.
						If sRemainderParts.GetUpperBound(0) >= 2 Then
							sDefVal = sRemainderParts(0)
							If sDefVal = "0" Then
								sRemainderGroupId = sRemainderParts(2)
								Dim lGroupId As Integer
								If Integer.TryParse(sRemainderGroupId, lGroupId) Then
									Return lGroupId.ToString
								End If
							End If
						End If
					Next
				End If
			End If

		Catch ex As Exception

		End Try

		Return sReturnVal

	End Function

	''' <summary>
	''' Rewrites each ";"-separated security item as exactly three fields: default value, group name
	''' and group id. Any fields after the third are dropped. An item whose first field is "0" has
	''' its name replaced by the quoted word "Default". For example, "0,Admins,1,2;1,Users,3"
	''' becomes "0,"Default",1;1,Users,3".
	''' </summary>
	Private Function ConvertSecurity(ByVal sSec As String) As String

		Dim sReturnVal As String = ""
		Dim sNewVal As String = ""
		Dim sItems() As String
		Dim sSecParts() As String
		Dim sDefVal As String
		Dim sRemainderGroupId As String
		Dim sRemainderGroupName As String

		Try

			sReturnVal = sSec
			' Same version gate as AnonymousSecurity, so both methods convert the same projects.
			If m_UpgradeRequired And m_AllowUpgrade And (m_SourceIntVer < 1 And m_TargetPrdType = TargetProductType.Web Or m_SourceIntVer < 2 And m_TargetPrdType = TargetProductType.Report) Then
				' Version 1 introduces group column permissions
				' program security needs to be separated into default and column group permissions
				' EXEC+,,1,2:VIEW+,,3,4:DELETE,,1,2:UPDATE,,3,4
				' In this sample, groups 3 and 4 are the remainder groups.
				' These will become the column permission groups.
				If Not String.IsNullOrEmpty(sSec) Then
					sNewVal = ""
					sItems = sSec.Split(CChar(";"))
					For Each sItem As String In sItems
						sSecParts = sItem.Split(CChar(","))
						If sSecParts.GetUpperBound(0) >= 2 Then
							sDefVal = sSecParts(0)
							If sDefVal = "0" Then
								sRemainderGroupName = """Default"""
							Else
								sRemainderGroupName = sSecParts(1)
							End If
							sRemainderGroupId = sSecParts(2)
							If sNewVal <> "" Then
								sNewVal = sNewVal & ";"
							End If
							sNewVal = sNewVal & sDefVal & "," & sRemainderGroupName & "," & sRemainderGroupId
						Else
							' Items with fewer than three fields are copied unchanged, keeping
							' their position in the list.
							If sNewVal <> "" Then
								sNewVal = sNewVal & ";"
							End If
							sNewVal = sNewVal & sItem
						End If

					Next
					sReturnVal = sNewVal
				End If
			End If

		Catch ex As Exception

		End Try

		Return sReturnVal

	End Function

	''' <summary>
	''' Only for an ASR-to-ASR upgrade from major version below 2 is an unrecognised date format
	''' replaced with p_DefaultDateFormat. All other cases return fmt unchanged, and exceptions also
	''' leave fmt in place.
	''' </summary>
	Private Function ConvertDefaultDateFormat(fmt As String) As String

		Dim sReturnVal As String = ""

		Try

			sReturnVal = fmt
			If (m_TargetProduct = "ASR") And (m_SourceProduct = "ASR") And m_SourceMjVer < 2 Then
				If Not ValidDateFormat(fmt) Then
					sReturnVal = p_DefaultDateFormat
				End If
			End If

		Catch ex As Exception

		End Try

		Return sReturnVal

	End Function

	Private Function ValidDateFormat(fmt As String) As Boolean

		' Only these six exact codes count as valid, so an empty string or "8" fails and is
		' replaced by the caller.
		Return fmt = "5" Or fmt = "6" Or fmt = "7" Or fmt = "9" Or fmt = "10" Or fmt = "11"

	End Function

	''' <summary>
	''' For upgrades from internal version below 2 with target type 1 or 2, it sets HeaderLogo from
	''' the stored Project setting whenever that setting is non-empty.
	''' </summary>
	Private Sub ProcessHeaderFooter(ByRef ProjNode As XmlElement)

		Dim sValue As String

		If (m_UpgradeRequired And m_AllowUpgrade) AndAlso m_SourceIntVer < 2 AndAlso (m_TargetPrdType = TargetProductType.Web OrElse m_TargetPrdType = TargetProductType.Report) Then

			sValue = ProjNode.GetAttribute("HeaderLogo")
			sValue = LoadRegistry("Project", "HeaderLogo")
			If Not String.IsNullOrEmpty(sValue) Then
				ProjNode.SetAttribute("HeaderLogo", sValue)
			End If

			sValue = ProjNode.GetAttribute("FooterText")
			' The footer is replaced only when it is empty or still holds the fixed vendor text;
			' any other custom footer is kept. An empty stored value leaves the attribute as it
			' was.
			If sValue.IndexOf("pelbeDex Technology Ltd") >= 0 Or String.IsNullOrEmpty(sValue) Then
				sValue = LoadRegistry("Project", "FooterText")
				If Not String.IsNullOrEmpty(sValue) Then
					ProjNode.SetAttribute("FooterText", sValue)
				End If
			End If

		End If

	End Sub

	''' <summary>
	''' For upgrades to ASRX from internal version below 5, it overwrites the page file attributes
	''' with fixed names. The extension follows ProgramLanguage: "VB" gives .vbhtml, and any other
	''' value, including empty, gives .cshtml.
	''' </summary>
	Private Sub ProcessCompat(ByRef ProjNode As XmlElement)

		Dim sPrgLang As String

		If (m_UpgradeRequired And m_AllowUpgrade) AndAlso m_SourceIntVer < 5 AndAlso (m_TargetProduct = "ASRX") Then

			sPrgLang = ProjNode.GetAttribute("ProgramLanguage")
			If sPrgLang = "VB" Then
				ProjNode.SetAttribute("AppHeader", "layout.vbhtml")
				' The footer page name is always cleared by this step.
				ProjNode.SetAttribute("AppFooter", "")
				ProjNode.SetAttribute("AppLogin", "login.vbhtml")
				ProjNode.SetAttribute("AppLogout", "logout.vbhtml")
				ProjNode.SetAttribute("AppDefault", "default.vbhtml")
			Else
				ProjNode.SetAttribute("AppHeader", "layout.cshtml")
				ProjNode.SetAttribute("AppFooter", "")
				ProjNode.SetAttribute("AppLogin", "login.cshtml")
				ProjNode.SetAttribute("AppLogout", "logout.cshtml")
				ProjNode.SetAttribute("AppDefault", "default.cshtml")
			End If

		End If

	End Sub

	''' <summary>
	''' For a PHP target converted from another product, or from a PHP internal version below 3, it
	''' derives CodePage from the CharSet attribute.
	''' </summary>
	Private Sub ProcessCodepage(ByRef ProjNode As XmlElement)

		Dim sCharSet As String
		Dim sCodePage As String

		' Set default CodePage if not set (not needed for Classic VB, VB.Net, C#)
		' Default Character Set / Code Page
		'
		' Code Page Identifier	Code Page DefaultCharSet
		' Arabic (Windows)	1256		ISO-8859-6
		' Arabic (Mac)	10004						x-MacArabic
		' Arabic (DOS)	864						ibm864
		' Arabic (ISO)	28596						ISO-8859-6
		' Baltic (Windows)	1257		windows-1257
		' Baltic (DOS)	775						ibm775
		' Baltic (ISO)	28594						ISO-8859-4
		' Central European (DOS)	852		ibm852
		' Central European (ISO)	28592		ISO-8859-2
		' Central European (Mac)	10029	x-mac-ce
		' Central European (Windows)	1250	windows-1250
		' Chinese Simplified (GB2312)	936	gb2312
		' Chinese Simplified (HZ)	52936	hz-gb-2312
		' Chinese Traditional (Big5)	950	big5
		' Cyrillic (DOS)	866	cp866
		' Cyrillic (ISO)	28595	iso-8859-5
		' Cyrillic (KOI8-R)	20866	koi8-r
		' Cyrillic (KOI8-U)	21866	koi8-u
		' Cyrillic (Mac)	10007	x-mac-cyrillic
		' Cyrillic (Windows)	1251	windows-1251
		' Greek (Mac)	10006			x-mac-greek
		' Greek (Windows)	1253	windows-1253
		' Greek (ISO)	28597	iso-8859-7
		' Hebrew (Windows)	1255	windows-1255
		' Hebrew (Mac)	10005	x-mac-hebrew
		' Hebrew (ISO-Logical)	38598	iso-8859-8-i
		' Hebrew (ISO-Visual)	28598	iso-8859-8
		' Icelandic (Mac)	10079			x-mac-icelandic
		' Japanese (JIS)	50220	iso-2022-jp
		' Japanese (EUC/Mac)	10001	euc-jp, x-mac-japanese
		' Japanese (Shift-JIS)	932	shift_jis
		' Korean	949	ks_c_5601-1987
		' Korean (Johab)	1361	Johab
		' Western Europe (ISO)	28593	iso-8859-3
		' Western Europe (ISO)	28605	iso-8859-15
		' Thai	874	windows-874
		' Turkish (DOS)	857	ibm857
		' Turkish (ISO)	28599	iso-8859-9
		' Turkish (Mac)	10081	x-mac-turkish
		' Turkish (Windows)	1254	windows-1254
		' Unicode: designed to supply a unique number independent of platform, language, font or script. Defaulting to UTF-8
		' 		Unicode	1200	utf-16
		' 		Unicode (reversed)	1201	unicodeFFFE
		' 		Unicode (UTF-7)	65000	utf-7
		' 		Unicode (UTF-8)	65001	utf-8
		' Vietnamese	1258	windows-1258
		' Western European (DOS)	850	ibm850
		' Western European (ISO, Latin-1)	28591	iso-8859-1
		' Western European (Mac)	10000	macintosh
		' Western European (Windows, Latin-1)	1252	windows-1252

		If m_TargetProduct = "PHP" AndAlso (m_SourceIntVer < 3 OrElse m_SourceProduct <> "PHP") Then
			sCharSet = ProjNode.GetAttribute("CharSet")
			sCodePage = ""
			If Not String.IsNullOrEmpty(sCharSet) Then
				' Select Case also compares text here without regard to case, so "Windows-1252"
				' maps to 1252 and the mixed-case "unicodeFFFE" entry still matches its lowered
				' input.
				Select Case sCharSet.ToLower
					Case "iso-8859-6" : sCodePage = "28596"
					Case "x-mac-arabic" : sCodePage = "10004"
					Case "windows-1256" : sCodePage = "1256"
					Case "iso-8859-4" : sCodePage = "28594"
					Case "windows-1257" : sCodePage = "1257"
					Case "ibm852" : sCodePage = "852"
					Case "iso-8859-2" : sCodePage = "28592"
					Case "x-mac-ce" : sCodePage = "10029"
					Case "windows-1250" : sCodePage = "1250"
					Case "gb2312" : sCodePage = "936"
					Case "hz-gb-2312" : sCodePage = "52936"
					Case "big5" : sCodePage = "950"
					Case "cp866" : sCodePage = "866"
					Case "iso-8859-5" : sCodePage = "28595"
					Case "koi8-r" : sCodePage = "20866"
					Case "koi8-u" : sCodePage = "21866"
					Case "x-mac-cyrillic" : sCodePage = "10007"
					Case "windows-1251" : sCodePage = "1251"
					Case "iso-8859-7" : sCodePage = "28597"
					Case "x-mac-greek" : sCodePage = "10006"
					Case "windows-1253" : sCodePage = "1253"
					Case "iso-8859-8-i" : sCodePage = "38598"
					Case "iso-8859-8" : sCodePage = "28598"
					Case "x-mac-hebrew" : sCodePage = "10005"
					Case "windows-1255" : sCodePage = "1255"
					Case "x-mac-icelandic" : sCodePage = "10079"
					Case "euc-jp" : sCodePage = "51932"
					Case "iso-2022-jp" : sCodePage = "50220"
					Case "x-mac-japanese" : sCodePage = "10001"
					Case "shift_jis" : sCodePage = "932"
					Case "euc-kr" : sCodePage = "51949"
					Case "iso-2022-kr" : sCodePage = "50225"
					Case "johab" : sCodePage = "1361"
					Case "x-mac-korean" : sCodePage = "10003"
					Case "iso-8859-3" : sCodePage = "28593"
					Case "iso-8859-15" : sCodePage = "28605"
					Case "windows-874" : sCodePage = "874"
					Case "ibm857" : sCodePage = "857"
					Case "iso-8859-9" : sCodePage = "28599"
					Case "x-mac-turkish" : sCodePage = "10081"
					Case "windows-1254" : sCodePage = "1254"
					Case "utf-16" : sCodePage = "1200"
					Case "unicodeFFFE" : sCodePage = "1201"
					Case "utf-8" : sCodePage = "65001"
					Case "windows-1258" : sCodePage = "1258"
					Case "ibm850" : sCodePage = "850"
					Case "iso-8859-1" : sCodePage = "28591"
					Case "macintosh" : sCodePage = "10000"
					Case "windows-1252" : sCodePage = "1252"
				End Select
			End If
			' An empty or unlisted CharSet leaves any existing CodePage attribute untouched rather
			' than clearing it.
			If Not String.IsNullOrEmpty(sCodePage) Then
				ProjNode.SetAttribute("CodePage", sCodePage)
			End If
		End If

	End Sub

End Class
End Namespace
