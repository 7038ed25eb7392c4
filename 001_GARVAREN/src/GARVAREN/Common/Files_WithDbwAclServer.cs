/*
 * Routes file and folder operations for each path either through the PDM API's server calls or
 * through plain System.IO. Files makes the choice in ShouldUseDbwAcServer. The OK_ACQUIRE_FILE
 * option must be "1", and it is read once and cached. The path must also start neither with C: nor
 * with the global parameters path. FilesUsingDbwAclServer wraps the API calls and brackets most of
 * them with DisableWindowsSynch and EnableWindowsSynch. Its Safe variants instead confirm the
 * result by checking existence again. The read-only flag helpers pass straight to the API whatever
 * the path.
 */
using System;

namespace GARVAREN.Common
{
    public class Files
    {
        /// <summary>
        /// Records whether the option has been read. Being static, it stays true for the life of
        /// the process, so later changes to OK_ACQUIRE_FILE are never seen.
        /// </summary>
        static bool CheckDbwAclServer = false;
        /// <summary>
        /// Cached answer, meaningful only once CheckDbwAclServer is true.
        /// </summary>
        static bool _dbwAclServerOn = false;
        /// <summary>
        /// Any option value other than exactly "1", including null, counts as disabled.
        /// </summary>
        static private bool DbwAclServerEnabled
        {
            get
            {
                if (!CheckDbwAclServer)
                {
                    // The first read goes through SharedCode.MyMwPdmApi, which throws
                    // NotImplementedException if SharedCode has not been initialized, so no routed
                    // call works before that.
                    string val = SharedCode.MyMwPdmApi.GetOption("OK_ACQUIRE_FILE");
                    if (val == "1")
                    {
                        _dbwAclServerOn = true;
                    }
                    else
                    {
                        _dbwAclServerOn = false;
                    }
                    CheckDbwAclServer = true;
                }
                return _dbwAclServerOn;
            }
        }
        public static bool CreateFolder(string fld)
        {
            bool returnValue = false;
            if(ShouldUseDbwAcServer(fld))
            {
                returnValue = GARVAREN.Common.FilesUsingDbwAclServer.CreateFolder(fld);
            }
            else
            {
                returnValue = GARVAREN.Common.FilesNotUsingDbwAclServer.CreateFolder(fld);
            }
            return returnValue;
        }
        public static bool CopyFile(string origFile, string newFile, bool CanOverwrite)
        {
            bool returnValue = false;
            // The server route is taken if either end qualifies. Example: copying C:\temp\a.dwg to
            // D:\proj\a.dwg uses the server, because the target is neither on C: nor under the
            // global parameters path.
            if (ShouldUseDbwAcServer(origFile) || ShouldUseDbwAcServer(newFile))
            {
                returnValue = GARVAREN.Common.FilesUsingDbwAclServer.CopyFile(origFile, newFile, CanOverwrite);
            }
            else
            {
                returnValue = GARVAREN.Common.FilesNotUsingDbwAclServer.CopyFile(origFile, newFile, CanOverwrite);
            }
            return returnValue;
        }
        public static bool DeleteFile(string file)
        {
            bool returnValue = false;
            if(ShouldUseDbwAcServer(file))
            {
                returnValue = GARVAREN.Common.FilesUsingDbwAclServer.DeleteFile(file);
            }
            else
            {
                returnValue = GARVAREN.Common.FilesNotUsingDbwAclServer.DeleteFile(file);
            }
            return returnValue;
        }
        /// <summary>
        /// On the local route there is no separate safe version, because the local CreateFolder
        /// already confirms the folder exists afterwards.
        /// </summary>
        public static bool CreateFolderSafe(string fld)
        {
            bool returnValue = false;
            if (ShouldUseDbwAcServer(fld))
            {
                returnValue = GARVAREN.Common.FilesUsingDbwAclServer.CreateFolderSafe(fld);
            }
            else
            {
                returnValue = GARVAREN.Common.FilesNotUsingDbwAclServer.CreateFolder(fld);
            }
            return returnValue;
        }
        /// <summary>
        /// As with CopyFile, the server route is chosen if either path qualifies, and the local
        /// route reuses the ordinary copy.
        /// </summary>
        public static bool CopyFileSafe(string origFile, string newFile, bool CanOverwrite)
        {
            bool returnValue = false;
            if (ShouldUseDbwAcServer(origFile) || ShouldUseDbwAcServer(newFile))
            {
                returnValue = GARVAREN.Common.FilesUsingDbwAclServer.CopyFileSafe(origFile, newFile, CanOverwrite);
            }
            else
            {
                returnValue = GARVAREN.Common.FilesNotUsingDbwAclServer.CopyFile(origFile, newFile, CanOverwrite);
            }
            return returnValue;
        }
        public static bool DeleteFileSafe(string file)
        {
            bool returnValue = false;
            if (ShouldUseDbwAcServer(file))
            {
                returnValue = GARVAREN.Common.FilesUsingDbwAclServer.DeleteFileSafe(file);
            }
            else
            {
                returnValue = GARVAREN.Common.FilesNotUsingDbwAclServer.DeleteFile(file);
            }
            return returnValue;
        }

        public static bool FileExists(string file)
        {
            bool returnValue = false;
            if (ShouldUseDbwAcServer(file))
            {
                returnValue = GARVAREN.Common.FilesUsingDbwAclServer.FileExists(file);
            }
            else
            {
                returnValue = GARVAREN.Common.FilesNotUsingDbwAclServer.FileExists(file);
            }
            return returnValue;
        }
        public static bool FolderExists(string fldr)
        {
            bool returnValue = false;
            if (ShouldUseDbwAcServer(fldr))
            {
                returnValue = GARVAREN.Common.FilesUsingDbwAclServer.FolderExists(fldr);
            }
            else
            {
                returnValue = GARVAREN.Common.FilesNotUsingDbwAclServer.FolderExists(fldr);
            }
            return returnValue;
        }

        /// <summary>
        /// These helpers ignore the routing and always go to the PDM API, whatever the path or
        /// option value.
        /// </summary>
        public static void SetReadOnlyFlag(string file)
        {
            SharedCode.MyMwPdmApi.SetReadOnlyFlag(file);
        }
        public static void RemoveReadOnlyFlag(string file)
        {
            SharedCode.MyMwPdmApi.RemoveReadOnlyFlag(file);
        }
        public static void SetDbwAclServerReadOnly(string file)
        {
            SharedCode.MyMwPdmApi.SetDbwAclServerReadOnly(file);
        }
        public static void SetDbwAclServerWrite(string file)
        {
            SharedCode.MyMwPdmApi.SetDbwAclServerWrite(file);
        }
        public static bool IsReadOnlyFlagSet(string file)
        {
            return SharedCode.MyMwPdmApi.IsFileReadOnlyFlagSet(file);
        }

        /// <summary>
        /// The option is tested first, so when it is off the path is never inspected and every
        /// operation goes local.
        /// </summary>
        private static bool ShouldUseDbwAcServer(string path)
        {
            bool returnValue = false;
            if (DbwAclServerEnabled)
            {
                returnValue = IsDbwAclServerPath(path);
            }
            return returnValue;
        }
        /// <summary>
        /// The prefix comparison is case-insensitive through ToUpper. "c:\data\x" and anything
        /// under GlobalParametersPath give false, while "D:\x" or "\\host\share\x" give true. A
        /// null path throws NullReferenceException here.
        /// </summary>
        private static bool IsDbwAclServerPath(string path)
        {
            bool returnValue = false;
            if (!(path.ToUpper().StartsWith(@"C:")) && !(path.ToUpper().StartsWith(SharedCode.MyMwPdmApi.GlobalParametersPath.ToUpper())))
            {
                returnValue = true;
            }
            return returnValue;
        }
    }

    /// <summary>
    /// Performs each operation through the PDM API; Files only calls these for paths that
    /// IsDbwAclServerPath accepts while the option is on.
    /// </summary>
    class FilesUsingDbwAclServer
    {
        internal static bool FileExists(string file)
        {
            return SharedCode.MyMwPdmApi.FileExists(file);
        }
        internal static bool FolderExists(string folder)
        {
            return SharedCode.MyMwPdmApi.FolderExists(folder);
        }
        /// <summary>
        /// The folder is created with Windows synch turned off, and the API's result is returned
        /// without a follow-up existence check.
        /// </summary>
        internal static bool CreateFolder(string folder)
        {
            SharedCode.MyMwPdmApi.DisableWindowsSynch();
            bool returnValue = SharedCode.MyMwPdmApi.CreateFolder(folder);
            SharedCode.MyMwPdmApi.EnableWindowsSynch();
            return returnValue;
        }
        /// <summary>
        /// Returns true when the file was absent to begin with, or once the API delete call
        /// returns. Unlike DeleteFileSafe, it does not check afterwards whether the file is gone.
        /// </summary>
        internal static bool DeleteFile(string file)
        {
            bool returnValue = FileExists(file);
            if (returnValue)
            {
                SharedCode.MyMwPdmApi.DisableWindowsSynch();
                SharedCode.MyMwPdmApi.DeleteFile(file);
                returnValue = false;
                SharedCode.MyMwPdmApi.EnableWindowsSynch();
            }
            return !(returnValue);
        }
        /// <summary>
        /// With CanOverwrite false and newFile present, this returns false without touching
        /// anything. An existing target is removed first through DeleteFile, and a missing origFile
        /// also gives false.
        /// </summary>
        internal static bool CopyFile(string origFile, string newFile, bool CanOverwrite)
        {
            bool returnValue = false;
            if ((CanOverwrite) || !(FileExists(newFile)))
            {
                if (FileExists(origFile))
                {
                    bool okToCopy = true;
                    if (FileExists(newFile))
                    {
                        okToCopy = FilesUsingDbwAclServer.DeleteFile(newFile);
                    }
                    if (okToCopy)
                    {
                        // The finally block turns Windows synch back on even if the copy call
                        // throws.
                        SharedCode.MyMwPdmApi.DisableWindowsSynch();
                        try
                        {
                            // Success here is whatever the API reports; existence is not checked
                            // again, unlike in CopyFileSafe.
                            returnValue = SharedCode.MyMwPdmApi.CopyFileUsingDbwAclServer(origFile, newFile);
                        }
                        finally
                        {
                            SharedCode.MyMwPdmApi.EnableWindowsSynch();
                        }
                    }
                }

            }
            return returnValue;
        }
        /// <summary>
        /// Synch is not turned off here. The result is true only when the API reports success and
        /// FolderExists then confirms it.
        /// </summary>
        internal static bool CreateFolderSafe(string folder)
        {
            // Make sure the folder is created...
            bool returnValue = SharedCode.MyMwPdmApi.CreateFolder(folder);
            if (returnValue)
            {
                if (!(FilesUsingDbwAclServer.FolderExists(folder)))
                    returnValue = false;
            }
            return returnValue;
        }
        /// <summary>
        /// True when the file is absent afterwards, whether it never existed or the API delete
        /// removed it.
        /// </summary>
        internal static bool DeleteFileSafe(string file)
        {
            // Make sure the file is deleted...
            bool returnValue = FilesUsingDbwAclServer.FileExists(file);
            if (returnValue)
            {
                SharedCode.MyMwPdmApi.DeleteFile(file);
                returnValue = FilesUsingDbwAclServer.FileExists(file);
            }
            return !(returnValue);
        }
        /// <summary>
        /// Follows the same steps as CopyFile but does not bracket the copy with synch calls. It
        /// adds an existence check of newFile after a reported success.
        /// </summary>
        internal static bool CopyFileSafe(string origFile, string newFile, bool CanOverwrite)
        {
            bool returnValue = false;
            if ((CanOverwrite) || !(FilesUsingDbwAclServer.FileExists(newFile)))
            {
                if (FileExists(origFile))
                {
                    bool okToCopy = true;
                    if (FileExists(newFile))
                    {
                        // This target delete uses the ordinary DeleteFile, so it alone is
                        // bracketed by the synch calls.
                        okToCopy = FilesUsingDbwAclServer.DeleteFile(newFile);
                    }
                    if (okToCopy)
                    {
                        returnValue = SharedCode.MyMwPdmApi.CopyFileUsingDbwAclServer(origFile, newFile);
                        if (returnValue)
                        {
                            // Make sure the file is there..
                            if (!(FilesUsingDbwAclServer.FileExists(newFile)))
                                returnValue = false;
                        }
                    }
                }

            }
            return returnValue;
        }
    }
}
