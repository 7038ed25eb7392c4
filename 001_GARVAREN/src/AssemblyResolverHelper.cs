/*
 * Turns an assembly name into a loaded assembly, using a dedicated resolver for a few known names
 * or else a same-named .dll beside the running assembly. ResolveThis is the entry point.
 * GetAsmName matches the text to an AsmNames value, and ResolveFromEnum then builds the matching
 * AssemblyResolver subclass and runs its folder search. Unknown names fall back to a direct load
 * from the executing assembly's directory, and every path returns null when nothing loads.
 */
using static SharedCode;
using System;
using System.IO;
using System.Reflection;
using GARVAREN.Common;

/// <summary>
/// Helper for Resolving certain Assemblies that the exe may not see.
/// </summary>
class AssemblyResolverHelper
{
    #region Assembly Enum
    /// <summary>
    /// Incoming names are matched against these member names, with underscores standing for dots,
    /// so a new entry needs a matching name here and a case in ResolveFromEnum.
    /// </summary>
    private enum AsmNames
    {
        /// <summary>
        /// Undefined is the no-match result, and it sends ResolveThis to the directory fallback.
        /// </summary>
        Undefined
        , MwPdmApi
        , NLog
        , DbwSharedComponents
        , Xceed_Wpf_Toolkit
    }
    #endregion

    #region Enum Methods
    /// <summary>
    /// Pass the AsmNames and retrieved the associated Helper class to resolve any issues with
    /// Assembly Loading, else, this method will return null
    /// </summary>
    private Assembly ResolveFromEnum(AsmNames aName, bool useLogging)
    {
        if (useLogging)
        {
            Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), aName.ToString());
        }

        AssemblyResolver ar = null;
        Assembly curAsm = null;
        switch (aName)
        {
            case AsmNames.MwPdmApi:
                ar = new DaldeRioPdmApi_AsmResolver();
                break;
            case AsmNames.NLog:
                ar = new NLog_AsmResolver();
                break;
            case AsmNames.DbwSharedComponents:
                ar = new DBWSharedComponents_AsmResolver();
                break;
            case AsmNames.Xceed_Wpf_Toolkit:
                ar = new XceedToolkit_AsmResolver();
                break;
            // Undefined, or any value without a case, leaves ar null, so the method returns null
            // without searching anything.
            default:
                ar = null;
                break;
        }
        if (ar != null)
        {
            curAsm = ar.Resolve(useLogging);
        }
        if (useLogging)
        {
            if (curAsm == null)
            {
                Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), aName.ToString() + "|Not Resolved");
            }
            else
            {
                Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), aName.ToString() + "|Resolved");
            }
        }
        return curAsm;
    }

    /// <summary>
    /// Takes the given string and matches it against the enum list
    /// When in doubt, will return Undefined
    /// </summary>
    /// <returns>The matching AsmNames value</returns>
    private AsmNames GetAsmName(string asmName, bool useLogging)
    {
        if (useLogging)
        {
            Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), asmName);
        }

        AsmNames nm = AsmNames.Undefined;
        // Enum.GetValues yields members in value order, so Undefined is compared first; the input
        // "Undefined" therefore matches it and is treated like an unknown name.
        foreach (AsmNames n in Enum.GetValues(typeof(AsmNames)))
        {
            // The comparison ignores case and tries both the raw member name and the name with
            // underscores turned into dots, so "nlog" matches NLog and "Xceed.Wpf.Toolkit" matches
            // Xceed_Wpf_Toolkit. Only a whole-string match counts, so text with extra parts such
            // as a version number does not match. A null asmName throws here.
            if (n.ToString().ToUpper() == asmName.ToUpper() ||
                n.ToString().Replace("_", ".").ToUpper() == asmName.ToUpper() )
            {
                nm = n;
                break;
            }
        }

        if (useLogging)
        {
            Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), asmName + "|" + nm.ToString());
        }
        return nm;
    }
    #endregion

    #region call this to resolve
    /// <summary>
    /// Resolves the given Assembly Name to something meaningful accessible to the application
    /// </summary>
    /// <returns>the assemnly object if located</returns>
    internal Assembly ResolveThis(string asmName, bool useLogging)
    {
        if (useLogging)
        {
            Log.TraceStart(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), asmName);
        }

        Assembly curAsm = null;
        AsmNames nm = GetAsmName(asmName, useLogging);
        // A known name never reaches the directory fallback, even when its resolver finds nothing.
        if (nm != AsmNames.Undefined)
        {
            curAsm = ResolveFromEnum(nm, useLogging);
        }
        else
        {
            // The fallback appends .dll to the given name, so "Foo" is looked for as Foo.dll in
            // the folder that holds the executing assembly.
            string asmLoc = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), asmName + ".dll");
            if (File.Exists(asmLoc))
            {
                try
                {
                    curAsm = Assembly.LoadFrom(asmLoc);
                }
                catch (Exception exc)
                {
                    curAsm = null;
                    if (useLogging)
                    {
                        Log.WriteError(exc, "Unable to Load Assembly: " + asmLoc, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }
                }
            }
            else
            {
                // Missing .resources.dll files are logged as warnings and other missing files as
                // errors; both are written even when useLogging is false.
                if (asmLoc.ToUpper().EndsWith(".RESOURCES.DLL"))
                {
                    //This is a Warning because it is not really something we have control over..  not an error.
                    Log.WriteWarn("Unable to locate assembly: " + asmLoc, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
                else
                {
                    Log.WriteError("Unable to locate assembly: " + asmLoc, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }
        }

        if (useLogging)
        {
            if (curAsm == null)
            {
                Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), asmName + "|Not Resolved");

            }
            else
            {
                Log.TraceEnd(this.GetType().FullName, MethodBase.GetCurrentMethod().ToString(), asmName + "|Resolved");
            }
        }
        return curAsm;
    }
    #endregion
}
