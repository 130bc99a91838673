/*
 * Registers two out-of-process COM server executables and their type libraries, then grants DCOM
 * access and launch permissions on each one to four local groups. Main runs these phases in order
 * and calls one private helper per action. Each helper either builds a file path or starts an
 * external tool with a hidden window and waits for it to exit. Helpers report through a bool
 * return and two ref strings. sOutput holds the tool's captured standard output. sErrors holds the
 * failing step and the exception message, so Main can print the problem and go on to the next item
 * rather than stop.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Security.Principal;

namespace CTRegCOM
{
    internal static class Module1
    {
        /// <summary>
        /// Local group names that, together with the built-in "Administrators" group, receive DCOM
        /// access and launch rights on both COM servers.
        /// </summary>
        private static string CLIUSERSGRP = "CTSIPC_CliUsers";
        private static string ACTORSGRP = "CTSIPC_Actors";
        private static string ADMINSGRP = "CTSIPC_Admins";

        /// <summary>
        /// Runs the main thread in a single-threaded COM apartment.
        /// </summary>
        [STAThread]
        public static void Main()
        {
            // Names the phase in progress, so the outer catch can say which step threw an
            // exception that no helper caught.
            string sStep = string.Empty;
            try
            {
                string sOutput = string.Empty;
                string sErrors = string.Empty;
                string sAdminsGroup = "Administrators";
                // Collects the Administrators members, the current user and the localized built-in
                // service accounts, with no duplicates.
                ArrayList aAdminMembers = new ArrayList();
                string sBuiltInUser;
                bool bSuccess;

                sStep = "Registering COM objects";
                Console.WriteLine(sStep);
                // Counts a registration as failed if the helper returns false or leaves any text
                // in sErrors, even when it returns true.
                bSuccess = RegisterCOMObj(1, ref sOutput, ref sErrors);
                if (!bSuccess || sErrors.Length > 0)
                {
                    Console.WriteLine("Error registering COM object CTOutProcCOMInst1.exe: " + sOutput + "; " + sErrors);
                }
                // Both ref strings are cleared after each call. Without this, text left from one
                // call would look like a failure of the next call.
                sOutput = string.Empty;
                sErrors = string.Empty;
                bSuccess = RegisterCOMObj(2, ref sOutput, ref sErrors);
                if (!bSuccess || sErrors.Length > 0)
                {
                    Console.WriteLine("Error registering COM object CTOutProcCOMInst2.exe: " + sOutput + "; " + sErrors);
                }
                sOutput = string.Empty;
                sErrors = string.Empty;

                sStep = "Getting the members of the Administrators group";
                // Any error from reading the group members is dropped at once, so this lookup
                // never stops the run.
                LanviTra.Common.GetLocalGroupMembers(sAdminsGroup, ref aAdminMembers, ref sErrors);
                sErrors = string.Empty;

                sStep = "Getting the user name of the current user";
                // The identity name is compared as a plain string, with case, against the group
                // member names.
                WindowsIdentity oIdentity = WindowsIdentity.GetCurrent();
                if (!aAdminMembers.Contains(oIdentity.Name))
                {
                    aAdminMembers.Add(oIdentity.Name);
                }

                sStep = "Getting the localized names of the built-in users";
                // Each English account key is turned into the name Windows uses on this machine.
                // Only a non-empty result that is not already in the list is added.
                foreach (string sAccount in new string[] { "network service", "local service", "local system" })
                {
                    sBuiltInUser = string.Empty;
                    CTCSUtils.AcctHelper.GetBuiltInUserName(sAccount, ref sBuiltInUser, ref sErrors);
                    if (sBuiltInUser.Length > 0 && !aAdminMembers.Contains(sBuiltInUser))
                    {
                        aAdminMembers.Add(sBuiltInUser);
                    }
                }

                sStep = "Registering type libraries for COM objects";
                Console.WriteLine(sStep);
                // Type libraries are registered for instances 1 and 2 in turn, after both server
                // executables have been registered above.
                for (int iInstance = 1; iInstance <= 2; iInstance++)
                {
                    bSuccess = RegisterTypeLib(iInstance, ref sOutput, ref sErrors);
                    if (!bSuccess || sErrors.Length > 0)
                    {
                        Console.WriteLine("Error registering type library CTOutProcCOMInst" + iInstance + ".tlb: " + sOutput + "; " + sErrors);
                    }
                    sOutput = string.Empty;
                    sErrors = string.Empty;
                }

                sStep = "Setting initial access and launch permissions on the COM objects";
                Console.WriteLine(sStep);
                // Each of the four groups gets rights on each of the two instances, so each loop
                // below makes eight tool calls. Access rights are granted in the first loop and
                // launch rights in the second.
                string[] aGroups = new string[] { sAdminsGroup, ADMINSGRP, ACTORSGRP, CLIUSERSGRP };

                for (int iInstance = 1; iInstance <= 2; iInstance++)
                {
                    foreach (string sGroup in aGroups)
                    {
                        sStep = "Giving access permissions on Instance" + iInstance + " COM object to " + sGroup + " group";
                        bSuccess = SetOutProcAccessPermissions(iInstance, sGroup, string.Empty, ref sOutput, ref sErrors);
                        if (!bSuccess || sErrors.Length > 0)
                        {
                            Console.WriteLine(sStep + "; Error setting directory permissions: " + sOutput + "; " + sErrors);
                        }
                        sOutput = string.Empty;
                        sErrors = string.Empty;
                    }
                }

                // Runs the same group and instance matrix as the access loop, but calls the
                // launch-permission helper instead.
                for (int iInstance = 1; iInstance <= 2; iInstance++)
                {
                    foreach (string sGroup in aGroups)
                    {
                        sStep = "Giving launch permissions on Instance" + iInstance + " COM object to " + sGroup + " group";
                        bSuccess = SetOutProcLaunchPermissions(iInstance, sGroup, string.Empty, ref sOutput, ref sErrors);
                        if (!bSuccess || sErrors.Length > 0)
                        {
                            Console.WriteLine(sStep + "; Error setting directory permissions: " + sOutput + "; " + sErrors);
                        }
                        sOutput = string.Empty;
                        sErrors = string.Empty;
                    }
                }
            }
            catch (Exception ex)
            {
                // This catch is only reached by exceptions thrown in Main itself. Helper failures
                // come back through sErrors instead.
                Console.WriteLine(sStep + ": " + ex.Message);
            }
        }

        /// <summary>
        /// Runs the chosen COM server executable with "/regserver" from the Bin folder of the
        /// installation directory. Instance 1 selects CTOutProcCOMInst1.exe, and any other number
        /// selects CTOutProcCOMInst2.exe.
        /// </summary>
        private static bool RegisterCOMObj(int iInstance, ref string sOutput, ref string sErrors)
        {
            bool bSuccess = false;
            string sStep = string.Empty;
            try
            {
                // sOutput is cleared at the start, but sErrors is only written on failure, so the
                // caller is responsible for resetting it.
                sOutput = string.Empty;
                string sErrorMsg = string.Empty;
                string sExePath;

                sStep = "Getting CTSIPC_HOME registry value";
                // The lookup reports problems through sErrorMsg, not by throwing, so a non-empty
                // message is turned into an exception here.
                string sInstallationDirectory = LanviTra.Common.GetCTSIPCHome(ref sErrorMsg);
                if (sErrorMsg.Length > 0)
                {
                    throw new Exception(sErrorMsg);
                }
                // Adds a trailing separator only when one is missing. For example, "C:\CT" and
                // "C:\CT\" both become "C:\CT\", and then "C:\CT\Bin\CTOutProcCOMInst1.exe".
                if (!sInstallationDirectory.EndsWith(Path.DirectorySeparatorChar.ToString()))
                {
                    sInstallationDirectory += Path.DirectorySeparatorChar.ToString();
                }
                sExePath = sInstallationDirectory + "Bin" + Path.DirectorySeparatorChar.ToString();
                if (iInstance == 1)
                {
                    sExePath += "CTOutProcCOMInst1.exe";
                }
                else
                {
                    sExePath += "CTOutProcCOMInst2.exe";
                }

                sStep = "Starting new process to register COM object";
                // UseShellExecute must be false so that standard output can be redirected.
                // CreateNoWindow keeps the console window hidden.
                ProcessStartInfo oStartInfo = new ProcessStartInfo();
                oStartInfo.CreateNoWindow = true;
                oStartInfo.UseShellExecute = false;
                oStartInfo.FileName = sExePath;
                oStartInfo.Arguments = "/regserver";
                oStartInfo.RedirectStandardOutput = true;
                Process oProcess = Process.Start(oStartInfo);
                oProcess.WaitForExit();
                sOutput = oProcess.StandardOutput.ReadToEnd();
                // Success only means the process was started and finished. The exit code is not
                // checked, and the caller gets the output text.
                bSuccess = true;
            }
            catch (Exception ex)
            {
                // On any exception, bSuccess stays false and sErrors records the step plus the
                // message.
                sErrors = sStep + "; " + ex.Message;
            }
            return bSuccess;
        }

        /// <summary>
        /// Registers the instance's .tlb file by running regtlibv12.exe from the .NET Framework
        /// directory. Instance 1 uses CTOutProcCOMInst1.tlb, and any other number uses
        /// CTOutProcCOMInst2.tlb.
        /// </summary>
        private static bool RegisterTypeLib(int iInstance, ref string sOutput, ref string sErrors)
        {
            bool bSuccess = false;
            string sStep = string.Empty;
            try
            {
                sOutput = string.Empty;
                string sErrorMsg = string.Empty;

                sStep = "Getting location of regtlibv12.exe";
                // GetRegTlbEXEPath returns an empty string on failure and puts its reason in
                // sErrorMsg. That reason is added to the exception text below.
                string sRegTlbPath = GetRegTlbEXEPath(ref sErrorMsg);
                // A null path is treated the same as an empty one, so a single length check covers
                // both cases.
                if (sRegTlbPath == null)
                {
                    sRegTlbPath = string.Empty;
                }
                if (sRegTlbPath.Length == 0)
                {
                    throw new Exception("Unable to determine location of regtlibv12.exe: " + sErrorMsg);
                }

                sStep = "Starting new process to register type library via regtlibv12.exe";
                ProcessStartInfo oStartInfo = new ProcessStartInfo();
                oStartInfo.CreateNoWindow = true;
                oStartInfo.UseShellExecute = false;
                oStartInfo.FileName = sRegTlbPath;
                // The .tlb name is passed with no directory. No WorkingDirectory is set, so the
                // child process inherits this program's current directory and resolves the name
                // from there.
                if (iInstance == 1)
                {
                    oStartInfo.Arguments = "CTOutProcCOMInst1.tlb";
                }
                else
                {
                    oStartInfo.Arguments = "CTOutProcCOMInst2.tlb";
                }
                oStartInfo.RedirectStandardOutput = true;
                Process oProcess = Process.Start(oStartInfo);
                oProcess.WaitForExit();
                sOutput = oProcess.StandardOutput.ReadToEnd();
                bSuccess = true;
            }
            catch (Exception ex)
            {
                sErrors = sStep + "; " + ex.Message;
            }
            return bSuccess;
        }

        /// <summary>
        /// Builds the full path of regtlibv12.exe inside the .NET Framework home directory. On
        /// failure it returns an empty string and sets sErrors, and it does not throw.
        /// </summary>
        private static string GetRegTlbEXEPath(ref string sErrors)
        {
            string sStep = string.Empty;
            string sPath = string.Empty;
            try
            {
                string sErrorMsg = string.Empty;

                sStep = "Getting home directory for .NET Framework";
                // A null or empty home directory becomes an exception. That exception is caught
                // below, which leaves sPath empty.
                string sDotNetHome = LanviTra.Common.GetDotNetHome(ref sErrorMsg);
                if (sDotNetHome == null)
                {
                    sDotNetHome = string.Empty;
                }
                if (sDotNetHome.Length == 0)
                {
                    throw new Exception("Unable to determine home directory for .NET Framework: " + sErrorMsg);
                }
                // The separator is added only when missing. For example, "C:\NetHome" becomes
                // "C:\NetHome\regtlibv12.exe".
                if (!sDotNetHome.EndsWith(Path.DirectorySeparatorChar.ToString()))
                {
                    sDotNetHome += Path.DirectorySeparatorChar.ToString();
                }
                sPath = sDotNetHome + "regtlibv12.exe";
            }
            catch (Exception ex)
            {
                sErrors = sStep + "; " + ex.Message;
            }
            // The return value is either the full path or the empty string it started with.
            return sPath;
        }

        private static bool SetOutProcAccessPermissions(int iInstance, string sUser, string sDomain, ref string sOutput, ref string sErrors)
        {
            bool bSuccess = false;
            string sStep = string.Empty;
            try
            {
                sOutput = string.Empty;
                string sErrorMsg = string.Empty;
                string sDCOMPermPath;
                string sAppID;

                // Null user or domain values are turned into empty strings, so the checks below do
                // not need their own null handling.
                if (sUser == null)
                {
                    sUser = string.Empty;
                }
                if (sDomain == null)
                {
                    sDomain = string.Empty;
                }
                if (sUser.Length == 0)
                {
                    throw new Exception("Please provide a user or group name");
                }
                // The name is placed inside double quotes on the command line. A quote in the user
                // or domain would end that argument early. A trailing backslash would escape the
                // closing quote under Windows argument parsing.
                if (sUser.IndexOf('"') >= 0 || sDomain.IndexOf('"') >= 0 || sUser.EndsWith("\\"))
                {
                    throw new Exception("Invalid user, group or domain name");
                }

                sStep = "Getting location of dcomperm.exe";
                sDCOMPermPath = LanviTra.Common.GetDCOMPermEXEPath(ref sErrorMsg);
                if (sDCOMPermPath == null)
                {
                    sDCOMPermPath = string.Empty;
                }
                if (sDCOMPermPath.Length == 0)
                {
                    throw new Exception("Unable to determine location of dcomperm.exe: " + sErrorMsg);
                }

                // Only instances 1 and 2 have an AppID here. Any other number throws, which
                // returns false with sErrors set.
                if (iInstance == 1)
                {
                    sAppID = "{BD8E7C02-E2B3-430B-8AB8-88237BCBC731}";
                }
                else if (iInstance == 2)
                {
                    sAppID = "{0D16E1BE-E141-47C0-9AFE-D4221BF76CE8}";
                }
                else
                {
                    throw new Exception("Invalid instance number specified");
                }

                sStep = "Starting new process to set access permission via dcomperm.exe";
                ProcessStartInfo oStartInfo = new ProcessStartInfo();
                oStartInfo.CreateNoWindow = true;
                oStartInfo.UseShellExecute = false;
                oStartInfo.FileName = sDCOMPermPath;
                // When a domain is given, the separator character, a backslash on Windows, joins
                // it to the user. For example, domain "DOM" and user "CTSIPC_Admins" become
                // "DOM\CTSIPC_Admins". With no domain, the arguments are -aa <AppID> set
                // "CTSIPC_Admins" permit.
                if (sDomain.Length > 0)
                {
                    oStartInfo.Arguments = "-aa " + sAppID + " set \"" + sDomain + Path.DirectorySeparatorChar.ToString() + sUser + "\" permit";
                }
                else
                {
                    oStartInfo.Arguments = "-aa " + sAppID + " set \"" + sUser + "\" permit";
                }
                oStartInfo.RedirectStandardOutput = true;
                Process oProcess = Process.Start(oStartInfo);
                oProcess.WaitForExit();
                sOutput = oProcess.StandardOutput.ReadToEnd();
                // As in the other helpers, the tool's exit code is not read. The caller only sees
                // the captured standard output.
                bSuccess = true;
            }
            catch (Exception ex)
            {
                sErrors = sStep + "; " + ex.Message;
            }
            return bSuccess;
        }

        /// <summary>
        /// Does the same validation, dcomperm.exe lookup and AppID choice as the access helper. It
        /// passes "-al" instead of "-aa", so the tool grants launch permission rather than access
        /// permission.
        /// </summary>
        private static bool SetOutProcLaunchPermissions(int iInstance, string sUser, string sDomain, ref string sOutput, ref string sErrors)
        {
            bool bSuccess = false;
            string sStep = string.Empty;
            try
            {
                sOutput = string.Empty;
                string sErrorMsg = string.Empty;
                string sDCOMPermPath;
                string sAppID;

                if (sUser == null)
                {
                    sUser = string.Empty;
                }
                if (sDomain == null)
                {
                    sDomain = string.Empty;
                }
                if (sUser.Length == 0)
                {
                    throw new Exception("Please provide a user or group name");
                }
                if (sUser.IndexOf('"') >= 0 || sDomain.IndexOf('"') >= 0 || sUser.EndsWith("\\"))
                {
                    throw new Exception("Invalid user, group or domain name");
                }

                sStep = "Getting location of dcomperm.exe";
                sDCOMPermPath = LanviTra.Common.GetDCOMPermEXEPath(ref sErrorMsg);
                if (sDCOMPermPath == null)
                {
                    sDCOMPermPath = string.Empty;
                }
                if (sDCOMPermPath.Length == 0)
                {
                    throw new Exception("Unable to determine location of dcomperm.exe: " + sErrorMsg);
                }

                if (iInstance == 1)
                {
                    sAppID = "{BD8E7C02-E2B3-430B-8AB8-88237BCBC731}";
                }
                else if (iInstance == 2)
                {
                    sAppID = "{0D16E1BE-E141-47C0-9AFE-D4221BF76CE8}";
                }
                else
                {
                    throw new Exception("Invalid instance number specified");
                }

                sStep = "Starting new process to set access permission via dcomperm.exe";
                ProcessStartInfo oStartInfo = new ProcessStartInfo();
                oStartInfo.CreateNoWindow = true;
                oStartInfo.UseShellExecute = false;
                oStartInfo.FileName = sDCOMPermPath;
                if (sDomain.Length > 0)
                {
                    // The argument layout matches the access helper. For example, user
                    // "CTSIPC_Actors" with no domain gives -al <AppID> set "CTSIPC_Actors" permit.
                    oStartInfo.Arguments = "-al " + sAppID + " set \"" + sDomain + Path.DirectorySeparatorChar.ToString() + sUser + "\" permit";
                }
                else
                {
                    oStartInfo.Arguments = "-al " + sAppID + " set \"" + sUser + "\" permit";
                }
                oStartInfo.RedirectStandardOutput = true;
                Process oProcess = Process.Start(oStartInfo);
                oProcess.WaitForExit();
                sOutput = oProcess.StandardOutput.ReadToEnd();
                bSuccess = true;
            }
            catch (Exception ex)
            {
                sErrors = sStep + "; " + ex.Message;
            }
            return bSuccess;
        }
    }
}
