/*
 * Tries a subclass's list of candidate folders in order and returns the first assembly file that
 * exists there and loads without error. Subclasses only supply the file name, the extension and
 * the folder list, and Resolve does the search. It returns null when no folder yields an assembly,
 * and it logs each step only when useLogging is true.
 */
using static SharedCode;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

/// <summary>
/// Virtual Class for all AssemblyResolvers derived from it
/// </summary>
public abstract class AssemblyResolver
{
    public abstract string FileNameNoExt { get; }
    public abstract string FileExt { get; }
    /// <summary>
    /// Folders are searched in list order and the first one that yields a loaded assembly wins, so
    /// preferred locations belong first.
    /// </summary>
    public abstract List<string> PossibleFolders { get; }

    public virtual Assembly Resolve(bool useLogging)
    {
        if (useLogging)
        {
            Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }

        Assembly curAsm = null;
        foreach (string pathToCheck in this.PossibleFolders)
        {
            // Once an assembly has loaded, the loop still walks the remaining folders but skips
            // them here.
            if (curAsm == null)
            {
                // The name and extension are joined as they are, so "NLog" plus ".dll" gives
                // "NLog.dll"; FileExt therefore carries its own dot.
                string asmLoc = Path.Combine(pathToCheck, this.FileNameNoExt + this.FileExt);
                if (File.Exists(asmLoc))
                {
                    if (useLogging)
                    {
                        Log.WriteDebug("Will try to load: " + asmLoc, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }
                    try
                    {
                        curAsm = Assembly.LoadFrom(asmLoc);
                    }
                    catch (Exception exc)
                    {
                        // A file that exists but fails to load counts the same as a missing one,
                        // and the search moves on to the next folder.
                        curAsm = null;
                        if (useLogging)
                        {
                            Log.WriteError(exc, "Unable to Load Assembly: " + asmLoc, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                        }
                    }
                }
                else
                {
                    if (useLogging)
                    {
                        Log.WriteDebug("Assembly not found: " + asmLoc, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }
                }
            }
        }

        if (useLogging)
        {
            if (curAsm == null)
            {
                Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), "Not Resolved");

            }
            else
            {
                Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), "Resolved");
            }
        }
        return curAsm;
    }
}
