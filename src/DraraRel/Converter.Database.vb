Option Compare Text
Imports System.Data
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.IO
Imports System.Resources
Imports System.Runtime
Imports System.Windows.Forms
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Namespace pelleno.DraraRel
Partial Public Class Converter

    ' Process Database node
    Private Sub ProcessDBNode(ByRef oNode As XmlElement)

        Dim sName As String = ""
        Dim sDBTypeAttr As String
        Dim sDBDBMSNameAttr As String
        Dim sDBConnstrAttr As String
        ' Only direct children of oNode are visited, so database elements nested deeper are not
        ' upgraded here.
        For Each cNode As XmlNode In oNode.ChildNodes
            ' Lower-casing is redundant with Option Compare Text, but it keeps the test
            ' case-insensitive even if the compare option changes. Both "database" and
            ' "linkdatabase" entries get the same treatment.
            sName = cNode.Name.ToLower()
            If sName = "database" Or _
               sName = "linkdatabase" Then
                ' These three values are read once, before any block rewrites the element. The
                ' later blocks test these snapshots, not the updated attributes, except the ASP.NET
                ' ODBC block, which reads the current DBType: a connection string converted to
                ' "ACCESS" below is also turned into ODBC in the same pass. The PHP block parses
                ' the original DBConnstr.
                sDBTypeAttr = CType(cNode, XmlElement).GetAttribute("DBType")
                sDBDBMSNameAttr = CType(cNode, XmlElement).GetAttribute("DBDBMSName")
                sDBConnstrAttr = CType(cNode, XmlElement).GetAttribute("DBConnstr")

                ' 4.4 used pelbeDex DB Driver, change it to the real database type
                If sDBDBMSNameAttr = "pelbeDex DB Driver" Then
                    ' Copies the element's own DBType into DBDBMSName when DBDBMSName holds the
                    ' generic driver name, so the DBMS name matches the actual database type.
                    CType(cNode, XmlElement).SetAttribute("DBDBMSName", sDBTypeAttr)
                End If

                ' upgrade from version < 6.0, set DBSchema="" for sqlserver
                If m_SourceIntVer < 6 And m_TargetIntVer >= 6 And _
                   (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                    ' Clears any stored schema for server-type databases; the test ignores case
                    ' because of ToUpper.
                    If sDBTypeAttr.ToUpper().StartsWith("MICROSOFT SQL SERVER") Then
                        CType(cNode, XmlElement).SetAttribute("DBSchema", "")
                    End If
                End If

                ' Upgrade from version < 9.0 to 9.0 or above
                If m_SourceIntVer < 9 And m_TargetIntVer >= 9 And _
                   (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                    If sDBTypeAttr.ToUpper().StartsWith("MICROSOFT SQL SERVER") Then
                        ' Normalizes any DBType that merely starts with the prefix, such as one
                        ' with a trailing version, to the bare type name.
                        CType(cNode, XmlElement).SetAttribute("DBType", "Microsoft SQL Server")
                    End If
                    ' Only the main database gets the fixed DBID "DB"; linked databases keep their
                    ' existing DBID.
                    If sName = "database" Then
                        CType(cNode, XmlElement).SetAttribute("DBID", "DB")
                    End If
                End If

                ' Upgrade connstr
                If m_SourceIntVer < 9 And m_TargetIntVer >= 9 And _
                   (m_TargetPrdType = TargetProductType.Web Or m_TargetPrdType = TargetProductType.Report) Then
                    ' Applies only to entries stored as a raw connection string. The provider
                    ' named inside that string decides which of the three branches below rewrites
                    ' the element; a provider matching none leaves the element as it was.
                    If sDBTypeAttr.ToUpper().StartsWith("CONNECTIONSTRING") Then
                        Dim objBuilder As New DbConnectionStringBuilder
                        ' DbConnectionStringBuilder parses the key=value pairs and matches keys
                        ' case-insensitively, so "data source" and "Data Source" both resolve.
                        objBuilder.ConnectionString = sDBConnstrAttr
                        Dim sProvider, sTrusted_Connection, sIntegratedSecurity, sPersistSecurityInfo, _
                            sInitialCatalog, sDataSource, sUserId, sPassword As String
                        sProvider = GetConnStrValue(objBuilder, "Provider")
                        sTrusted_Connection = GetConnStrValue(objBuilder, "Trusted_Connection")
                        sIntegratedSecurity = GetConnStrValue(objBuilder, "Integrated Security")
                        sPersistSecurityInfo = GetConnStrValue(objBuilder, "Persist Security Info")
                        sInitialCatalog = GetConnStrValue(objBuilder, "Initial Catalog")
                        sDataSource = GetConnStrValue(objBuilder, "Data Source")
                        sUserId = GetConnStrValue(objBuilder, "User Id")
                        sPassword = GetConnStrValue(objBuilder, "Password")
                        ' The rebuilt string keeps only the fields read above; any other keys in
                        ' the original string are dropped.
                        Dim sConnStr As String = "Provider=" & sProvider & ";"
                        ' For example, "Provider=SQLNCLI11;Data Source=srv,1433;Initial
                        ' Catalog=db;Integrated Security=SSPI" becomes "Provider=SQLNCLI11;Persist
                        ' Security Info=;Data Source=srv,1433;Initial
                        ' Catalog=db;Trusted_Connection=Yes". The missing Persist Security Info
                        ' comes out empty, and there is no trailing semicolon.
                        If sProvider.ToUpper().StartsWith("SQLNCLI") Then
                            sConnStr &= "Persist Security Info=" & sPersistSecurityInfo & ";"
                            CType(cNode, XmlElement).SetAttribute("DBType", "Microsoft SQL Server")
                            CType(cNode, XmlElement).SetAttribute("DBDBMSName", "Microsoft SQL Server")
                            ' A comma separates host and port in Data Source. "srv,1433" gives
                            ' DBHost "srv" and DBPort "1433"; "srv\inst" has no comma, so all of
                            ' it becomes DBHost and DBPort is left untouched.
                            If sDataSource.Contains(",") Then
                                Dim adr() As String = sDataSource.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                                If adr.Length >= 1 Then
                                    CType(cNode, XmlElement).SetAttribute("DBHost", adr(0))
                                End If
                                If adr.Length >= 2 Then
                                    CType(cNode, XmlElement).SetAttribute("DBPort", adr(1))
                                End If
                            Else
                                CType(cNode, XmlElement).SetAttribute("DBHost", sDataSource)
                            End If
                            ' Data Source is written back unsplit, so the connection string still
                            ' carries the port.
                            sConnStr &= "Data Source=" & sDataSource & ";"
                            sConnStr &= "Initial Catalog=" & sInitialCatalog & ";"
                            ' Either key with Yes, True or SSPI, in any case, selects Windows
                            ' authentication. Any other value, including an empty one, falls back
                            ' to user and password.
                            If sTrusted_Connection.ToUpper() = "YES" Or _
                               sTrusted_Connection.ToUpper() = "TRUE" Or _
                               sTrusted_Connection.ToUpper() = "SSPI" Or _
                               sIntegratedSecurity.ToUpper() = "YES" Or _
                               sIntegratedSecurity.ToUpper() = "TRUE" Or _
                               sIntegratedSecurity.ToUpper() = "SSPI" Then
                                ' With Windows authentication, stored credentials are blanked so
                                ' no stale login stays on the element.
                                sConnStr &= "Trusted_Connection=Yes"
                                CType(cNode, XmlElement).SetAttribute("DBUID", String.Empty)
                                CType(cNode, XmlElement).SetAttribute("DBPwd", String.Empty)
                            Else
                                sConnStr &= "User Id=" & sUserId & ";Password=" & sPassword
                                CType(cNode, XmlElement).SetAttribute("DBUID", sUserId)
                                CType(cNode, XmlElement).SetAttribute("DBPwd", sPassword)
                            End If
                            ' Replaces the original connection string with the rebuilt one.
                            CType(cNode, XmlElement).SetAttribute("DBConnstr", sConnStr)
                        End If
                        ' This check is independent of the SQLNCLI one above. The Data Source is
                        ' taken as the file path: "C:\db\shop.mdb" gives DBName "shop.mdb" and
                        ' DBPhyPath "C:\db\shop.mdb".
                        If sProvider.ToUpper().StartsWith("MICROSOFT.JET.OLEDB") Then
                            ' Jet 4.0 Ole DB
                            CType(cNode, XmlElement).SetAttribute("DBType", "ACCESS")
                            CType(cNode, XmlElement).SetAttribute("DBDBMSName", "ACCESS")
                            CType(cNode, XmlElement).SetAttribute("DBName", Path.GetFileName(sDataSource))
                            CType(cNode, XmlElement).SetAttribute("DBPhyPath", sDataSource)
                            ' DBPwd changes only when the string holds a database password;
                            ' otherwise the element keeps the DBPwd it already had.
                            sPassword = GetConnStrValue(objBuilder, "Jet OLEDB:Database Password")
                            If Not String.IsNullOrEmpty(sPassword) Then
                                CType(cNode, XmlElement).SetAttribute("DBPwd", sPassword)
                            End If
                        End If
                        ' Same rewrite as the Jet branch, for the ACE provider, reading the
                        ' password under the same Jet key.
                        If sProvider.ToUpper().StartsWith("MICROSOFT.ACE.OLEDB") Then
                            ' Ace Ole DB
                            CType(cNode, XmlElement).SetAttribute("DBType", "ACCESS")
                            CType(cNode, XmlElement).SetAttribute("DBDBMSName", "ACCESS")
                            CType(cNode, XmlElement).SetAttribute("DBName", Path.GetFileName(sDataSource))
                            CType(cNode, XmlElement).SetAttribute("DBPhyPath", sDataSource)
                            sPassword = GetConnStrValue(objBuilder, "Jet OLEDB:Database Password")
                            If Not String.IsNullOrEmpty(sPassword) Then
                                CType(cNode, XmlElement).SetAttribute("DBPwd", sPassword)
                            End If
                        End If
                    End If
                End If

                '1.2 upgrade to 1.3
                If m_SourceIntVer < 11 And m_TargetIntVer >= 11 And m_TargetProduct = "PHP" Then
                    ' Skipped when DBConnstr is empty, so elements without a stored string keep
                    ' their host and login fields.
                    If sDBTypeAttr.ToUpper().StartsWith("MICROSOFT SQL SERVER") AndAlso Not String.IsNullOrEmpty(sDBConnstrAttr) Then
                        Dim objBuilder As New DbConnectionStringBuilder
                        objBuilder.ConnectionString = sDBConnstrAttr
                        Dim sProvider, sTrusted_Connection, sIntegratedSecurity, sPersistSecurityInfo, _
                            sInitialCatalog, sDataSource, sUserId, sPassword As String
                        sProvider = GetConnStrValue(objBuilder, "Provider")
                        sTrusted_Connection = GetConnStrValue(objBuilder, "Trusted_Connection")
                        sIntegratedSecurity = GetConnStrValue(objBuilder, "Integrated Security")
                        sPersistSecurityInfo = GetConnStrValue(objBuilder, "Persist Security Info")
                        sInitialCatalog = GetConnStrValue(objBuilder, "Initial Catalog")
                        sDataSource = GetConnStrValue(objBuilder, "Data Source")
                        sUserId = GetConnStrValue(objBuilder, "User Id")
                        sPassword = GetConnStrValue(objBuilder, "Password")
                        ' Unlike the version 9 block, no provider is required: Persist Security
                        ' Info is always added and DBType is not changed.
                        Dim sConnStr As String = "Provider=" & sProvider & ";"
                        sConnStr &= "Persist Security Info=" & sPersistSecurityInfo & ";"
                        ' Host and port are split the same way as above, so "srv,1433" gives
                        ' DBHost "srv" and DBPort "1433".
                        If sDataSource.Contains(",") Then
                            Dim adr() As String = sDataSource.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                            If adr.Length >= 1 Then
                                CType(cNode, XmlElement).SetAttribute("DBHost", adr(0))
                            End If
                            If adr.Length >= 2 Then
                                CType(cNode, XmlElement).SetAttribute("DBPort", adr(1))
                            End If
                        Else
                            CType(cNode, XmlElement).SetAttribute("DBHost", sDataSource)
                        End If
                        sConnStr &= "Data Source=" & sDataSource & ";"
                        sConnStr &= "Initial Catalog=" & sInitialCatalog & ";"
                        If sTrusted_Connection.ToUpper() = "YES" Or _
                           sTrusted_Connection.ToUpper() = "TRUE" Or _
                           sTrusted_Connection.ToUpper() = "SSPI" Or _
                           sIntegratedSecurity.ToUpper() = "YES" Or _
                           sIntegratedSecurity.ToUpper() = "TRUE" Or _
                           sIntegratedSecurity.ToUpper() = "SSPI" Then
                            sConnStr &= "Trusted_Connection=Yes"
                            CType(cNode, XmlElement).SetAttribute("DBUID", String.Empty)
                            CType(cNode, XmlElement).SetAttribute("DBPwd", String.Empty)
                        Else
                            sConnStr &= "User Id=" & sUserId & ";Password=" & sPassword
                            CType(cNode, XmlElement).SetAttribute("DBUID", sUserId)
                            CType(cNode, XmlElement).SetAttribute("DBPwd", sPassword)
                        End If
                        ' The string is rebuilt from the original DBConnstr snapshot, not from any
                        ' value written earlier in this pass.
                        CType(cNode, XmlElement).SetAttribute("DBConnstr", sConnStr)
                    End If
                End If

                '1.2 upgrade to 1.3
                If m_SourceIntVer < 11 And m_TargetIntVer >= 11 And m_TargetProduct = "ASPX" Then
                    ' create system dsn and use the odbc driver
                    If CType(cNode, XmlElement).GetAttribute("DBType").ToUpper() = "ACCESS" Then
                        ' Get the DSN
                        Dim sDSN As String = CType(cNode, XmlElement).GetAttribute("DBName")
                        ' The DSN name is the database file name without its extension: DBName
                        ' "C:\data\sales.mdb" gives "sales".
                        sDSN = Path.GetFileNameWithoutExtension(sDSN)
                        Dim sSystemDSN As String = sDSN
                        ' Path and credentials are read from the current element, so they include
                        ' values the version 9 block may have just written.
                        Dim sDBPhyPath As String = CType(cNode, XmlElement).GetAttribute("DBPhyPath")
                        Dim sDBUID As String = CType(cNode, XmlElement).GetAttribute("DBUID")
                        Dim sDBPwd As String = CType(cNode, XmlElement).GetAttribute("DBPwd")

                        ' Ask user to create System DSN
                        Dim sText1 As String = "create the system DSN '" & sSystemDSN & "'"
                        Dim sText2 As String = sText1 & " for the Microsoft Access database '" & sDBPhyPath & "'"
                        Dim sText3 As String = "ASP.NET Core app uses ODBC for Microsoft Access, please create or select system DSN and then click Tools -> Synchronize to update connection info."
                        ' Create system DSN if the database file exists
                        If File.Exists(sDBPhyPath) Then
                            ' The modal prompt appears once for each ACCESS entry and halts the
                            ' conversion until the user answers.
                            If MessageBox.Show("ASP.NET Core app uses ODBC for Microsoft Access. Do you want to " & sText2 & " now?", "Create system DSN", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                ' An empty or null return from AddSystemDSN means success; any
                                ' other text is shown to the user as the reason for failure.
                                Dim sError As String = AddSystemDSN(sSystemDSN, sDBPhyPath, sDBUID, sDBPwd)
                                If Not String.IsNullOrEmpty(sError) Then
                                    MessageBox.Show("Unable to create system DSN '" & sSystemDSN & "'. " & sError & "." & vbCrLf & vbCrLf & sText3 & " Alternatively please open ASP.NET Maker with 'Run as administrator' and try again.", "Create system DSN failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Else
                                    MessageBox.Show("System DSN '" & sSystemDSN & "' is created for the Microsoft Access database '" & sDBPhyPath & "'.", "Create system DSN success", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    ' The physical path is cleared only after the DSN is created.
                                    ' On refusal, failure or a missing file it is kept, so the
                                    ' path stays on record for creating the DSN by hand.
                                    sDBPhyPath = String.Empty
                                End If
                            Else
                                ' A refusal still falls through to the rewrite below, so the entry
                                ' becomes ODBC whether or not the DSN exists.
                                MessageBox.Show("System DSN '" & sSystemDSN & "' is not created." & vbCrLf & vbCrLf & sText3, "System DSN not created", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            End If
                        Else
                            MessageBox.Show("Microsoft Access database '" & sDBPhyPath & "' does not exist." & vbCrLf & vbCrLf & sText3, "Database not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                        ' Set database connection info
                        Dim sConnStr As String = "DSN=" & sSystemDSN & ";UID=" & sDBUID & ";PWD=" & sDBPwd
                        ' The credentials read above go into the ODBC string, e.g.
                        ' "DSN=sales;UID=;PWD=" when none are stored; they survive only there,
                        ' because DBUID and DBPwd are blanked below.
                        CType(cNode, XmlElement).SetAttribute("DBName", sDSN)
                        CType(cNode, XmlElement).SetAttribute("DBType", "ODBC")
                        CType(cNode, XmlElement).SetAttribute("DBDBMSName", "ACCESS")
                        ' File-path settings are reset because the ODBC entry reaches the database
                        ' through the DSN rather than a path.
                        CType(cNode, XmlElement).SetAttribute("DBPath", String.Empty)
                        CType(cNode, XmlElement).SetAttribute("DBUseServerMapPath", "0")
                        CType(cNode, XmlElement).SetAttribute("DBPhyPath", sDBPhyPath)
                        CType(cNode, XmlElement).SetAttribute("DBUID", String.Empty)
                        CType(cNode, XmlElement).SetAttribute("DBPwd", String.Empty)
                        CType(cNode, XmlElement).SetAttribute("DBConnstr", sConnStr)
                        CType(cNode, XmlElement).SetAttribute("DBADOVer", String.Empty)
                    End If
                End If

                '1.11 to 1.12
                If m_SourceIntVer < 13 And m_TargetIntVer >= 13 And m_TargetProduct = "PHP" Then
                    ' The method test ignores case under Option Compare Text, but the Contains and
                    ' Replace calls below are case-sensitive.
                    Dim sConnectionMethod As String = CType(cNode, XmlElement).GetAttribute("DBConnectionMethod")
                    Dim sURL As String = CType(cNode, XmlElement).GetAttribute("DBURL")
                    If sConnectionMethod = "URL" AndAlso Not String.IsNullOrEmpty(sURL) Then  'Replace phpmaker.php with tunnel.php
                        ' The old script name is swapped for tunnel.php in place, and a notice is
                        ' shown each time an entry is changed.
                        If sURL.Contains("phpmaker.php") Then
                            sURL = sURL.Replace("phpmaker.php", "tunnel.php")
                            MessageBox.Show("The script phpmaker.php has been replaced by tunnel.php, please upload tunnel.php, update your connection URL(s) and then synchronize your project with the database(s).", "phpmaker.php has been replaced by tunnel.php", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ElseIf Not sURL.Contains("tunnel.php") Then
                            ' A URL that names neither script is cleared rather than kept.
                            sURL = ""
                        End If
                        CType(cNode, XmlElement).SetAttribute("DBURL", sURL)
                    Else
                        ' Entries not using the URL method, or with an empty URL, always end up
                        ' with an empty DBURL.
                        CType(cNode, XmlElement).SetAttribute("DBURL", "")
                    End If
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the value stored under key as text, or an empty string when the key is absent. The
    ''' callers can therefore call ToUpper and concatenate without null checks.
    ''' </summary>
    Private Function GetConnStrValue(builder As DbConnectionStringBuilder, key As String) As String
        Dim objValue As Object = String.Empty
        Try
            ' On a miss, TryGetValue returns False and the empty string is returned below.
            If builder.TryGetValue(key, objValue) Then
                Return Convert.ToString(objValue)
            End If
            Return String.Empty
        Catch ex As ArgumentNullException
            ' TryGetValue throws this only for a null key; the empty string keeps a failed lookup
            ' from stopping the upgrade.
            Return String.Empty
        End Try
    End Function

End Class
End Namespace
