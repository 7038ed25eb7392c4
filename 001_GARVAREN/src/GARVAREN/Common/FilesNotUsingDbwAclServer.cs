using System;
using System.IO;
using System.Reflection;
using static SharedCode;

namespace GARVAREN.Common
{
    /// <summary>
    /// Local System.IO operations. Copies mark the new file read-only. Deletes clear that flag
    /// first, since File.Delete throws on read-only files. Each operation logs exceptions instead
    /// of throwing and returns whether the disk ends in the requested state.
    /// </summary>
    class FilesNotUsingDbwAclServer
    {
        /// <summary>
        /// Returns true if the folder already exists or exists after creation. CreateDirectory also
        /// creates any missing parent folders.
        /// </summary>
        internal static bool CreateFolder(string fld)
        {
            bool returnValue = true;
            if (!FolderExists(fld))
            {
                try
                {
                    System.IO.Directory.CreateDirectory(fld);
                }
                catch (Exception err)
                {
                    Log.WriteError(err, "Unable to create folder: " + fld, "FilesNotUsingDbwAclServer", MethodBase.GetCurrentMethod().ToString());
                }

                // Re-checked after the attempt so a failure that was only logged still reports
                // false.
                if (!FolderExists(fld))
                {
                    returnValue = false;
                }
            }
            return returnValue;
        }
        /// <summary>
        /// With CanOverwrite false and newFile already present, returns false without touching
        /// either file.
        /// </summary>
        internal static bool CopyFile(string origFile, string newFile, bool CanOverwrite)
        {
            bool rtnVal = false;
            if ((CanOverwrite) || (!System.IO.File.Exists(newFile)))
            {
                if (System.IO.File.Exists(origFile))
                {
                    string dir = System.IO.Path.GetDirectoryName(newFile);
                    // The target folder is never created here. If it is missing, the copy is
                    // skipped and false is returned.
                    if (SharedCode.MyMwPdmApi.FolderExists(dir))
                    {
                        // An existing (read-only) target is deleted first, so the copy can't fail on it.
                        if (DeleteFile(newFile))
                        {
                            try
                            {
                                File.Copy(origFile, newFile, CanOverwrite);
                            }
                            catch (Exception err)
                            {
                                Log.WriteError(err, "Unable to copy file: " + origFile + " to " + newFile, "FilesNotUsingDbwAclServer", MethodBase.GetCurrentMethod().ToString());
                            }
                            // Success is judged by newFile existing afterwards, not by the absence
                            // of an exception.
                            if (System.IO.File.Exists(newFile))
                            {
                                SharedCode.MyMwPdmApi.SetReadOnlyFlag(newFile);
                                rtnVal = true;
                            }
                        }
                    }
                }

            }
            return rtnVal;
        }
        /// <summary>
        /// Returns true also when the file did not exist to begin with.
        /// </summary>
        internal static bool DeleteFile(string file)
        {
            bool returnValue = SharedCode.MyMwPdmApi.FileExists(file);
            if (returnValue)
            {
                SharedCode.MyMwPdmApi.RemoveReadOnlyFlag(file);
                try
                {
                    System.IO.File.Delete(file);
                }
                catch (Exception err)
                {
                    Log.WriteError(err, "Unable to delete file: " + file, "FilesNotUsingDbwAclServer", MethodBase.GetCurrentMethod().ToString());
                }
                // Success is re-checked on disk rather than trusted from File.Delete, so a logged
                // failure yields false.
                returnValue = SharedCode.MyMwPdmApi.FileExists(file);
            }
            return !(returnValue);
        }
        internal static bool FileExists(string file)
        {
            return System.IO.File.Exists(file);
        }
        internal static bool FolderExists(string folder)
        {
            return System.IO.Directory.Exists(folder);
        }
    }
}
