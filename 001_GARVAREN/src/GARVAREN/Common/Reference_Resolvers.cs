using System.Collections.Generic;
namespace GARVAREN.Common
{

        /// <summary>
        /// Resolves the NLog library from the shared install folder rather than shipping it
        /// alongside the add-in.
        /// </summary>
        class NLog_AsmResolver : AssemblyResolver
        {
            // Through the help of a utility class, AssemblyResolver, we can avoid having the NLog.dll as a reference to our application
            // Otherwise, during deployment, it would become a dependency of the application and would need redistribution
            // Instead, we can just put the user config file on the end user's machine and never have to worry about the reference again
            public override string FileNameNoExt
            {
                get
                {
                    return "NLog";
                }
            }
            public override string FileExt { get { return ".dll"; } }
            /// <summary>
            /// Only this one folder is searched; a different install location makes the library
            /// unresolvable.
            /// </summary>
            public override List<string> PossibleFolders
            {
                get { return new List<string>() { @"C:\Program Files (x86)\Common Files\Dalderio\GARVAREN\Shared" }; }
            }


        }

        /// <summary>
        /// Resolves the PDM API library by name from a fixed install folder, so it need not ship
        /// with this add-in.
        /// </summary>
        class DaldeRioPdmApi_AsmResolver : AssemblyResolver
        {
            public override string FileNameNoExt
            {
                get
                {
                    return "MwPDMApi";
                }
            }
            public override string FileExt { get { return ".dll"; } }
            public override List<string> PossibleFolders
            {
                get { return new List<string>() { @"C:\Program Files (x86)\Common Files\Dalderio\Shared" }; }
            }


        }

        /// <summary>
        /// Resolves the DBWorks shared components from the same fixed install folder as the PDM
        /// API library.
        /// </summary>
        class DBWSharedComponents_AsmResolver : AssemblyResolver
        {
            public override string FileNameNoExt { get { return "DbwSharedComponents"; } }
            public override string FileExt { get { return ".dll"; } }
            public override List<string> PossibleFolders
            {
                get { return new List<string>() { @"C:\Program Files (x86)\Common Files\Dalderio\Shared" }; }
            }
        }
}
