/*
 * Describes where Xceed.Wpf.Toolkit.dll may be found, through overrides of AssemblyResolver: its
 * name without extension, the extension, and one fixed candidate folder.
 */
using System.Collections.Generic;

internal class XceedToolkit_AsmResolver : AssemblyResolver
{
    public override string FileNameNoExt
    {
        get
        {
            return "Xceed.Wpf.Toolkit";
        }
    }

    public override string FileExt
    {
        get
        {
            return ".dll";
        }
    }

    public override List<string> PossibleFolders
    {
        get
        {
            List<string> locs = new List<string>();
            locs.Add(@"C:\Program Files (x86)\Common Files\Dalderio\Shared\MwEc_x64");

            return locs;
        }
    }
}
