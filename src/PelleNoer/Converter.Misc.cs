/*
 * Upgrades one project XML element in place so that it matches a newer target version. The
 * decision rests on the source and target version numbers, the target product code and product
 * type held in fields. Nearly every block is guarded by a source-below-N and target-at-least-N
 * test, so a jump across several versions runs each intermediate step in file order, and later
 * steps can overwrite earlier ones. Examples are TargetFramework and the LoginOption value that
 * the RememberMe step reads. The method edits three things: attributes on the element, the JSON
 * property list in its properties child, and field elements nested under database and table
 * children. Values gathered before the property loop are read after it, so these scans must stay
 * ahead of it: the security table and field names, the password flags, and the Access/Oracle
 * count.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Data.SqlClient;
using CADIR = pelleno.PelleNoer.AttritanDir;
using CCONS = pelleno.PelleNoer.COMMONCONSTANTS;
using CEXP = pelleno.PelleNoer.ExpressionServices;
using CND = pelleno.PelleNoer.CmnDataStructures;
using CNDM = pelleno.PelleNoer.CmnDataManipulation;
using CSEC = pelleno.PelleNoer.MainSecurityServices;
using EW = pelleno.PelleNoer.ExpressionWrapperServices;
using EWCONN = pelleno.PelleNoer.ConnectionWrapper;
using EWCMD = pelleno.PelleNoer.CommandWrapper;
using EWPARM = pelleno.PelleNoer.ParameterWrapper;
using System.Xml;
using RuSecurity;
using Newtonsoft.Json;
namespace pelleno.PelleNoer
{
	public partial class Converter
	{
        /// <summary>
        /// Mutates ProjNode directly and returns nothing. Version blocks run in ascending order
        /// within each group: first attribute moves, then JSON property edits inside the properties
        /// child, then a second series of attribute moves. A block with no upgrade-flag check runs
        /// whenever the version range and product match, even when m_UpgradeRequired or
        /// m_AllowUpgrade is false.
        /// </summary>
        private void ProcessMisc(ref XmlElement ProjNode)
        {
            // Runs before any version test, so every call blanks OtherGenList whatever the
            // versions or product.
            ProjNode.SetAttribute("OtherGenList", String.Empty);

            // Search Panel Collapse
            if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 5 && m_TargetIntVer >= 5 && (String.Compare(m_TargetProduct, "PHR", true) == 0 || String.Compare(m_TargetProduct, "ASR", true) == 0 || String.Compare(m_TargetProduct, "ASRX", true) == 0))
            {
                // GetAttribute returns an empty string for a missing attribute, so an absent
                // FilterPanelOption falls to the else branch and gives "0".
                string panelOption = ProjNode.GetAttribute("FilterPanelOption");
                string searchPanelCollapsed;
                // Maps the old option to a flag: "1" or "3" becomes "1"; "2", empty or anything
                // else becomes "0". FilterPanelOption is then removed, so the step cannot map the
                // value a second time.
                if (String.Compare(panelOption, "1", true) == 0 || String.Compare(panelOption, "3", true) == 0)
                    searchPanelCollapsed = "1";
                else
                    searchPanelCollapsed = "0";
                ProjNode.SetAttribute("SearchPanelCollapsed", searchPanelCollapsed);
                ProjNode.RemoveAttribute("FilterPanelOption");
            }

            // jQuery and YUI Addin Files
            if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 5 && m_TargetIntVer >= 5 && (String.Compare(m_TargetProduct, "PHR", true) == 0 || String.Compare(m_TargetProduct, "ASR", true) == 0 || String.Compare(m_TargetProduct, "ASRX", true) == 0)
                || m_AllowUpgrade && (m_TargetMjVer > 9 || m_TargetMjVer == 9 && m_TargetMnVer >= 1) && String.Compare(m_TargetProduct, "PHP", true) == 0
                || m_AllowUpgrade && (m_TargetMjVer > 10 || m_TargetMjVer == 10 && m_TargetMnVer >= 1) && String.Compare(m_TargetProduct, "ASP", true) == 0)
            {
                // This block has three alternative conditions. The first is the same source and
                // target range check as the panel step. The other two test only the target major
                // and minor version, for example 9.1 or later for one product and 10.1 or later
                // for another, with no source-version check.
                string jqueryOption = ProjNode.GetAttribute("LocaljQueryFiles");
                string yuiOption = ProjNode.GetAttribute("LocalYUIFiles");
                string yuiJqueryOption = ProjNode.GetAttribute("LocalYUIjQueryFiles");
                // The merge runs only while LocalYUIjQueryFiles is still absent or empty. After a
                // first conversion the combined attribute exists, so repeating the call leaves it
                // alone even though the version-only branches of the condition stay true.
                if (String.IsNullOrEmpty(yuiJqueryOption))
                {
                    // Either old flag being "1" is enough to turn the combined flag on. For
                    // example, LocaljQueryFiles "1" and LocalYUIFiles "0" give LocalYUIjQueryFiles
                    // "1".
                    if (String.Compare(jqueryOption, "1", true) == 0 || String.Compare(yuiOption, "1", true) == 0)
                        ProjNode.SetAttribute("LocalYUIjQueryFiles", "1");
                    else
                        ProjNode.SetAttribute("LocalYUIjQueryFiles", "0");
                    // The two old attributes are dropped only inside the merge branch, so a
                    // project that already has the combined attribute keeps any old ones it still
                    // carries.
                    ProjNode.RemoveAttribute("LocaljQueryFiles");
                    ProjNode.RemoveAttribute("LocalYUIFiles");
                }
            }

            // Upgrade Mobile Menu
            if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 7 && m_TargetIntVer >= 7)
            {
                string mobileMenu = ProjNode.GetAttribute("UseMobileMenu");
                // The value is copied unchanged into UseResponsiveLayout, and the old name is
                // removed. When UseMobileMenu is missing or empty, neither attribute is touched.
                if (!String.IsNullOrEmpty(mobileMenu))
                {
                    ProjNode.SetAttribute("UseResponsiveLayout", mobileMenu);
                    ProjNode.RemoveAttribute("UseMobileMenu");
                }
            }

            // Upgrade ADOdb
            if (m_SourceIntVer < 8 && m_TargetIntVer >= 8 && (String.Compare(m_TargetProduct, "PHP", true) == 0 || String.Compare(m_TargetProduct, "PHR", true) == 0))
            {
                // This step has no upgrade-flag check. UseMysqlt's value moves to UseADOdb; when
                // UseMysqlt is missing or empty, UseADOdb is forced to "0", so the target always
                // gets the attribute.
                string adodbOption = ProjNode.GetAttribute("UseMysqlt");
                if (!String.IsNullOrEmpty(adodbOption))
                {
                    ProjNode.SetAttribute("UseADOdb", adodbOption);
                    ProjNode.RemoveAttribute("UseMysqlt");
                }
                else
                {
                    ProjNode.SetAttribute("UseADOdb", "0");
                }
            }

            // Upgrade View
            if (m_SourceIntVer < 8 && m_TargetIntVer >= 8 && String.Compare(m_TargetProduct, "ASPX", true) == 0)
            {
                string startPage = ProjNode.GetAttribute("StartPage");
                // The suffix test is case-sensitive and culture-based. "Index.cshtml" matches but
                // "Index.CSHTML" does not, and is kept as it is.
                if (!String.IsNullOrEmpty(startPage))
                    if (startPage.EndsWith(".vbhtml") || startPage.EndsWith(".cshtml"))
                    {
                        // Both suffixes are seven characters long. Cutting seven characters strips
                        // exactly the extension, for example "Home/Index.cshtml" becomes
                        // "Home/Index".
                        startPage = startPage.Substring(0, startPage.Length - 7);
                        ProjNode.SetAttribute("StartPage", startPage);
                    }
            }

            // Set Platform in v1 of DBAPP
            if (m_SourceIntVer < 1 && m_TargetIntVer >= 1 && String.Compare(m_TargetProduct, "DBAPP", true) == 0)
                ProjNode.SetAttribute("Platform", "Android");

            // Set OutputNameLCase in v2 of DBAPP
            if (m_SourceIntVer < 2 && m_TargetIntVer >= 2 && String.Compare(m_TargetProduct, "DBAPP", true) == 0)
                ProjNode.SetAttribute("OutputNameLCase", "1");

            // Remove thumbnail properties in v2 of DBAPP
            if (m_SourceIntVer < 2 && m_TargetIntVer >= 2 && String.Compare(m_TargetProduct, "DBAPP", true) == 0)
            {
                ProjNode.RemoveAttribute("ThumbnailWidth");
                ProjNode.RemoveAttribute("ThumbnailHeight");
                ProjNode.RemoveAttribute("ThumbnailWidthView");
                ProjNode.RemoveAttribute("ThumbnailHeightView");
                // The two defaults go through SetProjectProperty rather than SetAttribute, so they
                // are stored by that helper's rules, in the same block that drops the four
                // thumbnail attributes.
                SetProjectProperty(ref ProjNode, "UnalignApkPath", "platforms/android/app/build/outputs/apk/release");
                SetProjectProperty(ref ProjNode, "UnalignApkFile", "app-release-unsigned.apk");
            }

            // Add AutoBrowseURL and move UploadPath for DBAPP v3
            if (m_TargetIntVer >= 3 && String.Compare(m_TargetProduct, "DBAPP", true) == 0)
            {
                // No source-version check guards this block, so AutoBrowseURL is set to an empty
                // string on every conversion to DBAPP 3 or later, even when it already holds a
                // value.
                ProjNode.SetAttribute("AutoBrowseURL", "");
                // UploadPath takes ServerFileFolder before that property is removed, only while
                // the project has it, so a project converted before keeps its UploadPath.
                string uploadPath = GetProjectProperty(ref ProjNode, "ServerFileFolder");
                if (ProjectHasProperty(ref ProjNode, "ServerFileFolder"))
                    ProjNode.SetAttribute("UploadPath", uploadPath);
                RemoveProjectProperty(ref ProjNode, "ServerFileFolder");
            }

            // Move CheckPasswordStrength and GeneratePassword in v10 of RWD and MASTER
            string checkPasswordStrength = "0";
            string generatePassword = "0";
            // Read here, before any later step changes the element. They name the table and field
            // that receive the password-strength and generation flags after the property loop.
            string secTbl = ProjNode.GetAttribute("SecTbl");
            string secPasswdFld = ProjNode.GetAttribute("SecPasswdFld");
            // The attribute values are a first source for the two flags. The properties step below
            // can overwrite them with values from the JSON list when that list has the entries, so
            // the JSON value wins if both exist.
            if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 9 && m_TargetIntVer >= 10 && m_TargetPrdType == 1)
            {
                // GetAttribute yields an empty string when the attribute is missing, so the flag
                // then counts as off in the final "1" checks.
                checkPasswordStrength = ProjNode.GetAttribute("CheckPasswordStrength");
                ProjNode.RemoveAttribute("CheckPasswordStrength");
                generatePassword = ProjNode.GetAttribute("GeneratePassword");
                ProjNode.RemoveAttribute("GeneratePassword");
            }

            // Count Access and Oracle databases
            int accessOrOracle = 0;
            // The total must be known before the properties loop, because the v10 TargetFramework
            // choice reads it. Both database and linkdatabase elements count, matched without
            // regard to case.
            foreach (XmlNode node in ProjNode.ChildNodes)
            {
                if (String.Compare(node.Name.ToLowerInvariant(), "database", true) == 0 || String.Compare(node.Name.ToLowerInvariant(), "linkdatabase", true) == 0)
                {
                    string dbType = ((XmlElement)node).GetAttribute("DBType");
                    // The DBType check ignores case. Two Access databases plus one Oracle link
                    // give 3; only zero versus nonzero matters later.
                    if (String.Compare(dbType.ToLowerInvariant(), "access", true) == 0 || String.Compare(dbType.ToLowerInvariant(), "oracle", true) == 0)
                        accessOrOracle += 1;
                }
            }

            // Migrate project properties
            foreach (XmlNode node in ProjNode.ChildNodes)
            {
                // Only a child named properties is handled. Each matching child runs the full set
                // of property rules independently, and its JSON is rewritten afterwards.
                if (String.Compare(node.Name.ToLower(), "properties", true) == 0)
                {
                    // The element's first child must be a CDATA section holding a JSON array of
                    // property objects; any other first child makes the cast throw and stops the
                    // whole method.
                    string jsonProps = ((XmlCDataSection)node.FirstChild).Data;
                    // Entries are looked up by Id without regard to case throughout this loop.
                    // Find returns the first match, so with duplicate Ids only the first is
                    // changed or removed.
                    var properties = JsonConvert.DeserializeObject<List<AGProperty>>(jsonProps);
                    // Migrate CheckPasswordStrength and GeneratePassword in v10 of RWD and MASTER
                    if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 10 && m_TargetIntVer >= 10 && (m_TargetPrdType == 1 || m_TargetPrdType == 2))
                    {
                        // When this entry exists, its value replaces the one taken from the
                        // attribute above, and the entry is removed from the list so it is not
                        // carried forward.
                        AGProperty prop = properties.Find(x => String.Compare(x.Id, "CheckPasswordStrength", true) == 0);
                        if (prop != null)
                        {
                            checkPasswordStrength = Convert.ToString(prop.Value);
                            properties.Remove(prop);
                        }
                        prop = properties.Find(x => String.Compare(x.Id, "GeneratePassword", true) == 0);
                        if (prop != null)
                        {
                            generatePassword = Convert.ToString(prop.Value);
                            properties.Remove(prop);
                        }
                        if (String.Compare(m_TargetProduct, "ASPX", true) == 0)
                        {
                            prop = properties.Find(x => String.Compare(x.Id, "AllowedImageFileExt", true) == 0);
                            if (prop != null)
                                prop.Value = "gif,jpe,jpeg,jpg,png,bmp";
                        }
                    }

                    // Add missing properties to v10 of ASPX and ASRX
                    if (m_SourceIntVer < 10 && m_TargetIntVer >= 10 && (String.Compare(m_TargetProduct, "ASPX", true) == 0 || String.Compare(m_TargetProduct, "ASRX", true) == 0))
                    {
                        // Without Access or Oracle databases the framework becomes
                        // "netcoreapp2.0". With any of them, a value in the four-item list is
                        // kept; any other value, such as "net45", becomes "net461".
                        AGProperty prop = properties.Find(x => String.Compare(x.Id, "TargetFramework", true) == 0);
                        if (prop != null)
                            if (accessOrOracle == 0)
                                prop.Value = "netcoreapp2.0";
                            else
                            {
                                List<string> target_frameworks = new List<string>(new string[]{ "net461", "net462", "net47", "net471" });
                                if (!target_frameworks.Contains(Convert.ToString(prop.Value)))
                                    prop.Value = "net461";
                            }
                        // This entry and the others in the block are only changed when present;
                        // missing ones are not added here.
                        prop = properties.Find(x => String.Compare(x.Id, "AspNetCoreVersion", true) == 0);
                        if (prop != null)
                            prop.Value = "2.0.0";
                        if (String.Compare(m_TargetProduct, "ASRX", true) == 0)
                        {
                            prop = properties.Find(x => String.Compare(x.Id, "ReduceImageOnly", true) == 0);
                            if (prop != null)
                                prop.Value = "1";
                            prop = properties.Find(x => String.Compare(x.Id, "AlwaysKeepAspectRatio", true) == 0);
                            if (prop != null)
                                prop.Value = "1";
                        }
                    }

                    // Add missing properties to v11 of ASPX and ASRX
                    if (m_SourceIntVer < 11 && m_TargetIntVer >= 11 && (String.Compare(m_TargetProduct, "ASPX", true) == 0 || String.Compare(m_TargetProduct, "ASRX", true) == 0))
                    {
                        // On an upgrade across v11 this overwrites the v10 framework choice
                        // unconditionally, including the one made for Access or Oracle.
                        AGProperty prop = properties.Find(x => String.Compare(x.Id, "TargetFramework", true) == 0);
                        if (prop != null)
                            prop.Value = "netcoreapp2.1";
                        prop = properties.Find(x => String.Compare(x.Id, "AspNetCoreVersion", true) == 0);
                        if (prop != null)
                            prop.Value = "2.1.1";
                        prop = properties.Find(x => String.Compare(x.Id, "AlwaysKeepAspectRatio", true) == 0);
                        if (prop != null)
                            prop.Value = "1";
                        prop = properties.Find(x => String.Compare(x.Id, "AuthenticateMode", true) == 0);
                        string authMode = String.Empty;
                        // The resolved mode comes from the project attribute when it exists, and
                        // that attribute is removed. Otherwise it comes from the existing
                        // AuthenticateMode property, and otherwise it is empty.
                        if (ProjNode.HasAttribute("AuthenticateMode"))
                        {
                            authMode = ProjNode.GetAttribute("AuthenticateMode");
                            ProjNode.RemoveAttribute("AuthenticateMode");
                        }
                        else if (prop != null)
                            authMode = Convert.ToString(prop.Value);
                        // LDAP becomes a separate UseLDAP entry set to "1", and the mode becomes
                        // "Cookie". Empty or "None" also becomes "Cookie"; any other value, for
                        // example "Windows", passes through unchanged.
                        if (String.Compare(authMode, "LDAP", true) == 0)
                        {
                            AGProperty ldap_prop = new AGProperty();
                            ldap_prop.Id = "UseLDAP";
                            ldap_prop.Type = "Boolean";
                            ldap_prop.Value = "1";
                            properties.Add(ldap_prop);
                            authMode = "Cookie";
                        }
                        else if (String.Compare(authMode, String.Empty, true) == 0 || String.Compare(authMode, "None", true) == 0)
                            authMode = "Cookie";
                        // The resolved mode is always written back. It updates the existing entry,
                        // or a new String entry is appended when the list had none, so
                        // AuthenticateMode is present after this step.
                        if (prop != null)
                            prop.Value = authMode;
                        else
                        {
                            prop = new AGProperty();
                            prop.Id = "AuthenticateMode";
                            prop.Type = "String";
                            prop.Value = authMode;
                            properties.Add(prop);
                        }
                    }

                    // Rename and remove properties in v12 of RWD and MASTER
                    if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 12 && m_TargetIntVer >= 12 && (m_TargetPrdType == 1 || m_TargetPrdType == 2))
                    {
                        // A rename here appends a new Boolean entry with the old value and removes
                        // the old one. The renamed entry therefore moves to the end of the list,
                        // and its Type is reset to Boolean.
                        AGProperty prop = properties.Find(x => String.Compare(x.Id, "EncryptAdminDbUsernamePassword", true) == 0);
                        if (prop != null)
                        {
                            AGProperty prop_new = new AGProperty();
                            prop_new.Id = "EncryptUsernamePassword";
                            prop_new.Type = "Boolean";
                            prop_new.Value = prop.Value;
                            properties.Add(prop_new);
                            properties.Remove(prop);
                        }
                        prop = properties.Find(x => String.Compare(x.Id, "UseResponsiveLayout", true) == 0);
                        if (prop != null)
                        {
                            AGProperty prop_new = new AGProperty();
                            prop_new.Id = "UseResponsiveTable";
                            prop_new.Type = "Boolean";
                            prop_new.Value = prop.Value;
                            properties.Add(prop_new);
                            properties.Remove(prop);
                        }
                        prop = properties.Find(x => String.Compare(x.Id, "LayoutResetHeight", true) == 0);
                        if (prop != null)
                            properties.Remove(prop);

                        // ASP.NET Core v3
                        if (String.Compare(m_TargetProduct, "ASPX", true) == 0)
                        {
                            // A jump from below 11 to 12 or later first sets this entry to the 2.1
                            // value above and then replaces it here, so the highest applicable
                            // block decides the framework.
                            prop = properties.Find(x => String.Compare(x.Id, "TargetFramework", true) == 0);
                            if (prop != null)
                                prop.Value = "netcoreapp3.0";
                        }
                    }

                    // Migrate custom header in v13 of RWD and MASTER
                    if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 13 && m_TargetIntVer >= 13 && (m_TargetPrdType == 1 || m_TargetPrdType == 2))
                    {
                        // The two entries are only dropped; their values are not carried anywhere.
                        AGProperty prop = properties.Find(x => String.Compare(x.Id, "UseADOdb", true) == 0);
                        if (prop != null)
                            properties.Remove(prop);
                        prop = properties.Find(x => String.Compare(x.Id, "UseAdodbTimeZoneOffset", true) == 0);
                        if (prop != null)
                            properties.Remove(prop);
                        // Renamed the same way as the v12 entries: a Boolean copy under the new Id
                        // is appended and the old entry removed.
                        prop = properties.Find(x => String.Compare(x.Id, "UseIISCustomHeader", true) == 0);
                        if (prop != null)
                        {
                            AGProperty prop_new = new AGProperty();
                            prop_new.Id = "ApiCustomHeaders";
                            prop_new.Type = "Boolean";
                            prop_new.Value = prop.Value;
                            properties.Add(prop_new);
                            properties.Remove(prop);
                        }

                        if (String.Compare(m_TargetProduct, "ASPX", true) == 0)
                        {
                            prop = properties.Find(x => String.Compare(x.Id, "TargetFramework", true) == 0);
                            if (prop != null)
                                prop.Value = "net5.0";
                            prop = properties.Find(x => String.Compare(x.Id, "ApiJwtAuthHeader", true) == 0);
                            if (prop != null)
                                prop.Value = "Authorization";
                            // These three settings are forced to fixed values. An existing entry
                            // is overwritten, and a missing one is appended with the type shown,
                            // so each is present afterwards.
                            prop = properties.Find(x => String.Compare(x.Id, "UseSwaggerUI", true) == 0);
                            if (prop != null)
                                prop.Value = "1";
                            else
                            {
                                AGProperty prop_new = new AGProperty();
                                prop_new.Id = "UseSwaggerUI";
                                prop_new.Type = "Boolean";
                                prop_new.Value = "1";
                                properties.Add(prop_new);
                            }
                            prop = properties.Find(x => String.Compare(x.Id, "LogToFile", true) == 0);
                            if (prop != null)
                                prop.Value = "1";
                            else
                            {
                                AGProperty prop_new = new AGProperty();
                                prop_new.Id = "LogToFile";
                                prop_new.Type = "Boolean";
                                prop_new.Value = "1";
                                properties.Add(prop_new);
                            }
                            prop = properties.Find(x => String.Compare(x.Id, "Environment", true) == 0);
                            if (prop != null)
                                prop.Value = "Development";
                            else
                            {
                                AGProperty prop_new = new AGProperty();
                                prop_new.Id = "Environment";
                                prop_new.Type = "String";
                                prop_new.Value = "Development";
                                properties.Add(prop_new);
                            }
                        }
                    }

                    // Migrate breaking changes in v14 of RWD and MASTER
                    if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 14 && m_TargetIntVer >= 14 && m_TargetPrdType == 1)
                    {
                        // The third argument is either "=" or "StartsWith". Only the four
                        // report-group colour renames use "StartsWith"; every other rename in the
                        // file passes "=".
                        RenameProperty(ref properties, "UseCssFlip", "UseRtlCss", "=");
                        RenameProperty(ref properties, "ThemeRptGrpColor", "ThemeReportGroupBackgroundColor", "StartsWith");
                        RenameProperty(ref properties, "ThemeRptGrpTextColor", "ThemeReportGroupColor", "StartsWith");
                        RenameProperty(ref properties, "ThemeRptGrpSummaryColor", "ThemeReportGroupSummaryBackgroundColor", "StartsWith");
                        RenameProperty(ref properties, "ThemeRptGrpSummaryTextColor", "ThemeReportGroupSummaryColor", "StartsWith");
                        RenameProperty(ref properties, "ThemeRptPageSummaryColor", "ThemeReportPageSummaryBackgroundColor", "=");
                        RenameProperty(ref properties, "ThemeRptPageSummaryTextColor", "ThemeReportPageSummaryColor", "=");
                        RenameProperty(ref properties, "ThemeRptGrandSummaryColor", "ThemeReportGrandSummaryBackgroundColor", "=");
                        RenameProperty(ref properties, "ThemeRptGrandSummaryTextColor", "ThemeReportGrandSummaryColor", "=");
                        RenameProperty(ref properties, "ThemeTableBodyRowColor", "ThemeTableBodyBackgroundColor", "=");
                        RenameProperty(ref properties, "ThemeTableBodyRowTextColor", "ThemeTableBodyColor", "=");
                        RenameProperty(ref properties, "ThemeTableBodyAlternatingRowColor", "ThemeTableBodyStripedBackgroundColor", "=");
                        RenameProperty(ref properties, "ThemeTableBodyAlternatingRowTextColor", "ThemeTableBodyStripedColor", "=");
                        RenameProperty(ref properties, "ThemeTableHeaderBackColor", "ThemeTableHeaderBackgroundColor", "=");
                        RenameProperty(ref properties, "ThemeTableHeaderTextColor", "ThemeTableHeaderColor", "=");
                        RenameProperty(ref properties, "ThemeTableBodyHighlightRowColor", "ThemeTableBodyHoverBackgroundColor", "=");
                        RenameProperty(ref properties, "ThemeTableBodyHighlightRowTextColor", "ThemeTableBodyHoverColor", "=");
                        RenameProperty(ref properties, "ThemeTableBodySelectRowColor", "ThemeTableBodyActiveBackgroundColor", "=");
                        RenameProperty(ref properties, "ThemeTableBodySelectRowTextColor", "ThemeTableBodyActiveColor", "=");
                        RenameProperty(ref properties, "ThemeTableFooterBackColor", "ThemeTableFooterBackgroundColor", "=");
                        RenameProperty(ref properties, "ThemeTableFooterTextColor", "ThemeTableFooterColor", "=");
                        RenameProperty(ref properties, "ThemeGridPagerPanelBackColor", "ThemeGridPagerPanelBackgroundColor", "=");
                        RenameProperty(ref properties, "ThemeGridPagerPanelTextColor", "ThemeGridPagerPanelColor", "=");
                        // Applied only when the entry exists; the old value is discarded, not
                        // converted.
                        AGProperty prop = properties.Find(x => String.Compare(x.Id, "MultiColumnGridClass", true) == 0);
                        if (prop != null)
                            prop.Value = "row-cols-md";
                    }

                    // Migrate breaking changes in v15 of RWD and MASTER
                    if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 15 && m_TargetIntVer >= 15 && m_TargetPrdType == 1)
                        RenameProperty(ref properties, "AddNoValidateToForm", "FormNoValidate", "=");

                    // Add missing properties to v24 of RWD and MASTER
                    if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 24 && m_TargetIntVer >= 24 && m_TargetPrdType == 1)
                    {
                        AGProperty prop = properties.Find(x => String.Compare(x.Id, "ShowLoadedTablesOnly", true) == 0);
                        // The load flag is turned off only when it is "1" and the project's
                        // DynamicLoadDB attribute is also "1"; every other combination keeps its
                        // value.
                        if (prop != null && String.Compare(Convert.ToString(prop.Value), "1", true) == 0 && String.Compare(ProjNode.GetAttribute("DynamicLoadDB"), "1", true) == 0)
                            prop.Value = "0";
                        // GenerateRouteGroups is forced to "0" if present. ThemeEnableDarkMode is
                        // forced to "1", and added as a Boolean entry when missing.
                        prop = properties.Find(x => String.Compare(x.Id, "GenerateRouteGroups", true) == 0);
                        if (prop != null)
                            prop.Value = "0";
                        prop = properties.Find(x => String.Compare(x.Id, "ThemeEnableDarkMode", true) == 0);
                        if (prop != null)
                            prop.Value = "1";
                        else
                        {
                            AGProperty prop_new = new AGProperty();
                            prop_new.Id = "ThemeEnableDarkMode";
                            prop_new.Type = "Boolean";
                            prop_new.Value = "1";
                            properties.Add(prop_new);
                        }
                        prop = properties.Find(x => String.Compare(x.Id, "ChartColorPalette", true) == 0);
                        // The palette is cleared only when its value equals this one fixed list,
                        // ignoring case. Any edited palette, even one with a single colour
                        // changed, is kept.
                        if (prop != null && String.Compare(Convert.ToString(prop.Value), "#5899DA,#E8743B,#19A979,#ED4A7B,#945ECF,#13A4B4,#525DF4,#BF399E,#6C8893,#EE6868,#2F6497", true) == 0)
                            prop.Value = "";

                        // Add missing properties to PHP project
                        if (String.Compare(m_TargetProduct, "PHP", true) == 0)
                        {
                            // PhpVersion ends as an empty string whether or not it existed before.
                            prop = properties.Find(x => String.Compare(x.Id, "PhpVersion", true) == 0);
                            if (prop != null)
                                prop.Value = "";
                            else
                            {
                                AGProperty prop_new = new AGProperty();
                                prop_new.Id = "PhpVersion";
                                prop_new.Type = "String";
                                prop_new.Value = "";
                                properties.Add(prop_new);
                            }
                        }

                        // Add missing properties to ASPX project
                        if (String.Compare(m_TargetProduct, "ASPX", true) == 0)
                        {
                            prop = properties.Find(x => String.Compare(x.Id, "TargetFramework", true) == 0);
                            if (prop != null)
                                prop.Value = "net8.0";
                        }
                    }

                    // Migrate breaking changes in v25 of PHP
                    if (m_SourceIntVer < 25 && m_TargetIntVer >= 25 && String.Compare(m_TargetProduct, "PHP", true) == 0)
                    {
                        // Unlike most RWD and MASTER blocks, the v25 product steps do not test the
                        // upgrade flags. They run whenever the versions cross 25 for that product.
                        AGProperty prop = properties.Find(x => String.Compare(x.Id, "LDAPDN", true) == 0);
                        if (prop != null)
                            prop.Value = Microsoft.VisualBasic.Strings.Replace(Convert.ToString(prop.Value), "{username}", "{user_identifier}", 1, -1, Microsoft.VisualBasic.CompareMethod.Text);
                        RenameProperty(ref properties, "AzureAppId", "MicrosoftAppId", "=");
                        RenameProperty(ref properties, "AzureAppSecret", "MicrosoftAppSecret", "=");
                        // RootRelativePath is copied into LocalFileSystemRoot only when it is
                        // non-empty. An empty attribute leaves any existing entry unchanged, and
                        // none is added.
                        string localRoot = ProjNode.GetAttribute("RootRelativePath");
                        if (!String.IsNullOrEmpty(localRoot))
                        {
                            prop = properties.Find(x => String.Compare(x.Id, "LocalFileSystemRoot", true) == 0);
                            if (prop != null)
                                prop.Value = localRoot;
                            else
                            {
                                AGProperty prop_new = new AGProperty();
                                prop_new.Id = "LocalFileSystemRoot";
                                prop_new.Type = "String";
                                prop_new.Value = localRoot;
                                properties.Add(prop_new);
                            }
                        }
                        // Debug moves from the JSON list to a project attribute with the same
                        // value, and the list entry is removed.
                        prop = properties.Find(x => String.Compare(x.Id, "Debug", true) == 0);
                        if (prop != null)
                        {
                            ProjNode.SetAttribute("Debug", Convert.ToString(prop.Value));
                            properties.Remove(prop);
                        }
                        // MigratePassword is forced to "0". When it is missing, it is added with
                        // type "bool?".
                        prop = properties.Find(x => String.Compare(x.Id, "MigratePassword", true) == 0);
                        if (prop != null)
                            prop.Value = "0";
                        else
                        {
                            AGProperty prop_new = new AGProperty();
                            prop_new.Id = "MigratePassword";
                            prop_new.Type = "bool?";
                            prop_new.Value = "0";
                            properties.Add(prop_new);
                        }
                        RenameProperty(ref properties, "CheckPostToken", "CsrfProtection", "=");
                        RenameProperty(ref properties, "LDAPHostName", "LdapHostName", "=");
                        RenameProperty(ref properties, "LDAPPortNumber", "LdapPortNumber", "=");
                        RenameProperty(ref properties, "LDAPBaseDN", "LdapBaseDn", "=");
                        RenameProperty(ref properties, "LDAPDN", "LdapDn", "=");
                        RenameProperty(ref properties, "LDAPOptions", "LdapOptions", "=");
                        string smtpSecureOption = ProjNode.GetAttribute("SmtpSecureOption");
                        string useSslOnConnect = "0";
                        // Only an SslOnConnect-style option of "SSL", in any case, gives "1";
                        // empty or any other option gives "0". That value is then written to
                        // UsePHPMailer whether or not the entry existed.
                        if (String.Compare(smtpSecureOption?.ToUpperInvariant(), "SSL", true) == 0)
                            useSslOnConnect = "1";
                        prop = properties.Find(x => String.Compare(x.Id, "UsePHPMailer", true) == 0);
                        if (prop != null)
                            prop.Value = useSslOnConnect;
                        else
                        {
                            AGProperty prop_new = new AGProperty();
                            prop_new.Id = "UsePHPMailer";
                            prop_new.Type = "bool";
                            prop_new.Value = useSslOnConnect;
                            properties.Add(prop_new);
                        }
                        // DbalVersion always ends as "4", and it is added with type "int" when
                        // absent.
                        prop = properties.Find(x => String.Compare(x.Id, "DbalVersion", true) == 0);
                        if (prop != null)
                            prop.Value = "4";
                        else
                        {
                            AGProperty prop_new = new AGProperty();
                            prop_new.Id = "DbalVersion";
                            prop_new.Type = "int";
                            prop_new.Value = "4";
                            properties.Add(prop_new);
                        }
                        prop = properties.Find(x => String.Compare(x.Id, "PhpVersion", true) == 0);
                        // Only exactly "8.0" moves to "8.1"; an empty string, "7.4" or "8.2" stays
                        // as it is.
                        if (prop != null && String.Compare(Convert.ToString(prop.Value), "8.0", true) == 0)
                            prop.Value = "8.1";
                    }

                    // Migrate breaking changes in v25 of ASPX
                    if (m_SourceIntVer < 25 && m_TargetIntVer >= 25 && String.Compare(m_TargetProduct, "ASPX", true) == 0)
                    {
                        // An enabled UseLDAP entry is turned back into a project AuthenticateMode
                        // attribute of "LDAP". The entry itself is left in the list.
                        AGProperty prop = properties.Find(x => String.Compare(x.Id, "UseLDAP", true) == 0);
                        if (prop != null && String.Compare(Convert.ToString(prop.Value), "1", true) == 0)
                            ProjNode.SetAttribute("AuthenticateMode", "LDAP");
                        // The same Ldap and Microsoft renames as the v25 PHP block, minus
                        // LDAPBaseDN and LDAPOptions, which are not touched for this product.
                        RenameProperty(ref properties, "CheckPostToken", "CsrfProtection", "=");
                        RenameProperty(ref properties, "LDAPHostName", "LdapHostName", "=");
                        RenameProperty(ref properties, "LDAPPortNumber", "LdapPortNumber", "=");
                        RenameProperty(ref properties, "LDAPDN", "LdapDn", "=");
                        RenameProperty(ref properties, "AzureAppId", "MicrosoftAppId", "=");
                        RenameProperty(ref properties, "AzureAppSecret", "MicrosoftAppSecret", "=");
                    }
                    // The whole list is serialized and written back into the same CDATA section on
                    // every pass, even when no rule matched, so entries added above end up in the
                    // stored JSON.
                    jsonProps = JsonConvert.SerializeObject(properties);
                    ((XmlCDataSection)node.FirstChild).Data = jsonProps;
                }
            }

            // Update password strength and generation in v10 of RWD and MASTER
            if (String.Compare(checkPasswordStrength, "1", true) == 0 || String.Compare(generatePassword, "1", true) == 0)
            {
                // Either flag being "1", from the attribute or from the properties step, triggers
                // the walk. With both at the default "0" no field is visited.
                foreach (XmlNode node in ProjNode.ChildNodes)
                {
                    if (String.Compare(node.Name.ToLower(), "database", true) == 0)
                        foreach (XmlNode nodeTable in node.ChildNodes)
                        {
                            // Only database elements are searched, not linkdatabase. Table and
                            // field names are compared without regard to case with the SecTbl and
                            // SecPasswdFld values read before any migration.
                            if (String.Compare(nodeTable.Name.ToLower(), "table", true) == 0 && String.Compare(((XmlElement)nodeTable).GetAttribute("TblName"), secTbl, true) == 0)
                                foreach (XmlNode nodeField in nodeTable.ChildNodes)
                                {
                                    if (String.Compare(nodeField.Name.ToLower(), "field", true) == 0 && String.Compare(((XmlElement)nodeField).GetAttribute("FldName"), secPasswdFld, true) == 0)
                                    {
                                        // Each flag is set on its own. A flag that is "0" does not
                                        // clear an existing field attribute, so the walk only ever
                                        // turns these field settings on.
                                        if (String.Compare(checkPasswordStrength, "1", true) == 0)
                                            ((XmlElement)nodeField).SetAttribute("FldCheckPasswordStrength", "1");
                                        if (String.Compare(generatePassword, "1", true) == 0)
                                            ((XmlElement)nodeField).SetAttribute("FldGeneratePassword", "1");
                                    }
                                }
                        }
                }
            }

            // Migrate forgot login option in v10 of RWD and MASTER
            if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 10 && m_TargetIntVer >= 10 && (m_TargetPrdType == 1 || m_TargetPrdType == 2))
            {
                string loginOption = string.Empty;
                loginOption = ProjNode.GetAttribute("LoginOption");
                if (!String.IsNullOrEmpty(loginOption))
                {
                    // The test is case-sensitive. A value containing "AUTO" anywhere collapses to
                    // exactly "AUTO"; any other non-empty value becomes empty. A missing or empty
                    // attribute is left alone.
                    if (loginOption.Contains("AUTO"))
                        loginOption = "AUTO";
                    else
                    {
                        loginOption = string.Empty;
                    }
                    ProjNode.SetAttribute("LoginOption", loginOption);
                }
            }

            // Migrate colorpicker plugin in v11 of RWD and MASTER
            if (m_UpgradeRequired && m_AllowUpgrade && m_SourceIntVer < 11 && m_TargetIntVer >= 11 && (m_TargetPrdType == 1 || m_TargetPrdType == 2))
            {
                string fileNames = string.Empty;
                fileNames = ProjNode.GetAttribute("JavaScripts");
                if (!String.IsNullOrEmpty(fileNames))
                {
                    // A plain substring replacement on the whole list. Whatever follows the old
                    // path prefix is kept, so
                    // "bower_components/bootstrap-colorpicker/dist/js/bootstrap-colorpicker.min.js"
                    // becomes "plugins/colorpicker/bootstrap-colorpicker.min.js".
                    fileNames = fileNames.Replace("bower_components/bootstrap-colorpicker/dist/js/bootstrap-colorpicker", "plugins/colorpicker/bootstrap-colorpicker");
                    ProjNode.SetAttribute("JavaScripts", fileNames);
                }
                fileNames = ProjNode.GetAttribute("StyleSheets");
                if (!String.IsNullOrEmpty(fileNames))
                {
                    fileNames = fileNames.Replace("bower_components/bootstrap-colorpicker/dist/css/bootstrap-colorpicker", "plugins/colorpicker/bootstrap-colorpicker");
                    ProjNode.SetAttribute("StyleSheets", fileNames);
                }
            }

            // Migrate start page in v13 of PHP
            if (m_SourceIntVer < 13 && m_TargetIntVer >= 13 && String.Compare(m_TargetProduct, "PHP", true) == 0)
            {
                string startPage = ProjNode.GetAttribute("StartPage");
                if (!String.IsNullOrEmpty(startPage))
                {
                    // Everything from the first "?" on is cut. For example "list.php?cmd=reset"
                    // becomes "list.php", and that trimmed value is what the later checks use.
                    if (startPage.Contains("?")) startPage = startPage.Substring(0, startPage.IndexOf("?"));
                    // The extension test ignores case. When the start page has no query and no
                    // ".php" ending, nothing is saved, so a query string is only dropped along
                    // with the extension.
                    if (startPage.EndsWith(".php", StringComparison.InvariantCultureIgnoreCase))
                    {
                        bool includeFiles = false;
                        foreach (XmlNode node in ProjNode.ChildNodes)
                        {
                            if (String.Compare(node.Name.ToLower(), "database", true) == 0)
                                foreach (XmlNode nodeTable in node.ChildNodes)
                                {
                                    // TblName is compared with the start page as trimmed above,
                                    // extension included. The table must also have IncludeFiles
                                    // set to "1".
                                    if (String.Compare(nodeTable.Name.ToLower(), "table", true) == 0 && String.Compare(((XmlElement)nodeTable).GetAttribute("TblName"), startPage, true) == 0 && String.Compare(((XmlElement)nodeTable).GetAttribute("IncludeFiles"), "1", true) == 0)
                                    {
                                        includeFiles = true;
                                        // The break leaves only the table loop. Later database
                                        // elements are still scanned, but nothing in the loop sets
                                        // the flag back to false.
                                        break;
                                    }
                                }
                        }
                        if (includeFiles)
                        {
                            // Four characters is the length of ".php". For example "list.php"
                            // becomes "list". This is saved only when the matching table was
                            // found; otherwise StartPage keeps its original value, query included.
                            startPage = startPage.Substring(0, startPage.Length - 4);
                            ProjNode.SetAttribute("StartPage", startPage);
                        }
                    }
                }
            }

            // Migrate SMTP secure option in v13 of ASPX
            if (m_SourceIntVer < 13 && m_TargetIntVer >= 13 && String.Compare(m_TargetProduct, "ASPX", true) == 0)
            {
                string smtpSecureOption = ProjNode.GetAttribute("SmtpSecureOption");
                // The attribute is always rewritten. "SSL" in any case becomes "SslOnConnect", and
                // everything else, including an empty or missing value, becomes "None".
                if (String.Compare(smtpSecureOption, "SSL", true) == 0)
                    smtpSecureOption = "SslOnConnect";
                else
                {
                    smtpSecureOption = "None";
                }
                ProjNode.SetAttribute("SmtpSecureOption", smtpSecureOption);
            }

            // Clear locales in v14 of RWD and MASTER
            if (m_SourceIntVer < 14 && m_TargetIntVer >= 14 && m_TargetPrdType == 1)
            {
                // SelectNodes returns a list that is filled lazily, so it is walked from the end:
                // Count reads every node before the first removal.
                XmlNodeList localeNodes = ProjNode.SelectNodes("Locale");
                // The relative path "Locale" matches only direct children of the project element,
                // so Locale elements deeper in the tree are kept.
                for (int i = localeNodes.Count - 1; i >= 0; i--)
                    ProjNode.RemoveChild(localeNodes[i]);
            }

            // Migrate project audit path to log path in v24 of RWD and MASTER
            if (m_SourceIntVer < 24 && m_TargetIntVer >= 24 && m_TargetPrdType == 1)
            {
                string auditPath = ProjNode.GetAttribute("AuditTrailPath");
                // An empty or missing AuditTrailPath falls back to the value LoadRegistry gives
                // for Project/LogPath. LogPath is set in both cases, and AuditTrailPath itself is
                // not removed.
                if (String.IsNullOrEmpty(auditPath))
                    auditPath = LoadRegistry("Project", "LogPath");
                ProjNode.SetAttribute("LogPath", auditPath);
            }

            // Migrate to v25 of RWD and MASTER
            if (m_SourceIntVer < 25 && m_TargetIntVer >= 25 && m_TargetPrdType == 1)
            {
                string loginOption = ProjNode.GetAttribute("LoginOption");
                // This reads LoginOption after the v10 step may have collapsed it, so on a jump
                // across both versions any value that contained "AUTO" gives RememberMe "1". This
                // step has no upgrade-flag check, unlike the v10 one.
                if (String.Compare(loginOption, "AUTO", true) == 0)
                    ProjNode.SetAttribute("RememberMe", "1");
                else
                {
                    ProjNode.SetAttribute("RememberMe", "0");
                }
                // Both retry values are copied as they stand. A missing source attribute yields an
                // empty string, so the new attribute is then set to an empty string, not left out.
                ProjNode.SetAttribute("LoginMaxRetry", ProjNode.GetAttribute("UserProfileMaxRetry"));
                ProjNode.SetAttribute("LoginRetryInterval", ProjNode.GetAttribute("UserProfileRetryLockout"));
                string otpAccount = ProjNode.GetAttribute("AdminOtpAccount");
                // An "@" anywhere sends the account to AdminEmail; any other non-empty value goes
                // to AdminPhone. AdminOtpAccount itself is kept.
                if (!String.IsNullOrEmpty(otpAccount))
                    if (otpAccount.Contains("@"))
                        ProjNode.SetAttribute("AdminEmail", otpAccount);
                    else
                    {
                        ProjNode.SetAttribute("AdminPhone", otpAccount);
                    }
                // The value is copied to HashPassword only when it is non-empty, and MD5Password
                // stays on the element.
                string md5Password = ProjNode.GetAttribute("MD5Password");
                if (!String.IsNullOrEmpty(md5Password))
                    ProjNode.SetAttribute("HashPassword", md5Password);
            }
        }
	}
}
