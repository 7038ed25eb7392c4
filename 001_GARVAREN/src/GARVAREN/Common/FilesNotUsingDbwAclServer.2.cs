using System;
using System.IO;
using System.Reflection;
using SharedCode;



namespace GARVAREN.Common
{
    /// <summary>
    /// Each operation logs exceptions instead of throwing and returns whether the disk ends in the
    /// requested state.
    /// </summary>
    internal class FilesNotUsingDbwAclServer
    {
        internal static bool FileExists(string file)
        {
            return File.Exists(file);
        }

        internal static bool FolderExists(string folder)
        {
            return Directory.Exists(folder);
        }

        internal static bool CreateFolder(string folder)
        {
            bool bSuccess = FolderExists(folder);

            if (!bSuccess)
            {
                try
                {
                    Directory.CreateDirectory(folder);
                }
                catch (Exception err)
                {
                    Log.WriteError(err, "Unable to create folder: " + folder, "FilesNotUsingDbwAclServer", MethodBase.GetCurrentMethod().ToString());
                }

                // Re-checked after the attempt so a failure that was only logged still reports
                // false.
                bSuccess = FolderExists(folder);
            }

            return bSuccess;
        }

        internal static bool DeleteFile(string file)
        {
            bool bSuccess = false;

            if (FileExists(file))
            {
                try
                {
                    File.Delete(file);
                }
                catch (Exception err)
                {
                    Log.WriteError(err, "Unable to delete file: " + file, "FilesNotUsingDbwAclServer", MethodBase.GetCurrentMethod().ToString());
                }

                // Success is re-checked on disk rather than trusted from File.Delete, so a logged
                // failure yields false.
                if (!FileExists(file))
                {
                    bSuccess = true;
                }
            }
            else
            {
                // A file that is already absent counts as deleted, so repeated calls return true.
                bSuccess = true;
            }

            return bSuccess;
        }

        internal static bool CopyFile(string origFile, string newFile, bool CanOverwrite)
        {
            bool bSuccess = false;

            // With CanOverwrite false and newFile already present, returns false without touching
            // either file.
            if (CanOverwrite || !FileExists(newFile))
            {

                if (FileExists(origFile))
                {
                    bool bOkToCopy = true;

                    if (FileExists(newFile))
                    {
                        bOkToCopy = DeleteFile(newFile);
                    }

                    if (bOkToCopy)
                    {
                        try
                        {
                            // File.Copy without an overwrite flag throws if newFile exists, so the
                            // delete above must come first; success is judged by newFile existing
                            // afterwards, not by the absence of an exception.
                            File.Copy(origFile, newFile);
                        }
                        catch (Exception err)
                        {
                            Log.WriteError(err, "Unable to copy file: " + origFile + " to " + newFile, "FilesNotUsingDbwAclServer", MethodBase.GetCurrentMethod().ToString());
                        }

                        bSuccess = FileExists(newFile);
                    }
                }
            }

            return bSuccess;
        }
    }
}
