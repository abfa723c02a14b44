/*
 * Upgrades the database settings of a project from one product version or target product to
 * another, and supplies helpers the conversion uses. The helpers find extension XML files in
 * folders named in the registry, map string-function names between products, fetch code snippets
 * from a code-base XML file and comment out code. ProcessDBNode walks the database and
 * linkdatabase children of a node and applies a chain of rewrites gated on m_SourceIntVer,
 * m_TargetIntVer, m_TargetPrdType and m_TargetProduct, which must be set before it runs.
 * Connection strings pass through GetConnStrValue and SetConnStrValue, which wrap
 * DbConnectionStringBuilder so missing keys read as empty strings and rejected keys are ignored.
 * LoadCodeBase keeps the parsed code-base document in oCodeBase, loaded once behind
 * bCodeBaseLoaded.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Runtime;
using System.Windows.Forms;
using System.Xml;
using Newtonsoft.Json;

namespace pelleno.DraraRel
{
	public partial class Converter
	{
        /// <summary>
        /// Flag whether the extension file exist at registry folder or default extension folder.
        /// </summary>
        /// <param name="extensionName"></param>
        /// <param name="xmlFile"></param>
        /// <returns></returns>
        private bool ExtensionFileExist(string extensionName, string xmlFile)
        {
            // Every lookup below reads this one registry key; only the value name held in
            // regValue3 changes between branches.
            string HKEY_CURRENT_USER = "HKCU",
                subKey3 = @"Software\" + p_prodname + @"\" + p_ver + @"\Extensions",
                regValue3 = @"SourceFolder";
            string regValue3Folder;
            // Versions 14 and up keep extensions in per-product subfolders of one
            // ExtensionsFolder, tried under two prefixes. Older versions read the extension folder
            // directly from SourceFolder, plus SourceFolder2 for product type 2, and never use
            // extensionName.
            if (m_TargetIntVer >= 14)
            {
                regValue3 = @"ExtensionsFolder";
                regValue3Folder = LoadRegValue(HKEY_CURRENT_USER, subKey3, regValue3);
                {
                    string regValue3SubFolder, extName = extensionName;
                    // Only the segment after the first slash is kept, so "scope/MyExt" becomes
                    // "MyExt" and then "myext" in the path; any segments after a second slash are
                    // dropped.
                    if (extName.Contains("/")) extName = extName.Split('/')[1];
                    // Any product other than ASPX, compared case-insensitively, gets the PHP
                    // prefix.
                    string projectPrefix = (string.Compare(m_TargetProduct, "ASPX", true) == 0) ? "@aspnetmaker" : "@phpmaker";
                    regValue3SubFolder = projectPrefix + "/" + extName.ToLower();
                    // With no registry value both checks are skipped and the method falls through
                    // to false.
                    if (!string.IsNullOrEmpty(regValue3Folder))
                    {
                        string regValue3FolderPath = Path.Combine(regValue3Folder, regValue3SubFolder);
                        string xmlFilePath = Path.Combine(regValue3FolderPath, xmlFile);
                        if (Directory.Exists(regValue3FolderPath) && File.Exists(xmlFilePath))
                            return true;
                    }
                    // The second try adds a versioned prefix: with p_ver "24" it becomes
                    // "@phpmaker2024" or "@aspnetmaker2024". The first folder that holds xmlFile
                    // wins.
                    projectPrefix = (string.Compare(m_TargetProduct, "ASPX", true) == 0) ? "@aspnetmaker20" + p_ver : "@phpmaker20" + p_ver;
                    regValue3SubFolder = projectPrefix + "/" + extName.ToLower();
                    if (!string.IsNullOrEmpty(regValue3Folder))
                    {
                        string regValue3FolderPath = Path.Combine(regValue3Folder, regValue3SubFolder);
                        string xmlFilePath = Path.Combine(regValue3FolderPath, xmlFile);
                        if (Directory.Exists(regValue3FolderPath) && File.Exists(xmlFilePath))
                            return true;
                    }
                }
            }
            else
            {   // version < 14
                // Load one
                regValue3Folder = LoadRegValue(HKEY_CURRENT_USER, subKey3, regValue3);
                // Here the XML file must sit directly in the folder named by the registry value,
                // not in a subfolder per extension.
                if (!string.IsNullOrEmpty(regValue3Folder) && Directory.Exists(regValue3Folder) && File.Exists(regValue3Folder + "\\" + xmlFile))
                {   // found
                    return true;
                }

                // Load two
                if (m_TargetPrdType == 2)
                {
                    // Product type 2 has a second source-folder value, tried only when the first
                    // gave no match.
                    regValue3 = @"SourceFolder2";
                    regValue3Folder = LoadRegValue(HKEY_CURRENT_USER, subKey3, regValue3);
                    if (!string.IsNullOrEmpty(regValue3Folder) && Directory.Exists(regValue3Folder) && File.Exists(regValue3Folder + "\\" + xmlFile))
                    {   // found
                        return true;
                    }
                }
            }
            // Reached when no candidate folder exists or none holds xmlFile, including when every
            // registry value is empty.
            return false;
        }

        /// <summary>
        /// Get the default extensions root folder from registry
        /// </summary>
        /// <returns></returns>
        private string GetDefaultExtensions()
        {
            string HKEY_CURRENT_USER = "HKCU", subKey3 = @"Software\" + p_prodname + @"\" + p_ver + @"\Extensions";
            // Passes null as the value name instead of a named value, so the result is whatever
            // LoadRegValue returns for that case under the Extensions key.
            return LoadRegValue(HKEY_CURRENT_USER, subKey3, null);
        }

        /// <summary>
        /// Convert string functions
        /// </summary>
        /// <param name="fn">String function</param>
        /// <param name="src">Source Product Code</param>
        /// <param name="target">Target Product Code</param>
        /// <returns></returns>
		public string ConvertFldStrFunc(string fn, int src, int target)
		{
			// Stays empty when src and target are in range but fn is not found in the source row,
			// so an unknown name yields "" rather than fn.
			string convertFldStrFunc = "";
			if (string.IsNullOrEmpty(fn))
				return "";

            // ASPXPRD, PHPPRD, JAVAPRD
            // ASPXPRD
            // PHPPRD
            // JAVAPRD
            string[][] fn_arr = new string[][] {
			new string[] {"", "UCase", "LCase", "", "Server.HtmlEncode", "Server.UrlEncode", "", "Trim", "LTrim", "RTrim"},
			new string[] {"", "strtoupper", "strtolower", "htmlentities", "htmlspecialchars", "urlencode", "rawurlencode", "trim", "ltrim", "rtrim"},
			new string[] {".ToString()", ".ToUpper()", ".ToLower()", "", "", "", "", ".Trim()", "", ""}
			};
			int i;

            // src and target are 1-based row numbers, valid from 1 to 3 because GetUpperBound(0)
            // is 2; if either is outside that range, fn is returned unchanged. Columns line up
            // across rows, so one column holds the matching function for each product.
            if ((src >= 1 & src <= fn_arr.GetUpperBound(0) + 1) & (target >= 1 & target <= fn_arr.GetUpperBound(0) + 1))
            {
                for (i = 0; i <= fn_arr[src - 1].GetUpperBound(0); i = i + 1)
                {
                    // The match ignores case, and empty cells never match because fn was checked
                    // to be non-empty. Example: fn "UCase" with src 1 and target 2 finds column 1
                    // and returns "strtoupper"; with target 3 it returns ".ToUpper()".
                    if (string.Compare(fn_arr[src - 1][i].ToLower(), fn.ToLower(), true) == 0)
                    {
                        // The target cell may be empty: "htmlentities" from row 2 to row 1 returns
                        // "" because column 3 of the first row is blank.
                        return fn_arr[target - 1][i];

                    }
                }
            }
            else
            {   // use default
                convertFldStrFunc = fn;
            }

            return convertFldStrFunc;
        }

        /// <summary>
        /// Load code base
        /// </summary>
        /// <param name="ScriptType"></param>
        /// <param name="ScriptCodeType"></param>
        /// <param name="ScriptName"></param>
        /// <returns></returns>
        public string LoadCodeBase(ref string ScriptType, ref string ScriptCodeType, ref string ScriptName)
		{
			string LoadCodeBase = "";
            string filename, xml, s;

            // Any failure is caught below and yields an empty string. This covers a missing or
            // unreadable code-base file, a document with no root element, and a matched code
            // element with no child nodes.
            try
            {
                filename = "";
                xml = "";

                // Load code base
                if (!bCodeBaseLoaded)
                {
                    // The code-base file path comes from the General/CodeBase setting read through
                    // LoadRegistry.
                    filename = LoadRegistry("General", "CodeBase");
                    oCodeBase = new XmlDocument();
                    oCodeBase.Load(filename);
                    // Set only after Load succeeds, so a failed load is retried on the next call,
                    // while a loaded document is reused by later calls.
                    bCodeBaseLoaded = true;
                }

                // Search xml code match attributes: ScriptType, CodeType, Name
                foreach (XmlNode node in oCodeBase.DocumentElement.ChildNodes)
                {
                    // Only children named code are considered; other child nodes, such as
                    // comments, have other names and are skipped.
                    if (string.Compare(node.Name.ToLower(), "code", true) == 0)
                    {
                        var scriptType = ((XmlElement)node).GetAttribute("ScriptType");
                        var codeType = ((XmlElement)node).GetAttribute("CodeType");
                        var name = ((XmlElement)node).GetAttribute("Name");
                        var language = ((XmlElement)node).GetAttribute("Language");
                        // ScriptType, CodeType and Name must all match, ignoring case, and a
                        // missing attribute reads as empty. When the target language is Java, the
                        // element must also have Language "C#"; for other languages Language is
                        // ignored.
                        if (string.Compare(scriptType.ToLower(), ScriptType.ToLower(), true) == 0 & string.Compare(codeType.ToLower(), ScriptCodeType.ToLower(), true) == 0 & string.Compare(name.ToLower(), ScriptName.ToLower(), true) == 0
                            && (m_TargetLangType != (int)ReportingLanguage.Java || (m_TargetLangType == (int)ReportingLanguage.Java && string.Compare(language, "C#", true) == 0) ))
                        {   // CodeType, Name matched ...
                            // The snippet is the text of the first child node of the first
                            // matching element; later matches are never seen.
                            xml = node.ChildNodes[0].InnerText;
                            break;
                        }
                    }
                }

                // xml is still empty here when no element matched.
                LoadCodeBase = xml;
            }
            catch (System.Exception ex)
            {
                s = ex.Message;
            }

            return LoadCodeBase;
        }

        /// <summary>
        /// Comment codes
        /// </summary>
        /// <param name="ScriptCodes"></param>
        /// <returns></returns>
        public string CommentCodes(string ScriptCodes)
        {
            string msg_start, msg_end;
            string comment;
            // C# and Java targets get // line comments; every other language type gets apostrophe
            // comments.
            if (m_TargetLangType == (int)ReportingLanguage.Csharp || m_TargetLangType == (int)ReportingLanguage.Java)
            {
                comment = "//*** ";
                msg_start = "//*** (Start original codes)";
                msg_end = "//*** (End original codes)";
            }
            else
            {
                comment = "'*** ";
                msg_start = "'*** (Start original codes)";
                msg_end = "'*** (End original codes)";
            }
            return msg_start + "\n" + comment + ScriptCodes.Replace("\n", "\n" + comment) + "\n" + msg_end + "\n";
        }

        /// <summary>
        /// ProcessDBNode cleanup some XML attribute
        /// </summary>
        /// <param name="oNode"></param>
        private void ProcessDBNode(ref XmlElement oNode)
		{
			string nodeName = "";
            // Only direct children of oNode are visited, and only those named database or
            // linkdatabase are changed. The blocks below run in order on each one. Apart from the
            // legacy-driver rename, each block needs a source version below and a target version
            // at or above the version it handles, so settings already past that version are left
            // alone.
            foreach (XmlNode node in oNode.ChildNodes)
            {
                nodeName = node.Name.ToLower();
                if (string.Compare(nodeName, "database", true) == 0 | string.Compare(nodeName, "linkdatabase", true) == 0)
                {
                    // These are the attribute values as loaded; a missing attribute reads as an
                    // empty string.
                    string dbType = ((XmlElement)node).GetAttribute("DBType");
                    string dbDBMSName = ((XmlElement)node).GetAttribute("DBDBMSName");
                    string dbConnstr = ((XmlElement)node).GetAttribute("DBConnstr");
                    // v9 removed legacy DB driver
                    if (
                        string.Compare(dbDBMSName, "e.World DB Driver", true) == 0)
                    {
                        ((XmlElement)node).SetAttribute("DBDBMSName", dbType);
                    }

                    // v6 Blank DBSchema
                    if (m_SourceIntVer < 6 & m_TargetIntVer >= 6 & (m_TargetPrdType == 1 | m_TargetPrdType == 2))
                    {
                        // DBType is matched by prefix after upper-casing, so any value that starts
                        // with Microsoft SQL Server qualifies.
                        if (dbType.ToUpper().StartsWith("MICROSOFT SQL SERVER"))
                            ((XmlElement)node).SetAttribute("DBSchema", "");
                    }

                    // v9 ConnectionString -> Microsoft SQL Server
                    // v9 DBID = DB
                    if (m_SourceIntVer < 9 & m_TargetIntVer >= 9 & (m_TargetPrdType == 1 | m_TargetPrdType == 2))
                    {
                        // Collapses every SQL Server DBType variant to the exact name "Microsoft
                        // SQL Server".
                        if (dbType.ToUpper().StartsWith("MICROSOFT SQL SERVER"))
                            ((XmlElement)node).SetAttribute("DBType", "Microsoft SQL Server");
                        // Only the main database gets DBID "DB"; linkdatabase elements keep their
                        // own DBID.
                        if (string.Compare(nodeName, "database", true) == 0)
                            ((XmlElement)node).SetAttribute("DBID", "DB");
                    }

                    // v9 CONNECTIONSTRING
                    if (m_SourceIntVer < 9 & m_TargetIntVer >= 9 & (m_TargetPrdType == 1 | m_TargetPrdType == 2))
                        if (dbType.ToUpper().StartsWith("CONNECTIONSTRING"))
                        {   // Trusted_Connection=Yes;Integrated Security=SSPI;Persist Security Info=False;Initial Catalog=Northwind;Data Source=DC1\DB2016
                            // Earlier blocks only change attributes; this one also rewrites
                            // DBConnstr. dbType and dbConnstr were read once before any of them
                            // ran, so the later blocks test the values from the file as loaded,
                            // except the Access block, which reads the current DBType.
                            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
                            // Setting ConnectionString parses the stored string; a string the
                            // builder cannot parse throws out of ProcessDBNode, since nothing here
                            // catches it.
                            builder.ConnectionString = dbConnstr;
                            // Keys that are absent come back as empty strings from
                            // GetConnStrValue, so the concatenations below never meet null.
                            var prov = GetConnStrValue(builder, "Provider");
                            var trust = GetConnStrValue(builder, "Trusted_Connection");
                            var sspi = GetConnStrValue(builder, "Integrated Security");
                            var persist = GetConnStrValue(builder, "Persist Security Info");
                            var catalog = GetConnStrValue(builder, "Initial Catalog");
                            var datasrc = GetConnStrValue(builder, "Data Source");
                            var uid = GetConnStrValue(builder, "User Id");
                            var pwd = GetConnStrValue(builder, "Password");

                            //--- SQL Client
                            string connstr1 = "Provider=" + prov + ";";
                            // Only SQL Native Client providers are rebuilt as SQL Server here; Jet
                            // and ACE are mapped to Access below, and any other provider leaves
                            // the node as it was.
                            if (prov.ToUpper().StartsWith("SQLNCLI"))
                            {
                                connstr1 += "Persist Security Info=" + persist + ";";
                                ((XmlElement)node).SetAttribute("DBType", "Microsoft SQL Server");
                                ((XmlElement)node).SetAttribute("DBDBMSName", "Microsoft SQL Server");
                                // Data Source in "host,port" form is split at the comma, so
                                // "srv,1433" gives DBHost "srv" and DBPort "1433". Without a comma
                                // the whole value becomes the host and DBPort is not touched.
                                if (datasrc.Contains(","))
                                {
                                    var tmps = datasrc.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);
                                    if (tmps.Length >= 1) ((XmlElement)node).SetAttribute("DBHost", tmps[0]);
                                    if (tmps.Length >= 2) ((XmlElement)node).SetAttribute("DBPort", tmps[1]);
                                }
                                else
                                {
                                    ((XmlElement)node).SetAttribute("DBHost", datasrc);
                                }
                                connstr1 += "Data Source=" + datasrc + ";";
                                connstr1 += "Initial Catalog=" + catalog + ";";
                                // If either key is yes, true or sspi, in any case, Windows
                                // authentication is chosen and the credential attributes are
                                // blanked. The trusted form ends without a trailing semicolon.
                                if (string.Compare(trust.ToUpper(), "YES", true) == 0 | string.Compare(trust.ToUpper(), "TRUE", true) == 0 | string.Compare(trust.ToUpper(), "SSPI", true) == 0
                                    | string.Compare(sspi.ToUpper(), "YES", true) == 0 | string.Compare(sspi.ToUpper(), "TRUE", true) == 0 | string.Compare(sspi.ToUpper(), "SSPI", true) == 0)
                                {
                                    connstr1 += "Trusted_Connection=Yes";
                                    ((XmlElement)node).SetAttribute("DBUID", string.Empty);
                                    ((XmlElement)node).SetAttribute("DBPwd", string.Empty);
                                }
                                else
                                {
                                    // For SQL authentication the parsed user id and password go
                                    // into both the new connection string and DBUID/DBPwd.
                                    connstr1 += "User Id=" + uid + ";Password=" + pwd;
                                    ((XmlElement)node).SetAttribute("DBUID", uid);
                                    ((XmlElement)node).SetAttribute("DBPwd", pwd);
                                }
                                ((XmlElement)node).SetAttribute("DBConnstr", connstr1);
                            }

                            //--- Microsoft.Jet.OLEDB (32-bit)
                            if (prov.ToUpper().StartsWith("MICROSOFT.JET.OLEDB"))
                            {
                                ((XmlElement)node).SetAttribute("DBType", "ACCESS");
                                ((XmlElement)node).SetAttribute("DBDBMSName", "ACCESS");
                                ((XmlElement)node).SetAttribute("DBName", Path.GetFileName(datasrc));
                                ((XmlElement)node).SetAttribute("DBPhyPath", datasrc);
                                // The password comes from the Jet-specific key, not the generic
                                // Password read above, and an empty value leaves DBPwd as it was.
                                // DBConnstr is not rewritten for Access providers.
                                pwd = GetConnStrValue(builder, "Jet OLEDB:Database Password");
                                if (!string.IsNullOrEmpty(pwd))
                                    ((XmlElement)node).SetAttribute("DBPwd", pwd);
                            }

                            //--- Microsoft.ACE.OLEDB (64-bit, Office Access 2007)
                            if (prov.ToUpper().StartsWith("MICROSOFT.ACE.OLEDB"))
                            {
                                ((XmlElement)node).SetAttribute("DBType", "ACCESS");
                                ((XmlElement)node).SetAttribute("DBDBMSName", "ACCESS");
                                ((XmlElement)node).SetAttribute("DBName", Path.GetFileName(datasrc));
                                ((XmlElement)node).SetAttribute("DBPhyPath", datasrc);
                                // Same mapping as the Jet provider; the two blocks differ only in
                                // the provider prefix they match.
                                pwd = GetConnStrValue(builder, "Jet OLEDB:Database Password");
                                if (!string.IsNullOrEmpty(pwd))
                                    ((XmlElement)node).SetAttribute("DBPwd", pwd);
                            }
                        }

                    // v11: only for PHP, remove DBType() from MS SQL
                    if (m_SourceIntVer < 11 & m_TargetIntVer >= 11 & string.Compare(m_TargetProduct, "PHP", true) == 0)
                        if (dbType.ToUpper().StartsWith("MICROSOFT SQL SERVER") && !string.IsNullOrEmpty(dbConnstr))
                        {   // Trusted_Connection=Yes;Integrated Security=SSPI;Persist Security Info=False;Initial Catalog=Northwind;Data Source=DC1\DB2016
                            // Same rebuild as the SQL Native Client case above, but for any
                            // provider, and without renaming DBType or DBDBMSName. It runs only
                            // when the loaded DBType was a SQL Server variant and the loaded
                            // DBConnstr was not empty.
                            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
                            builder.ConnectionString = dbConnstr;
                            var prov = GetConnStrValue(builder, "Provider");
                            var trust = GetConnStrValue(builder, "Trusted_Connection");
                            var sspi = GetConnStrValue(builder, "Integrated Security");
                            var persist = GetConnStrValue(builder, "Persist Security Info");
                            var catalog = GetConnStrValue(builder, "Initial Catalog");
                            var datasrc = GetConnStrValue(builder, "Data Source");
                            var uid = GetConnStrValue(builder, "User Id");
                            var pwd = GetConnStrValue(builder, "Password");

                            //--- SQL Client
                            string connstr1 = "Provider=" + prov + ";";
                            connstr1 += "Persist Security Info=" + persist + ";";
                            // Same host and port split as in the block above.
                            if (datasrc.Contains(","))
                            {
                                var tmps = datasrc.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);
                                if (tmps.Length >= 1) ((XmlElement)node).SetAttribute("DBHost", tmps[0]);
                                if (tmps.Length >= 2) ((XmlElement)node).SetAttribute("DBPort", tmps[1]);
                            }
                            else
                            {
                                ((XmlElement)node).SetAttribute("DBHost", datasrc);
                            }
                            connstr1 += "Data Source=" + datasrc + ";";
                            connstr1 += "Initial Catalog=" + catalog + ";";
                            if (string.Compare(trust.ToUpper(), "YES", true) == 0 | string.Compare(trust.ToUpper(), "TRUE", true) == 0 | string.Compare(trust.ToUpper(), "SSPI", true) == 0
                                | string.Compare(sspi.ToUpper(), "YES", true) == 0 | string.Compare(sspi.ToUpper(), "TRUE", true) == 0 | string.Compare(sspi.ToUpper(), "SSPI", true) == 0)
                            {
                                connstr1 += "Trusted_Connection=Yes";
                                ((XmlElement)node).SetAttribute("DBUID", string.Empty);
                                ((XmlElement)node).SetAttribute("DBPwd", string.Empty);
                            }
                            else
                            {
                                connstr1 += "User Id=" + uid + ";Password=" + pwd;
                                ((XmlElement)node).SetAttribute("DBUID", uid);
                                ((XmlElement)node).SetAttribute("DBPwd", pwd);
                            }
                            ((XmlElement)node).SetAttribute("DBConnstr", connstr1);

                        }

                    // ASPX Microsoft Access -> ODBC
                    if (m_SourceIntVer < 11 & m_TargetIntVer >= 11 & string.Compare(m_TargetProduct, "ASPX", true) == 0)
                        if (string.Compare(((XmlElement)node).GetAttribute("DBType").ToUpper(), "ACCESS", true) == 0)
                        {   // mydb;C:\Work\mydb.mdb;admin;123
                            // The DSN name is the database file name without its extension, so
                            // DBName "mydb.mdb" gives "mydb".
                            var dsn = ((XmlElement)node).GetAttribute("DBName");
                            dsn = Path.GetFileNameWithoutExtension(dsn);
                            string dsn_orig = dsn;
                            var phypath = ((XmlElement)node).GetAttribute("DBPhyPath");
                            var uid = ((XmlElement)node).GetAttribute("DBUID");
                            var pwd = ((XmlElement)node).GetAttribute("DBPwd");

                            // Ask the user to create the DSN
                            string s1 = @"create the system DSN '" + dsn + @"'";
                            string s2 = s1 + @" for the Microsoft Access database '" + phypath + @"'";
                            string sExtra = @"ASP.NET Core app uses ODBC for Microsoft Access, please create or select system DSN and then click Tools -> Synchronize to update connection info.";
                            // The dialog is offered only when the database file exists, but every
                            // outcome still converts the node to ODBC below.
                            if (File.Exists(phypath))
                            {
                                DialogResult ok = MessageBox.Show("ASP.NET Core app uses ODBC for Microsoft Access. Do you want to " + s2 + " now?", "Create system DSN", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                                if (ok == DialogResult.Yes)
                                {
                                    // AddSystemDSN returns an empty string on success and an error
                                    // message otherwise.
                                    string s = AddSystemDSN(dsn, phypath, uid, pwd);
                                    if (!string.IsNullOrEmpty(s))
                                        MessageBox.Show(@"Unable to create system DSN '" + dsn + "'. " + s + ".\r\n\r\n" + sExtra + @" Alternatively please open ASP.NET Maker with 'Run as administrator' and try again.", "Create system DSN failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    else
                                    {
                                        MessageBox.Show(@"System DSN '" + dsn + @"' is created for the Microsoft Access database '" + phypath + @"'.", @"Create system DSN success", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                        // DBPhyPath is cleared only after a DSN is created; in
                                        // every other outcome the physical path is kept.
                                        phypath = string.Empty;
                                    }
                                }
                                else
                                {
                                    MessageBox.Show(@"System DSN '" + dsn + "' is not created.\r\n\r\n" + sExtra, @"System DSN not created", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                }
                            }
                            else
                            {
                                MessageBox.Show(@"Microsoft Access database '" + phypath + "' does not exist.\r\n\r\n" + sExtra, "Database not found", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }

                            // Update connection string with system DSN
                            string connstr1 = "DSN=" + dsn + ";UID=" + uid + ";PWD=" + pwd;

                            ((XmlElement)node).SetAttribute("DBName", dsn);
                            ((XmlElement)node).SetAttribute("DBType", "ODBC");
                            ((XmlElement)node).SetAttribute("DBDBMSName", "ACCESS");
                            ((XmlElement)node).SetAttribute("DBPath", string.Empty);
                            ((XmlElement)node).SetAttribute("DBUseServerMapPath", "0");
                            ((XmlElement)node).SetAttribute("DBPhyPath", phypath);
                            ((XmlElement)node).SetAttribute("DBUID", string.Empty);
                            ((XmlElement)node).SetAttribute("DBPwd", string.Empty);
                            ((XmlElement)node).SetAttribute("DBConnstr", connstr1);
                            ((XmlElement)node).SetAttribute("DBADOVer", string.Empty);
                        }

                    // v13: URL server script "phpmaker.php" changed to "tunnel.php"
                    if (m_SourceIntVer < 13 & m_TargetIntVer >= 13 & string.Compare(m_TargetProduct, "PHP", true) == 0)
                    {   // US -> URL server script has been changed
                        // Only URL connections with a non-empty DBURL keep a URL; for any other
                        // connection method, DBURL is blanked.
                        string connectmethod = ((XmlElement)node).GetAttribute("DBConnectionMethod");
                        string urlserver = ((XmlElement)node).GetAttribute("DBURL");
                        if (string.Compare(connectmethod, "URL", true) == 0 && !string.IsNullOrEmpty(urlserver))
                        {
                            if (urlserver.Contains("phpmaker.php"))
                            {
                                // The old script name is replaced in place and the rest of the URL
                                // is kept. A URL naming neither script is cleared, and one already
                                // naming tunnel.php is kept as it is.
                                urlserver = urlserver.Replace("phpmaker.php", "tunnel.php");
                                MessageBox.Show("The script phpmaker.php has been replaced by tunnel.php, please upload tunnel.php, update your connection URL(s) and then synchronize your project with the database(s).", "phpmaker.php has been replaced by tunnel.php", MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }
                            else if (!urlserver.Contains("tunnel.php"))
                                urlserver = "";
                            ((XmlElement)node).SetAttribute("DBURL", urlserver);
                        }
                        else
                        {
                            ((XmlElement)node).SetAttribute("DBURL", "");
                        }
                    }

                    // v24: MariaDB (PHP) add SSL certificate input
                    if (m_SourceIntVer < 24 & m_TargetIntVer >= 24 & m_TargetPrdType == 1)
                    {
                        // Unlike the earlier blocks, this one re-reads DBConnstr, so it builds on
                        // any rewrite made above for this node. It applies to every database node
                        // of product type 1, whatever its DBType.
                        dbConnstr = ((XmlElement)node).GetAttribute("DBConnstr");
                        DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
                        builder.ConnectionString = dbConnstr;
                        var attrDBSslCaCert = ((XmlElement)node).GetAttribute("DBSslCaCert");
                        var attrDBSslCert = ((XmlElement)node).GetAttribute("DBSslCert");
                        var attrDBSslCipherList = ((XmlElement)node).GetAttribute("DBSslCipherList");
                        var attrDBSslKey = ((XmlElement)node).GetAttribute("DBSslKey");
                        var attrDBSslMode = ((XmlElement)node).GetAttribute("DBSslMode");
                        // Each SSL attribute is added only when it is non-empty; an empty
                        // attribute leaves any key already in the connection string in place.
                        if (!string.IsNullOrEmpty(attrDBSslCaCert)) SetConnStrValue(ref builder, "SSL CA Cert", attrDBSslCaCert);
                        if (!string.IsNullOrEmpty(attrDBSslCert)) SetConnStrValue(ref builder, "SSL Cert", attrDBSslCert);
                        if (!string.IsNullOrEmpty(attrDBSslCipherList)) SetConnStrValue(ref builder, "SSL Cipher List", attrDBSslCipherList);
                        if (!string.IsNullOrEmpty(attrDBSslKey)) SetConnStrValue(ref builder, "SSL Key", attrDBSslKey);
                        if (!string.IsNullOrEmpty(attrDBSslMode)) SetConnStrValue(ref builder, "SSLMode", attrDBSslMode);
                        ((XmlElement)node).SetAttribute("DBConnstr", builder.ToString());
                    }
                }
            }
        }

        /// <summary>
        /// Get string value from DbConnectionStringBuilder
        /// </summary>
        /// <param name="builder"></param>
        /// <param name="key"></param>
        /// <returns>string</returns>
        private string GetConnStrValue(DbConnectionStringBuilder builder, string key)
		{
			try
			{
				object val = string.Empty;
				// DbConnectionStringBuilder matches keys case-insensitively, so "user id" in the
				// stored string still matches "User Id"; a missing key gives an empty string.
				if (builder.TryGetValue(key, out val))
					return Convert.ToString(val);
				else
					return string.Empty;
			}
			catch (ArgumentNullException ex)
			{
				// A null key makes TryGetValue throw ArgumentNullException, which is mapped to an
				// empty string; other exceptions are not caught here.
				return string.Empty;
			}
		}

        /// <summary>
        /// Set string value to DbConnectionStringBuilder
        /// </summary>
        /// <param name="builder"></param>
        /// <param name="key"></param>
        /// <param name="val"></param>
		private void SetConnStrValue(ref DbConnectionStringBuilder builder, string key, string val)
		{
			object oldval = string.Empty;
			try
			{
				// Any exception, such as a rejected key or value, is swallowed, and the builder is
				// left without that entry. The caller's builder is updated in place.
				builder.Add(key, val);
			}
			catch (System.Exception)
			{
			}
		}
	}
}
