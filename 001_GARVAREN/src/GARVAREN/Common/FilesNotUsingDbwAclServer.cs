using System.IO;

namespace GARVAREN.Common
{
    /// <summary>
    /// Local System.IO operations. Copies mark the new file read-only. Deletes clear that flag
    /// first, since File.Delete throws on read-only files.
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
                System.IO.Directory.CreateDirectory(fld);
                if (!FolderExists(fld))
                {
                    returnValue = false;
                }
            }
            return returnValue;
        }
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
                        // If a throw happens, it is the caller's responsibility to catch
                        File.Copy(origFile, newFile, CanOverwrite);
                        if (System.IO.File.Exists(newFile))
                        {
                            SharedCode.MyMwPdmApi.SetReadOnlyFlag(newFile);
                            rtnVal = true;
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
                // If a throw happens, it is the caller's responsibility to catch
                System.IO.File.Delete(file);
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
