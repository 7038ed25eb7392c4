using System;
using System.Collections.Generic;
using Microsoft.Win32;

/// <summary>
/// Small helpers shared by the applications.
/// </summary>
public class GeneralLibrary
{
    /// <summary>Local time as yyyyMMdd_HHmmss; callers take the first 8 characters as the date.</summary>
    public string GetDateAndTimeString()
    {
        return DateTime.Now.ToString("yyyyMMdd_HHmmss");
    }

    /// <summary>
    /// A value under a key named with its hive (HKEY_LOCAL_MACHINE\...), "" when the key or value
    /// is missing or can't be read.
    /// </summary>
    public string ReadRegistryValue(string keyName, string valueName)
    {
        string res = "";
        try
        {
            res = Convert.ToString(Registry.GetValue(keyName, valueName, "")) ?? "";
        }
        catch (Exception ex)
        {
            SharedCode.Log.WriteError(ex, "Unable to read registry value " + keyName + "\\" + valueName, this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString());
        }
        return res;
    }

    /// <summary>"1", "TRUE", "YES", "Y" and "ON", in any case and with spaces around, mean true.</summary>
    public bool StringMeansTrue(string value)
    {
        switch ((value ?? "").Trim().ToUpper())
        {
            case "1":
            case "TRUE":
            case "YES":
            case "Y":
            case "ON":
                return true;
            default:
                return false;
        }
    }

    /// <summary>The entry after value in the list; "" when value is the last entry or not in the list.</summary>
    public string GetNextValueInList(string value, List<string> list)
    {
        int idx = list.IndexOf(value);
        return (idx >= 0 && idx < list.Count - 1) ? list[idx + 1] : "";
    }

    /// <summary>
    /// Entries are removed in the order given, so removals can join text: "ab-c" with "-", "bc"
    /// becomes "abc", then "a".
    /// </summary>
    public static string RemoveCharactersInString(string s, params string[] a)
    {
        foreach (string value in a)
        {
            s = s.Replace(value, "");
        }
        return s;
    }
}
