/*
 * Finds the disk shares a server publishes and checks whether a share accepts new files. The
 * parameterless constructor takes the server name from the machine name reported by the database
 * connection, and the other takes it directly. Both hand the name to InitializeMe, which runs "net
 * view" through GetDirectoriesInNetworkLocation and copies the parsed share names into
 * SharedFolders. When the parse returns null because the success line was missing from the output,
 * InitializeMe sets UnableToReachServer instead. CanCreateFile reuses the stored ServerName to
 * build a UNC path and probes write access by creating and then deleting an empty test file.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;

namespace GARVAREN.Common
{
    internal class NetworkShares
    {
        private const string subFolder = "MWImportExport";

        /// <summary>
        /// Subfolder where we want to drop files.
        /// </summary>
        internal static string SubFolderConstant
        {
            get { return subFolder; }
        }

        /// <summary>
        /// Holds the bare machine name without leading backslashes; CanCreateFile and the net view
        /// arguments both prepend "\\" themselves.
        /// </summary>
        private string ServerName = "";

        /// <summary>
        /// InitializeMe rebuilds this as an empty collection, so it is empty rather than null both
        /// when the server has no disk shares and when it cannot be reached.
        /// </summary>
        internal ObservableCollection<string> SharedFolders;
        /// <summary>
        /// Set only when the net view output lacks its success line; it stays false for a reachable
        /// server that has no disk shares.
        /// </summary>
        internal bool UnableToReachServer;

        public NetworkShares()
        {
            SharedCode.Log.TraceStart(GetType().FullName, MethodBase.GetCurrentMethod().ToString());

            // Asks SQL Server for the machine name of the host it runs on, so the shares are
            // looked up on the database server itself.
            ServerName = SharedCode.DBConnection.GetValue(@"SELECT CONVERT(VARCHAR, SERVERPROPERTY('MachineName'), 1) AS [ServerName]");

            InitializeMe(ServerName);

            SharedCode.Log.TraceEnd(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), ServerName);
        }

        public NetworkShares(string sName)
        {
            SharedCode.Log.TraceStart(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), sName);

            ServerName = sName;

            InitializeMe(ServerName);

            SharedCode.Log.TraceEnd(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), sName);
        }

        internal Boolean CanCreateFile(string SharedFolderName)
        {
            SharedCode.Log.TraceStart(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), SharedFolderName);

            Boolean rc = false;
            // For ServerName "SRV1" and folder "Data" this yields \\SRV1\Data\TEST_<date and
            // time>.TXT.
            string filename = Path.Combine(@"\\" + Path.Combine(ServerName, SharedFolderName), "TEST_" + SharedCode.General_Library.GetDateAndTimeString() + ".TXT");

            // A leftover file with the same name is removed first, so the existence check after
            // the create reflects this attempt.
            if (File.Exists(filename))
            {
                ///delete if it's there
                try
                {
                    File.Delete(filename);
                }
                catch (Exception e1)
                {
                    SharedCode.Log.WriteError(e1, "Unable to delete file: " + filename, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }
            if (!File.Exists(filename))
            {
                ///Attempt Create
                try
                {
                    // Opening and disposing the writer creates an empty file; any failure is only
                    // logged, and the File.Exists check below decides the result.
                    using (StreamWriter sWriter = new StreamWriter(filename))
                    {
                    }
                }
                catch (Exception e2)
                {
                    SharedCode.Log.WriteError(e2, "Unable to create file: " + filename, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
                if (File.Exists(filename))
                {
                    // Success is settled once the file exists; if the cleanup delete fails, the
                    // error is logged and rc stays true.
                    rc = true;
                    ///delete if it's there
                    try
                    {
                        File.Delete(filename);
                    }
                    catch (Exception e3)
                    {
                        SharedCode.Log.WriteError(e3, "Unable to delete file: " + filename, GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }
                }
            }

            SharedCode.Log.TraceEnd(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), SharedFolderName + "|" + rc.ToString());
            return rc;
        }


        private void InitializeMe(string SName)
        {
            SharedCode.Log.TraceStart(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), SName);
            SharedFolders = new ObservableCollection<string>();

            List<string> dirs = GetDirectoriesInNetworkLocation(SName);
            if (dirs != null)
            {
                if (dirs.Count > 0)
                {
                    foreach (string folder in dirs)
                    {
                        SharedFolders.Add(folder);
                    }
                }
            }
            else
            {
                UnableToReachServer = true;
            }

            SharedCode.Log.TraceEnd(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), SName + "|" + SharedFolders.Count.ToString() + "|" + UnableToReachServer.ToString());
        }


        private List<string> GetDirectoriesInNetworkLocation(string networkLocationRootPath)
        {
            SharedCode.Log.TraceStart(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), networkLocationRootPath);

            Process p = new Process
            { StartInfo = { FileName = "net.exe", Arguments = "view \"\\\\" + networkLocationRootPath + "\"", RedirectStandardInput = true, RedirectStandardOutput = true, CreateNoWindow = true, UseShellExecute = false, WindowStyle = ProcessWindowStyle.Hidden } };

            p.Start();
            // Closing the redirected input gives net.exe end of input, so it cannot block waiting
            // on the console.
            p.StandardInput.Flush();
            p.StandardInput.Close();
            // Reading all output before WaitForExit keeps the child process from stalling on a
            // full output pipe.
            string output = p.StandardOutput.ReadToEnd();

            p.WaitForExit();
            p.Close();

            // The success line is absent when the server cannot be listed, and that case makes
            // this method return null.
            Int32 indx = output.IndexOf("The command completed successfully.");

            if (indx > 0)
            {
                output = output.Substring(0, indx);
                // Keeps only the table rows: the cut starts after the last three dashes of the
                // separator line plus one following character.
                output = output.Substring(output.LastIndexOf("---") + 4);

                var lines = output.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).ToArray();

                List<string> Result = new List<string>();

                foreach (string line in lines)
                {
                    // Keeps only rows whose type column reads Disk, matched case-insensitively,
                    // and takes the share name as the text before the first space, so a row "Data
                    // Disk" yields "Data".
                    if (line.ToUpper().IndexOf(" DISK ") > 0)
                        Result.Add(line.Substring(0, line.IndexOf(' ')));
                }

                SharedCode.Log.TraceEnd(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), networkLocationRootPath + "|" + Result.Count);
                return Result;
            }
            else
            {
                SharedCode.Log.TraceEnd(GetType().FullName, MethodBase.GetCurrentMethod().ToString(), networkLocationRootPath + @"|NULL");
                return null;
            }
        }
    }
}
