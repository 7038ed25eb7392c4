/*
 * Decides which revision labels are valid and which label follows a given one, using one of two
 * schemes chosen by a PDM option read through SharedCode.MyMwPdmApi. The simple scheme reads a
 * flat list from REVISION.LST: a single entry acts as a seed that selects a numeric or alphabetic
 * counting pattern, while several entries form an explicit ordered list. The advanced scheme reads
 * ADV_REVISION.PAR, which can switch on three phases (pre-release, major, minor), each with its
 * own list, plus a separator that joins a major and a minor label, as in "B.2". Configuration is
 * loaded lazily, once per instance, the first time any list, phase flag, separator or FirstRev
 * property is read. The Is... and GetNext... methods build on those properties and on each other.
 */
#region Using Directives

using System;
using System.Text;
using System.Collections.Generic;
using System.IO;

#endregion

// ReSharper disable once CheckNamespace
public class RevisionScheme
{
    /// <summary>
    /// Set at the start of loading (see LoadRevScheme), so it means a load was attempted, not that
    /// it succeeded. A missing or unreadable file leaves the lists empty, and the load is not
    /// retried for this instance.
    /// </summary>
    private bool RevSchemeLoaded = false;
    /// <summary>
    /// Filled only by the simple scheme, with one entry per non-blank, non-comment line of
    /// REVISION.LST in file order. Duplicates are kept.
    /// </summary>
    private List<string> _simpleRevList = new List<string>();
    /// <summary>
    /// The three phase lists are filled only by the advanced scheme. Each is replaced wholesale
    /// when its key appears in the file, so a later line for the same key overrides an earlier one.
    /// </summary>
    private List<string> _preReleaseRevList = new List<string>();
    private List<string> _majorReleaseRevList = new List<string>();
    private List<string> _minorReleaseRevList = new List<string>();

    /// <summary>
    /// Used only to join or split a major label and a minor label. The default "." applies unless
    /// the advanced file sets REV_SEPARATOR.
    /// </summary>
    private string _sepChar = ".";
    /// <summary>
    /// Stays "00" when the loaded scheme gives no first entry. Callers reading FirstRev then get
    /// this value even though no loaded list contains it.
    /// </summary>
    private string _firstRev = "00";

    private string _advRevFile;
    /// <summary>
    /// Computed once from the PAR_DIR option and the fixed file name. It is recomputed on each read
    /// only while the cached value is still null, empty or whitespace.
    /// </summary>
    private string AdvRevFile
    {
        get
        {
            if (string.IsNullOrEmpty(_advRevFile) || string.IsNullOrWhiteSpace(_advRevFile))
            {
                SharedCode.Log.TraceStart(GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
                _advRevFile = Path.Combine(SharedCode.MyMwPdmApi.GetOption("PAR_DIR"), "ADV_REVISION.PAR");
                SharedCode.Log.TraceEnd(GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
            }

            return _advRevFile;
        }
    }

    private string _simpleRevFile;
    /// <summary>
    /// Same caching as AdvRevFile, but built from the LST_DIR option and REVISION.LST.
    /// </summary>
    private string SimpleRevFile
    {
        get
        {
            if (string.IsNullOrEmpty(_simpleRevFile) || string.IsNullOrWhiteSpace(_simpleRevFile))
            {
                SharedCode.Log.TraceStart(GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
                _simpleRevFile = Path.Combine(SharedCode.MyMwPdmApi.GetOption("LST_DIR"), "REVISION.LST");
                SharedCode.Log.TraceEnd(GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
            }

            return _simpleRevFile;
        }
    }

    private bool? _advRevSchemeEnabled;

    /// <summary>
    /// Read once and cached. The option text is upper-cased and compared, so "1", "true", "t", "y"
    /// and "yes" in any case enable the advanced scheme, and any other text, including an empty
    /// string, disables it. After the first read the value is never null again, so callers' "==
    /// true" and "== false" tests behave as plain booleans.
    /// </summary>
    public bool? AdvRevSchemeEnabled
    {
        get
        {
            if (!_advRevSchemeEnabled.HasValue)
            {
                SharedCode.Log.TraceStart(GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
                var usesAdvRev =
                    SharedCode.MyMwPdmApi.GetOption("USE_CUSTOMIZED_SCRIPT_ON_NEW_REVISION").ToUpper();
                switch (usesAdvRev)
                {
                    case "1":
                        _advRevSchemeEnabled = true;
                        break;
                    case "TRUE":
                        _advRevSchemeEnabled = true;
                        break;
                    case "T":
                        _advRevSchemeEnabled = true;
                        break;
                    case "Y":
                        _advRevSchemeEnabled = true;
                        break;
                    case "YES":
                        _advRevSchemeEnabled = true;
                        break;
                    default:
                        _advRevSchemeEnabled = false;
                        break;
                }

                SharedCode.Log.TraceEnd(GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
            }

            return _advRevSchemeEnabled;
        }
    }

    private bool? _configRevsEnabled = null;

    /// <summary>
    /// True only when both SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS and OK_CONFIGURATION_REVISION
    /// satisfy SharedCode.General_Library.StringMeansTrue. The second option is read only if the
    /// first passes. No other member of this class reads this property, and it does not trigger
    /// loading the revision files.
    /// </summary>
    public bool? ConfigRevsEnabled
    {
        get
        {
            if (!_configRevsEnabled.HasValue)
            {
                SharedCode.Log.TraceStart(GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
                // The default is stored before the checks, so a failed check leaves false cached
                // rather than null, and the options are not read again.
                _configRevsEnabled = false;

                var optConfigRevsEnabledStr =
                    SharedCode.MyMwPdmApi.GetOption("SAVE_CONFIGURATIONS_AS_DISTINCT_RECORDS");
                if (SharedCode.General_Library.StringMeansTrue(optConfigRevsEnabledStr))
                {
                    var dslgConfigRevsEnabledStr = SharedCode.MyMwPdmApi.GetOption("OK_CONFIGURATION_REVISION");
                    if (SharedCode.General_Library.StringMeansTrue(dslgConfigRevsEnabledStr))
                    {
                        _configRevsEnabled = true;
                    }
                }

                SharedCode.Log.TraceEnd(GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
            }

            return _configRevsEnabled;
        }
    }

    /// <summary>
    /// Every list, phase-flag, separator and FirstRev getter runs the same lazy-load guard, so
    /// whichever is read first triggers the single load. The lists returned are the internal fields
    /// themselves, so a caller that edits one changes what later checks in this instance see.
    /// </summary>
    public List<string> SimpleRevList
    {
        get
        {
            if (!RevSchemeLoaded)
            {
                LoadRevScheme();
            }

            return _simpleRevList;
        }
    }

    /// <summary>
    /// Empty unless the advanced scheme is on and the file has a REVISIONLISTA line.
    /// </summary>
    public List<string> PreReleaseRevList
    {
        get
        {
            if (!RevSchemeLoaded)
            {
                LoadRevScheme();
            }

            return _preReleaseRevList;
        }
    }

    /// <summary>
    /// Empty unless the advanced scheme is on and the file has a REVISIONLISTB line.
    /// </summary>
    public List<string> MajorReleaseRevList
    {
        get
        {
            if (!RevSchemeLoaded)
            {
                LoadRevScheme();
            }

            return _majorReleaseRevList;
        }
    }

    /// <summary>
    /// Empty unless the advanced scheme is on and the file has a REVISIONLISTC line.
    /// </summary>
    public List<string> MinorReleaseRevList
    {
        get
        {
            if (!RevSchemeLoaded)
            {
                LoadRevScheme();
            }

            return _minorReleaseRevList;
        }
    }

    /// <summary>
    /// The phase flags default to off. Only REV_PHASE_A, REV_PHASE_B and REV_PHASE_C lines in the
    /// advanced file turn them on, so under the simple scheme all three stay false.
    /// </summary>
    private bool _preReleaseEnabled = false;
    private bool _majorReleaseEnabled = false;
    private bool _minorReleaseEnabled = false;

    public bool PreReleaseEnabled
    {
        get
        {
            if (!RevSchemeLoaded)
            {
                LoadRevScheme();
            }

            return _preReleaseEnabled;
        }
    }

    public bool MajorReleaseEnabled
    {
        get
        {
            if (!RevSchemeLoaded)
            {
                LoadRevScheme();
            }

            return _majorReleaseEnabled;
        }
    }

    public bool MinorReleaseEnabled
    {
        get
        {
            if (!RevSchemeLoaded)
            {
                LoadRevScheme();
            }

            return _minorReleaseEnabled;
        }
    }

    public string SeparatorCharacter
    {
        get
        {
            if (!RevSchemeLoaded)
            {
                LoadRevScheme();
            }

            return _sepChar;
        }
    }

    /// <summary>
    /// Under the simple scheme this is the first list entry. Under the advanced scheme it is the
    /// first entry of the first enabled, non-empty phase list, checked in the order pre, major,
    /// minor. Otherwise it keeps the default "00".
    /// </summary>
    public string FirstRev
    {
        get
        {
            if (!RevSchemeLoaded)
            {
                LoadRevScheme();
            }

            return _firstRev;
        }
    }

    #region Public Functions

    /// <summary>
    /// The loaded flag is set before either file is read, because both loaders read public
    /// properties such as SimpleRevList, PreReleaseEnabled and FirstRev. Their guard would
    /// otherwise call back into this method and recurse without end. Only one scheme is loaded, so
    /// the other scheme's lists and flags keep their defaults.
    /// </summary>
    private void LoadRevScheme()
    {
        RevSchemeLoaded = true;
        if (AdvRevSchemeEnabled == true)
        {
            LoadAdvancedRevScheme();
        }
        else
        {
            LoadSimpleRevScheme();
        }
    }

    /// <summary>
    /// Parses REVISION.LST into _simpleRevList and then derives FirstRev from it. If the file is
    /// absent, only an error is logged and the list stays empty.
    /// </summary>
    private void LoadSimpleRevScheme()
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString());
        if (File.Exists(SimpleRevFile))
        {
            StreamReader srLstFile = null;
            try
            {
                // If opening fails, the error is logged and the reader stays null, so parsing is
                // skipped. The list stays empty and FirstRev keeps "00".
                srLstFile = new StreamReader(SimpleRevFile, Encoding.ASCII);
            }
            catch (Exception e)
            {
                SharedCode.Log.WriteError(e, "Unable to read simple rev file: " + SimpleRevFile, GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
                srLstFile = null;
            }

            if (srLstFile != null)
            {
                while (!srLstFile.EndOfStream)
                {
                    var temp = srLstFile.ReadLine();
                    if (temp.Length > 0)
                    {
                        // Tabs become spaces before trimming so that tab-padded lines trim fully.
                        // Only outer whitespace is removed: "\tA 1 " becomes "A 1", with the inner
                        // space kept.
                        temp = temp.Replace("\t", " ");
                        temp = temp.Trim();
                        // Lines whose first non-blank character is ";" are comments. Blank lines
                        // are dropped here too, since trimming can empty a line that was not empty
                        // before.
                        if (temp.Length > 0 && temp.Substring(0, 1) != ";")
                        {
                            // File order matters, because FirstRev takes entry 0 and next-revision
                            // lookups walk this list.
                            _simpleRevList.Add(temp);
                        }
                    }
                }

                srLstFile.Close();
            }
        }
        else
        {
            SharedCode.Log.WriteError("Unable to find simple rev file " + SimpleRevFile, GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
        }

        // Reading the property here does not reload, because the loaded flag is already set.
        // Example: lines "; revs", "A", "B" give the list [A, B] and FirstRev "A". A lone line
        // "00" gives one entry, which turns on the numeric pattern mode.
        if (SimpleRevList.Count > 0)
        {
            _firstRev = SimpleRevList[0];
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString());
    }

    /// <summary>
    /// Parses ADV_REVISION.PAR as NAME=VALUE lines into the phase flags, separator and phase lists,
    /// then derives FirstRev and optionally logs the result. As with the simple file, blank lines
    /// and lines starting with ";" are skipped.
    /// </summary>
    private void LoadAdvancedRevScheme()
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString());
        if (File.Exists(AdvRevFile))
        {
            StreamReader srParFile = null;
            try
            {
                srParFile = new StreamReader(AdvRevFile, Encoding.ASCII);
            }
            catch (Exception e)
            {
                SharedCode.Log.WriteError(e, "Unable to read advanced rev file: " + AdvRevFile, GetType().FullName,
                    System.Reflection.MethodBase.GetCurrentMethod().ToString());
                srParFile = null;
            }

            if (srParFile != null)
            {
                while (!srParFile.EndOfStream)
                {
                    var temp = srParFile.ReadLine();
                    if (temp.Length > 0)
                    {
                        temp = temp.Replace("\t", " ");
                        temp = temp.Trim();
                        // A line must contain "=" to be considered. Lines without one are ignored
                        // silently.
                        if (temp.Length > 0 && temp.Substring(0, 1) != ";" && temp.IndexOf("=") >= 0)
                        {
                            // The line is split on every "=", so exactly one "=" is allowed:
                            // "REVISIONLISTA=A=B" gives three parts and is ignored. Name and value
                            // are not trimmed around the "=", so "REV_PHASE_A = 1" yields the name
                            // "REV_PHASE_A ", which matches no key.
                            var temp2 = new List<string>(temp.Split(new [] { "=" }, StringSplitOptions.None));
                            if (temp2.Count == 2)
                            {
                                var paramName = temp2[0];
                                var paramVal = temp2[1];

                                // Keys are matched case-insensitively. Unknown keys are ignored
                                // without logging.
                                switch (paramName.ToUpper())
                                {
                                    case "REV_PHASE_A":
                                        // Accepts the same five truthy spellings as
                                        // AdvRevSchemeEnabled, in any case. Any other value,
                                        // including a blank, turns the phase off, and a later line
                                        // for the same key overrides an earlier one.
                                        switch (paramVal.ToUpper())
                                        {
                                            case "1":
                                                _preReleaseEnabled = true;
                                                break;
                                            case "TRUE":
                                                _preReleaseEnabled = true;
                                                break;
                                            case "T":
                                                _preReleaseEnabled = true;
                                                break;
                                            case "YES":
                                                _preReleaseEnabled = true;
                                                break;
                                            case "Y":
                                                _preReleaseEnabled = true;
                                                break;
                                            default:
                                                _preReleaseEnabled = false;
                                                break;
                                        }

                                        break;
                                    case "REV_PHASE_B":
                                        switch (paramVal.ToUpper())
                                        {
                                            case "1":
                                                _majorReleaseEnabled = true;
                                                break;
                                            case "TRUE":
                                                _majorReleaseEnabled = true;
                                                break;
                                            case "T":
                                                _majorReleaseEnabled = true;
                                                break;
                                            case "YES":
                                                _majorReleaseEnabled = true;
                                                break;
                                            case "Y":
                                                _majorReleaseEnabled = true;
                                                break;
                                            default:
                                                _majorReleaseEnabled = false;
                                                break;
                                        }

                                        break;
                                    case "REV_PHASE_C":
                                        switch (paramVal.ToUpper())
                                        {
                                            case "1":
                                                _minorReleaseEnabled = true;
                                                break;
                                            case "TRUE":
                                                _minorReleaseEnabled = true;
                                                break;
                                            case "T":
                                                _minorReleaseEnabled = true;
                                                break;
                                            case "YES":
                                                _minorReleaseEnabled = true;
                                                break;
                                            case "Y":
                                                _minorReleaseEnabled = true;
                                                break;
                                            default:
                                                _minorReleaseEnabled = false;
                                                break;
                                        }

                                        break;
                                    case "REV_SEPARATOR":
                                        // Taken verbatim, so the separator can be longer than one
                                        // character or empty if nothing follows the "=".
                                        _sepChar = paramVal;
                                        break;
                                    case "REVISIONLISTA":
                                        // The value is split on commas without trimming and
                                        // without dropping empty pieces: "A, B,,C" gives ["A", "
                                        // B", "", "C"]. An entry with a stray space never matches
                                        // a label without one.
                                        _preReleaseRevList =
                                            new List<string>(paramVal.Split(new [] { "," }, StringSplitOptions.None));
                                        break;
                                    case "REVISIONLISTB":
                                        _majorReleaseRevList =
                                            new List<string>(paramVal.Split(new [] { "," }, StringSplitOptions.None));
                                        break;
                                    case "REVISIONLISTC":
                                        _minorReleaseRevList =
                                            new List<string>(paramVal.Split(new [] { "," }, StringSplitOptions.None));
                                        break;
                                }
                            }
                        }
                    }
                }

                srParFile.Close();
            }
        }
        else
        {
            SharedCode.Log.WriteError("Unable to find advanced rev file " + AdvRevFile, GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
        }

        // FirstRev priority example: with the pre phase enabled and list "P1,P2", and major list
        // "A,B", FirstRev is "P1". With the pre phase disabled it is "A". If no enabled phase has
        // entries, it stays "00".
        if (PreReleaseEnabled && PreReleaseRevList.Count > 0)
        {
            _firstRev = PreReleaseRevList[0];
        }
        else if (MajorReleaseEnabled && MajorReleaseRevList.Count > 0)
        {
            _firstRev = MajorReleaseRevList[0];
        }
        else if (MinorReleaseEnabled && MinorReleaseRevList.Count > 0)
        {
            _firstRev = MinorReleaseRevList[0];
        }

        // Only when debug logging is on, the three lists are comma-joined for the log. Reading the
        // properties here does not reload, because the loaded flag is already set.
        if (SharedCode.Log.IsDebugEnabled())
        {
            var preRelRevs = new StringBuilder("");
            var majorRelRevs = new StringBuilder("");
            var minorRelRevs = new StringBuilder("");
            foreach (var rev in PreReleaseRevList)
            {
                if (preRelRevs.ToString() == "")
                {
                    preRelRevs.Append(rev);
                }
                else
                {
                    preRelRevs.Append("," + rev);
                }
            }

            foreach (var rev in MajorReleaseRevList)
            {
                if (majorRelRevs.ToString() == "")
                {
                    majorRelRevs.Append(rev);
                }
                else
                {
                    majorRelRevs.Append("," + rev);
                }
            }

            foreach (var rev in MinorReleaseRevList)
            {
                if (minorRelRevs.ToString() == "")
                {
                    minorRelRevs.Append(rev);
                }
                else
                {
                    minorRelRevs.Append("," + rev);
                }
            }

            SharedCode.Log.WriteDebug("PreRelease Enabled: " + PreReleaseEnabled.ToString(), GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
            SharedCode.Log.WriteDebug("Major Release Enabled: " + MajorReleaseEnabled.ToString(), GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
            SharedCode.Log.WriteDebug("Minor Release Enabled: " + MinorReleaseEnabled.ToString(), GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
            SharedCode.Log.WriteDebug("Separator Character: " + SeparatorCharacter, GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
            SharedCode.Log.WriteDebug("PreReleaseRevs: " + preRelRevs, GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
            SharedCode.Log.WriteDebug("Major Release Revs: " + majorRelRevs, GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
            SharedCode.Log.WriteDebug("Minor Release Revs: " + minorRelRevs, GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
            SharedCode.Log.WriteDebug("Very First Rev: " + FirstRev, GetType().FullName,
                System.Reflection.MethodBase.GetCurrentMethod().ToString());
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString());
    }

    /// <summary>
    /// Case-insensitive exact match against the pre-release list. It returns false whenever the
    /// advanced scheme or the pre phase is off, even if the label is listed. Example: list [P1, P2]
    /// and rev "p2" gives true.
    /// </summary>
    public bool IsPreRelease(string rev)
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), rev);
        var retVal = false;
        if (AdvRevSchemeEnabled == true && PreReleaseEnabled == true)
        {
            foreach (var preReleaseRev in PreReleaseRevList)
            {
                if (preReleaseRev.ToUpper() == rev.ToUpper())
                {
                    retVal = true;
                    break;
                }
            }
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), (rev + "|" + retVal.ToString()));
        return retVal;
    }

    /// <summary>
    /// Case-insensitive exact match against the major list. It returns false whenever the advanced
    /// scheme or the major phase is off.
    /// </summary>
    public bool IsMajorRelease(string rev)
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), rev);
        var retVal = false;
        if (AdvRevSchemeEnabled == true && MajorReleaseEnabled == true)
        {
            foreach (var majorReleaseRev in MajorReleaseRevList)
            {
                if (majorReleaseRev.ToUpper() == rev.ToUpper())
                {
                    retVal = true;
                    break;
                }
            }
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), (rev + "|" + retVal.ToString()));
        return retVal;
    }

    /// <summary>
    /// A minor label is a major label, the separator, then a minor entry. Example with separator
    /// ".", majors [A, B] and minors [1, 2]: "B.2" is true, "B.3" is false, and "C.1" is false.
    /// "B.2.1" is false because it splits into three parts. The major check also requires the major
    /// phase to be enabled.
    /// </summary>
    public bool IsMinorRelease(string rev)
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), rev);
        var retVal = false;
        if (AdvRevSchemeEnabled == true && MinorReleaseEnabled == true)
        {
            var temp = new List<string>(rev.Split(new [] { SeparatorCharacter }, StringSplitOptions.None));
            if (temp.Count == 2)
            {
                var temp1 = temp[0];
                var temp2 = temp[1];

                if (IsMajorRelease(temp1))
                {
                    foreach (var minorReleaseRev in MinorReleaseRevList)
                    {
                        if (minorReleaseRev.ToUpper() == temp2.ToUpper())
                        {
                            retVal = true;
                            break;
                        }
                    }
                }
            }
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), (rev + "|" + retVal.ToString()));
        return retVal;
    }

    /// <summary>
    /// Under the advanced scheme a label is valid if any phase check accepts it. Under the simple
    /// scheme, validity depends on the list size: one entry means pattern mode, several mean list
    /// membership, and zero entries make every label invalid.
    /// </summary>
    public bool IsValidRelease(string rev)
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), rev);
        var retVal = false;
        if (AdvRevSchemeEnabled == true)
        {
            if (IsMajorRelease(rev) || IsPreRelease(rev) || IsMinorRelease(rev))
            {
                retVal = true;
            }
        }
        else if (SimpleRevList.Count == 1)
        {
            // A single-entry list acts as a seed. Only the listed numeric seeds and "A" select a
            // pattern; any other seed, such as "X", leaves every label invalid.
            switch (FirstRev.ToUpper())
            {
                case "0":
                case "1":
                case "00":
                case "01":
                case "000":
                case "001":
                    int intRev;
                    // Numeric mode needs a non-negative integer at least as long as the seed. With
                    // seed "00", "05" and "123" are valid, but "5" is not because it is shorter.
                    // Digit strings too large for int fail the parse and are invalid.
                    if (int.TryParse(rev, out intRev) && intRev >= 0 && (rev.Length >= FirstRev.Length))
                        retVal = true;
                    break;
                case "A":
                    // Alphabetic mode accepts labels made only of letters A to Z, in any case.
                    // "AB" passes, but "A1" fails at the "1" and the loop stops there. An empty
                    // label passes because the loop never runs.
                    var flag = true;
                    for (var counter = 0; counter < rev.Length; counter++)
                    {
                        switch (rev.Substring(counter, 1).ToUpper())
                        {
                            case "A":
                                break;
                            case "B":
                                break;
                            case "C":
                                break;
                            case "D":
                                break;
                            case "E":
                                break;
                            case "F":
                                break;
                            case "G":
                                break;
                            case "H":
                                break;
                            case "I":
                                break;
                            case "J":
                                break;
                            case "K":
                                break;
                            case "L":
                                break;
                            case "M":
                                break;
                            case "N":
                                break;
                            case "O":
                                break;
                            case "P":
                                break;
                            case "Q":
                                break;
                            case "R":
                                break;
                            case "S":
                                break;
                            case "T":
                                break;
                            case "U":
                                break;
                            case "V":
                                break;
                            case "W":
                                break;
                            case "X":
                                break;
                            case "Y":
                                break;
                            case "Z":
                                break;
                            default:
                                flag = false;
                                break;
                        }

                        if (!flag)
                        {
                            break;
                        }
                    }

                    if (flag) retVal = true;
                    break;
            }
        }
        else if (SimpleRevList.Count > 1)
        {
            // With several entries, the label must match one of them case-insensitively. No
            // pattern is applied.
            foreach (var simpleRev in SimpleRevList)
            {
                if (simpleRev.ToUpper() == rev.ToUpper())
                {
                    retVal = true;
                    break;
                }
            }
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), (rev + "|" + retVal.ToString()));
        return retVal;
    }

    /// <summary>
    /// Returns "" unless the advanced scheme and pre phase are on and rev is a listed pre-release.
    /// Otherwise it returns whatever SharedCode.General_Library.GetNextValueInList gives for rev in
    /// the pre-release list.
    /// </summary>
    public string GetNextPreRelease(string rev)
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), rev);
        var retVal = "";
        if (AdvRevSchemeEnabled == true && PreReleaseEnabled == true)
        {
            if (IsPreRelease(rev))
            {
                retVal = SharedCode.General_Library.GetNextValueInList(rev, PreReleaseRevList);
            }
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), (rev + "|" + retVal));
        return retVal;
    }

    /// <summary>
    /// Returns "" when the advanced scheme or major phase is off, or when rev belongs to no phase.
    /// The check order matters: a label listed as both pre-release and major takes the pre-release
    /// branch.
    /// </summary>
    public string GetNextMajorRelease(string rev)
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), rev);
        var retVal = "";
        if (AdvRevSchemeEnabled == true && MajorReleaseEnabled == true)
        {
            // Leaving the pre-release phase jumps to the first major entry. With majors [A, B],
            // "P2" gives "A". If the major list is empty, the result stays "".
            if (IsPreRelease(rev))
            {
                if (MajorReleaseRevList.Count > 0)
                {
                    retVal = MajorReleaseRevList[0];
                }
            }
            else if (IsMajorRelease(rev))
            {
                // For a major label, the result is whatever GetNextValueInList returns for rev in
                // the major list.
                retVal = SharedCode.General_Library.GetNextValueInList(rev, MajorReleaseRevList);
            }
            else if (IsMinorRelease(rev))
            {
                // A minor label advances on its major part. With separator ".", "B.2" recurses as
                // GetNextMajorRelease("B"), giving the major after "B". The recursion ends after
                // one level because "B" is already known to be a pre-release or major label.
                var temp = new List<string>(rev.Split(new [] { SeparatorCharacter }, StringSplitOptions.None));
                var temp1 = temp[0];
                retVal = GetNextMajorRelease(temp1);
            }
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), (rev + "|" + retVal));
        return retVal;
    }

    /// <summary>
    /// Returns "" when the advanced scheme or minor phase is off, or when rev is neither a major
    /// nor a minor label. Major is checked first.
    /// </summary>
    public string GetNextMinorRelease(string rev)
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), rev);
        var retVal = "";
        if (AdvRevSchemeEnabled == true && MinorReleaseEnabled == true)
        {
            if (IsMajorRelease(rev))
            {
                if (MinorReleaseRevList.Count > 0)
                {
                    var temp2 = MinorReleaseRevList[0];
                    // A major label starts its first minor. With separator "." and minors [1, 2],
                    // "B" gives "B.1". If the minor list is empty, the result stays "".
                    retVal = rev + SeparatorCharacter + temp2;
                }
            }
            else if (IsMinorRelease(rev))
            {
                // A minor label keeps its major part and advances the minor part through
                // GetNextValueInList. "B.1" gives "B." followed by the helper's result for "1".
                // Splitting is safe here because IsMinorRelease has just confirmed exactly two
                // parts.
                var temp = new List<string>(rev.Split(new [] { SeparatorCharacter }, StringSplitOptions.None));
                var temp1 = temp[0];
                var temp2 = temp[1];
                var temp3 = SharedCode.General_Library.GetNextValueInList(temp2, MinorReleaseRevList);
                retVal = temp1 + SeparatorCharacter + temp3;
            }
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), (rev + "|" + retVal));
        return retVal;
    }

    /// <summary>
    /// Works only when the advanced scheme is off, and returns "" otherwise. A single-entry list
    /// counts through the seed's pattern, several entries defer to the list, and an empty list
    /// gives "".
    /// </summary>
    public string GetNextSimpleRelease(string rev)
    {
        SharedCode.Log.TraceStart(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), rev);
        var retVal = "";
        if (AdvRevSchemeEnabled == false)
        {
            if (SimpleRevList.Count == 1)
            {
                // Labels that fail the same pattern rules as IsValidRelease get "". With seed
                // "001", "7" is too short and yields "".
                if (IsValidRelease(rev))
                {
                    switch (FirstRev.ToUpper())
                    {
                        case "0":
                        case "1":
                        case "00":
                        case "01":
                        case "000":
                        case "001":
                            int intRev;
                            if (int.TryParse(rev, out intRev) && intRev >= 0)
                            {
                                // The number is incremented and left-padded with zeros to the
                                // seed's length, and never truncated. With seed "00": "05" gives
                                // "06", "09" gives "10", and "99" gives "100".
                                var temp1 = (intRev + 1).ToString();
                                while (temp1.Length < FirstRev.Length)
                                {
                                    temp1 = "0" + temp1;
                                }

                                retVal = temp1;
                            }

                            break;
                        case "A":
                            // Input is matched case-insensitively and the output is upper case.
                            // The table runs A to Z, then AA to AZ, then BA. Letter labels outside
                            // the table, such as "BA" or "ZZ", pass IsValidRelease but still get
                            // "".
                            switch (rev.ToUpper())
                            {
                                case "A":
                                    retVal = "B";
                                    break;
                                case "B":
                                    retVal = "C";
                                    break;
                                case "C":
                                    retVal = "D";
                                    break;
                                case "D":
                                    retVal = "E";
                                    break;
                                case "E":
                                    retVal = "F";
                                    break;
                                case "F":
                                    retVal = "G";
                                    break;
                                case "G":
                                    retVal = "H";
                                    break;
                                case "H":
                                    retVal = "I";
                                    break;
                                case "I":
                                    retVal = "J";
                                    break;
                                case "J":
                                    retVal = "K";
                                    break;
                                case "K":
                                    retVal = "L";
                                    break;
                                case "L":
                                    retVal = "M";
                                    break;
                                case "M":
                                    retVal = "N";
                                    break;
                                case "N":
                                    retVal = "O";
                                    break;
                                case "O":
                                    retVal = "P";
                                    break;
                                case "P":
                                    retVal = "Q";
                                    break;
                                case "Q":
                                    retVal = "R";
                                    break;
                                case "R":
                                    retVal = "S";
                                    break;
                                case "S":
                                    retVal = "T";
                                    break;
                                case "T":
                                    retVal = "U";
                                    break;
                                case "U":
                                    retVal = "V";
                                    break;
                                case "V":
                                    retVal = "W";
                                    break;
                                case "W":
                                    retVal = "X";
                                    break;
                                case "X":
                                    retVal = "Y";
                                    break;
                                case "Y":
                                    retVal = "Z";
                                    break;
                                case "Z":
                                    retVal = "AA";
                                    break;
                                case "AA":
                                    retVal = "AB";
                                    break;
                                case "AB":
                                    retVal = "AC";
                                    break;
                                case "AC":
                                    retVal = "AD";
                                    break;
                                case "AD":
                                    retVal = "AE";
                                    break;
                                case "AE":
                                    retVal = "AF";
                                    break;
                                case "AF":
                                    retVal = "AG";
                                    break;
                                case "AG":
                                    retVal = "AH";
                                    break;
                                case "AH":
                                    retVal = "AI";
                                    break;
                                case "AI":
                                    retVal = "AJ";
                                    break;
                                case "AJ":
                                    retVal = "AK";
                                    break;
                                case "AK":
                                    retVal = "AL";
                                    break;
                                case "AL":
                                    retVal = "AM";
                                    break;
                                case "AM":
                                    retVal = "AN";
                                    break;
                                case "AN":
                                    retVal = "AO";
                                    break;
                                case "AO":
                                    retVal = "AP";
                                    break;
                                case "AP":
                                    retVal = "AQ";
                                    break;
                                case "AQ":
                                    retVal = "AR";
                                    break;
                                case "AR":
                                    retVal = "AS";
                                    break;
                                case "AS":
                                    retVal = "AT";
                                    break;
                                case "AT":
                                    retVal = "AU";
                                    break;
                                case "AU":
                                    retVal = "AV";
                                    break;
                                case "AV":
                                    retVal = "AW";
                                    break;
                                case "AW":
                                    retVal = "AX";
                                    break;
                                case "AX":
                                    retVal = "AY";
                                    break;
                                case "AY":
                                    retVal = "AZ";
                                    break;
                                case "AZ":
                                    retVal = "BA";
                                    break;
                            }

                            break;
                    }
                }
            }
            else if (SimpleRevList.Count > 1)
            {
                // With several entries, the result is whatever GetNextValueInList returns for rev
                // in the simple list. Validity is not checked first on this path.
                retVal = SharedCode.General_Library.GetNextValueInList(rev, SimpleRevList);
            }
        }

        SharedCode.Log.TraceEnd(GetType().FullName,
            System.Reflection.MethodBase.GetCurrentMethod().ToString(), (rev + "|" + retVal));
        return retVal;
    }

    #endregion
}
