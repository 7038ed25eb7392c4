/*
 * Saves and restores WPF window placement in a text file for each application,
 * <AppName>_Windows.PAR, in the PDM user folder. WindowsManager keeps one WindowPositions per
 * upper-cased application name, plus a current one that every file operation uses, and SharedCode
 * switches it. Each line reads "WindowName|Key|Value", where Key is Position (top,left as
 * percentages of the primary screen), Height, Width or STATE. Blank lines and lines starting with
 * ";" are skipped when parsing. Loading applies one window's lines. Saving rewrites the file
 * without that window's old lines and appends new ones. Reset, import and export delete or copy
 * the whole file.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.IO;
using System.Reflection;
using System.Globalization;

public class WindowsManager : IWindowsManager
{
    /// <summary>
    /// Keys are upper-cased, so application names match regardless of case.
    /// </summary>
    internal Dictionary<string, WindowPositions> AllApplicationWindows = new Dictionary<string, WindowPositions>();
    /// <summary>
    /// Null until AddApplication runs; every public method dereferences it, so an application must
    /// be added first.
    /// </summary>
    private WindowPositions CurrentWindowPosition = null;
    /// <summary>
    /// An unknown name leaves the current application as it was.
    /// </summary>
    internal void SetCurrentWindowPositions(string appName)
    {
        if (AllApplicationWindows.ContainsKey(appName.ToUpper()))
        {
            this.CurrentWindowPosition = AllApplicationWindows[appName.ToUpper()];
        }
    }
    /// <summary>
    /// A new name gets its own WindowPositions and becomes current. A known name is simply made
    /// current again.
    /// </summary>
    internal void AddApplication(string appName)
    {
        if (!(AllApplicationWindows.ContainsKey(appName.ToUpper())))
        {
            WindowPositions windowPositions = new WindowPositions(appName);
            AllApplicationWindows.Add(appName.ToUpper(), windowPositions);
            this.CurrentWindowPosition = windowPositions;
        }
        else
        {
            SetCurrentWindowPositions(appName);
        }
    }


    /// <summary>
    /// Strips "&lt;AppName with spaces as underscores&gt;." from the window's full type name.
    /// Example: with AppName "My App", type "My_App.MainWindow" gives "MainWindow". Replace removes
    /// that text anywhere in the name, and a type from another namespace keeps its full name.
    /// </summary>
    private string GetWindowName(Window win)
    {
        string winName = win.GetType().ToString().Replace(this.CurrentWindowPosition.AppName.Replace(" ", "_") + ".", ""); ;
        return winName;
    }
    /// <summary>
    /// Each value starts at -1, meaning "not found", and stays so if the file or a line is missing.
    /// When a key appears twice for the window, the later line wins. Window names match
    /// case-insensitively, but keys must match exactly.
    /// </summary>
    public void LoadWindowPosition(Window win)
    {
        string winName = this.GetWindowName(win);
        SharedCode.Log.TraceStart(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString(), winName);

        double pctTop = -1.0;
        double pctLeft = -1.0;
        double height = -1.0;
        double width = -1.0;
        string State = "";
        // With no file, nothing is changed, and the window keeps its default placement and size.
        if (File.Exists(this.CurrentWindowPosition.FullFile))
        {
            StreamReader reader = null;
            try
            {
                reader = new StreamReader(this.CurrentWindowPosition.FullFile, Encoding.ASCII);
            }
            catch (Exception ex)
            {
                reader = null;
                SharedCode.Log.WriteError(ex, "Unable to read from file: " + this.CurrentWindowPosition.FullFile, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
            if (reader != null)
            {
                #region Read the Parameters

                while (!reader.EndOfStream)
                {
                    string line = reader.ReadLine();
                    if (line.Length > 0)
                    {
                        // Tabs become spaces before trimming, so indented lines and comments are
                        // still recognized.
                        line = line.Replace("\t", " ");
                        line = line.Trim();
                        if ((line.Length > 0) && (line.Substring(0, 1) != ";"))
                        {
                            string[] splt = line.Split('|');
                            // Lines with any number of "|" other than two are ignored, so no field
                            // can contain "|".
                            if (splt.Length == 3)
                            {
                                string thisWinName = splt[0];
                                string thisKey = splt[1];
                                string thisValue = splt[2];
                                if (thisWinName.ToUpper() == winName.ToUpper())
                                {
                                    if (thisKey == "Position")
                                    {
                                        // The value must be exactly "top,left"; with any other
                                        // number of commas, the position keeps -1.
                                        string[] splt2 = thisValue.Split(',');
                                        if (splt2.Count() == 2)
                                        {
                                            string val1 = splt2[0];
                                            string val2 = splt2[1];

                                            // The invariant culture parses "12.5" the same on any
                                            // locale, matching the invariant format
                                            // SaveWindowPosition writes.
                                            bool isDouble1 = double.TryParse(val1, NumberStyles.Float, CultureInfo.InvariantCulture, out pctTop);
                                            bool isDouble2 = double.TryParse(val2, NumberStyles.Float, CultureInfo.InvariantCulture, out pctLeft);

                                            if (isDouble1)
                                            {
                                                // Converts percentages back to pixels. On a screen
                                                // reported as 1000 high and 1920 wide, "25,50" gives
                                                // Top 250 and Left 960.
                                                pctTop = (pctTop / 100.0) * this.CurrentWindowPosition.MonitorHeight;
                                            }
                                            else
                                            {
                                                pctTop = -1.0;
                                            }
                                            if (isDouble2)
                                            {
                                                pctLeft = (pctLeft / 100.0) * this.CurrentWindowPosition.MonitorWidth;
                                            }
                                            else
                                            {
                                                pctLeft = -1.0;
                                            }
                                        }
                                    }
                                    else if (thisKey == "Height")
                                    {
                                        // Height and Width are parsed in the current culture, the
                                        // same culture SaveWindowPosition uses to write them.
                                        bool isDouble3 = double.TryParse(thisValue, out height);
                                        if (!isDouble3)
                                            height = -1.0;
                                    }
                                    else if (thisKey == "Width")
                                    {
                                        bool isDouble4 = double.TryParse(thisValue, out width);
                                        if (!isDouble4)
                                            width = -1.0;
                                    }
                                    else if (thisKey == "STATE")
                                    {
                                        // Kept as given; only the exact text "MAX" has an effect.
                                        State = thisValue;
                                    }
                                }
                            }
                        }
                    }
                }
                reader.Close();
                #endregion
            }
            // A maximized window ignores any stored position and size.
            if (State == "MAX")
            {
                win.WindowState = WindowState.Maximized;
            }
            else
            {

                // Position is applied only when both parts parsed and are not negative. A window
                // saved partly off the left or top edge, with a negative percentage, therefore
                // opens at its default place.
                if (pctTop >= 0.0 && pctLeft >= 0.0)
                {
                    try
                    {
                        win.Top = pctTop;
                        win.Left = pctLeft;
                    }
                    catch (Exception ex)
                    {
                        SharedCode.Log.WriteError(ex, string.Format("Unable to set window position: {0},{1}", pctTop, pctLeft), this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }

                }
                else
                {
                    SharedCode.Log.WriteDebug(string.Format("Position not acceptable: {0},{1} -- {2},{3}", pctTop, pctLeft, this.CurrentWindowPosition.MonitorHeight, this.CurrentWindowPosition.MonitorWidth), this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
                // Width and height are applied independently of each other and of the position.
                if (width >= 0.0)
                {
                    try
                    {
                        win.Width = width;
                    }
                    catch (Exception ex)
                    {
                        SharedCode.Log.WriteError(ex, string.Format("Unable to set window Width: {0}", width), this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }
                }
                else
                {
                    SharedCode.Log.WriteDebug(string.Format("Width not acceptable: {0} -- {1}", width, this.CurrentWindowPosition.MonitorWidth), this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
                if (height >= 0.0)
                {
                    try
                    {
                        win.Height = height;
                    }
                    catch (Exception ex)
                    {
                        SharedCode.Log.WriteError(ex, string.Format("Unable to set window Height: {0}", height), this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                    }
                }
                else
                {
                    SharedCode.Log.WriteDebug(string.Format("Height not acceptable: {0} -- {1}", height, this.CurrentWindowPosition.MonitorHeight), this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString(), winName);
    }
    /// <summary>
    /// Minimized windows are not saved, and the file is left untouched.
    /// </summary>
    public void SaveWindowPosition(Window win)
    {
        string winName = this.GetWindowName(win);
        SharedCode.Log.TraceStart(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString(), winName);


        if (win.WindowState != WindowState.Minimized)
        {
            // Pixel position becomes a percentage of the primary screen. Top 250 on a height of
            // 1000 is stored as 25, so it scales if the screen size differs at load.
            double pctTop = win.Top / this.CurrentWindowPosition.MonitorHeight * 100.0;
            double pctLeft = win.Left / this.CurrentWindowPosition.MonitorWidth * 100.0;


            // Stores the rendered size, and uses the current culture's number format.
            string height = win.ActualHeight.ToString();
            string width = win.ActualWidth.ToString();
            
            StringBuilder build = new StringBuilder("");
            // Keeps every other line in its original untrimmed text, including comments and lines
            // that do not parse. It drops every line for this window, whatever the key, and blank
            // lines too.
            if (File.Exists(this.CurrentWindowPosition.FullFile))
            {

                StreamReader reader = null;
                try
                {
                    reader = new StreamReader(this.CurrentWindowPosition.FullFile, Encoding.ASCII);
                }
                catch (Exception ex)
                {
                    reader = null;
                    SharedCode.Log.WriteError(ex, "Unable to read from file: " + this.CurrentWindowPosition.FullFile, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
                if (reader != null)
                {
                    while (!reader.EndOfStream)
                    {
                        string line = reader.ReadLine();
                        string newLine = line;
                        if (line.Length > 0)
                        {
                            line = line.Replace("\t", " ");
                            line = line.Trim();
                            if ((line.Length > 0) && (line.Substring(0, 1) != ";"))
                            {
                                string[] splt = line.Split('|');
                                if (splt.Length == 3)
                                {
                                    string thisWinName = splt[0];
                                    string thisKey = splt[1];
                                    string thisValue = splt[2];
                                    if (thisWinName.ToUpper() == winName.ToUpper())
                                    {
                                        newLine = "";
                                    }
                                }
                            }
                        }
                        if (newLine != "")
                        {
                            // The emptiness check avoids a leading newline, and later lines are
                            // joined by Environment.NewLine.
                            if (build.ToString() == "")
                            {
                                build.Append(newLine);
                            }
                            else
                            {
                                build.Append(Environment.NewLine);
                                build.Append(newLine);
                            }
                        }
                    }
                    reader.Close();

                }
            }

            string line2 = "";
            // A maximized save writes only the STATE line. Any earlier Position, Height and Width
            // lines for the window were dropped above and are not rewritten.
            if (win.WindowState == WindowState.Maximized)
            {
                line2 = winName + "|STATE|MAX";
                if (build.ToString() == "")
                {
                    build.Append(line2);
                }
                else
                {
                    build.Append(Environment.NewLine);
                    build.Append(line2);
                }
            }
            else
            {
                // Invariant formatting keeps the decimal point as "." so it cannot clash with the
                // comma that separates top from left.
                line2 = string.Format(CultureInfo.InvariantCulture, "{0}|Position|{1},{2}", winName, pctTop, pctLeft);
                if (build.ToString() == "")
                {
                    build.Append(line2);
                }
                else
                {
                    build.Append(Environment.NewLine);
                    build.Append(line2);
                }

                // Position was just appended, so build is non-empty and the newline is always
                // needed.
                line2 = winName + "|Height|" + height;
                build.Append(Environment.NewLine);
                build.Append(line2);

                line2 = winName + "|Width|" + width;
                build.Append(Environment.NewLine);
                build.Append(line2);
            }

            StreamWriter writer = null;
            try
            {
                // Overwrites the file instead of appending, so the rebuilt text fully replaces it.
                writer = new StreamWriter(this.CurrentWindowPosition.FullFile, false, Encoding.ASCII);
            }
            catch (Exception ex)
            {
                writer = null;
                SharedCode.Log.WriteError(ex, "", this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
            if (writer != null)
            {
                writer.Write(build.ToString());
                writer.Close();
            }
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString(), winName);
    }
    /// <summary>
    /// Deletes the current application's file, so every window then opens with default placement.
    /// Returns true when the file was already absent or the delete did not throw.
    /// </summary>
    public bool ResetAllWindowsPositions()
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString());
        bool returnValue = true;
        if (File.Exists(this.CurrentWindowPosition.FullFile))
        {
            try
            {
                File.Delete(this.CurrentWindowPosition.FullFile);
            }
            catch (Exception ex)
            {
                returnValue = false;
                SharedCode.Log.WriteError(ex, "Unable to delete file: " + this.CurrentWindowPosition.FullFile, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
        }
        SharedCode.Log.TraceEnd(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString(), returnValue.ToString());
        return returnValue;
  }
    /// <summary>
    /// Imports thisFileName as the current application's file. The source must exist, and the
    /// current file must be deleted first, since File.Copy here does not overwrite. True only when
    /// the copy is confirmed by File.Exists.
    /// </summary>
    public bool LoadCurrentWindowsPositions(string thisFileName)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString(), thisFileName);
        bool returnValue = true;


        if (!File.Exists(thisFileName))
        {
            returnValue = false;
            SharedCode.Log.WriteError("File does not exist: " + thisFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }

        if (returnValue)
        {
            if (File.Exists(this.CurrentWindowPosition.FullFile))
            {
                try
                {
                    File.Delete(this.CurrentWindowPosition.FullFile);
                }
                catch (Exception ex)
                {
                    // A failed delete stops the import, so the copy step below is skipped.
                    returnValue = false;
                    SharedCode.Log.WriteError(ex, "Unable to delete file: " + this.CurrentWindowPosition.FullFile, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
                // Checked again because a delete that did not throw is not taken as proof the file
                // is gone.
                if (File.Exists(this.CurrentWindowPosition.FullFile))
                {
                    returnValue = false;
                    SharedCode.Log.WriteError("Unable to delete file: " + this.CurrentWindowPosition.FullFile, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
                }
            }
        }

        if (returnValue)
        {
            try
            {
                // If this copy fails after the delete above succeeded, the application is left
                // with no positions file.
                File.Copy(thisFileName, this.CurrentWindowPosition.FullFile);
            }
            catch (Exception ex)
            {
                returnValue = false;
                SharedCode.Log.WriteError(ex, "Unable to copy file: " + thisFileName + " to " + this.CurrentWindowPosition.FullFile, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
            if (!File.Exists(this.CurrentWindowPosition.FullFile))
            {
                returnValue = false;
                SharedCode.Log.WriteError("Unable to copy file: " + thisFileName + " to " + this.CurrentWindowPosition.FullFile, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString(), thisFileName + "|" + returnValue.ToString());
        return returnValue;
    }
    /// <summary>
    /// Exports the current application's file to thisFileName, replacing an existing one. A missing
    /// current file makes File.Copy throw, which is logged and gives false.
    /// </summary>
    public bool SaveCurrentWindowsPositions(string thisFileName)
    {
        SharedCode.Log.TraceStart(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString(), thisFileName);
        bool returnValue = true;

        if (File.Exists(thisFileName))
        {
            try
            {
                File.Delete(thisFileName);
            }
            catch (Exception ex)
            {
                returnValue = false;
                SharedCode.Log.WriteError(ex, "Unable to delete file: " + thisFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
        }


        // Reaching here with the target still present means the delete failed, and the else branch
        // reports it.
        if (!File.Exists(thisFileName))
        {
            try
            {
                File.Copy(this.CurrentWindowPosition.FullFile, thisFileName);
            }
            catch (Exception ex)
            {
                returnValue = false;
                SharedCode.Log.WriteError(ex, "Unable to copy file: " + this.CurrentWindowPosition.FullFile + " to " + thisFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
            if (!File.Exists(thisFileName))
            {
                returnValue = false;
                SharedCode.Log.WriteError("Unable to copy file: " + this.CurrentWindowPosition.FullFile + " to " + thisFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
            }
        }
        else
        {
            returnValue = false;
            SharedCode.Log.WriteError("Unable to delete file: " + thisFileName, this.GetType().FullName, MethodBase.GetCurrentMethod().ToString());
        }

        SharedCode.Log.TraceEnd(this.GetType().FullName, System.Reflection.MethodBase.GetCurrentMethod().ToString(), thisFileName + "|" + returnValue.ToString());
        return returnValue;
    }
}

/// <summary>
/// Holds one application's file location and primary screen size. Each value is looked up on first
/// use and then cached.
/// </summary>
internal class WindowPositions
{
    internal string AppName;
    private string _myUserFolder;
    private string _fileName;
    private string _fullFile;
    private double _monitorWidth;
    private double _monitorHeight;

   /// <summary>
   /// Resolving this touches SharedCode.MyMwPdmApi, which may build the API on first use or throw
   /// if SharedCode has not been initialized.
   /// </summary>
   internal string MyUserFolder
    {
        get
        {
            if (string.IsNullOrEmpty(this._myUserFolder) || string.IsNullOrWhiteSpace(this._myUserFolder))
            {
                this._myUserFolder = SharedCode.MyMwPdmApi.MyUserFolder;
            }
            return this._myUserFolder;
        }
    }
   internal string FileName
    {
        get
        {
            if (string.IsNullOrEmpty(this._fileName) || string.IsNullOrWhiteSpace(this._fileName))
            {
                // Uses AppName as passed to the constructor, not upper-cased: "Viewer" gives
                // "Viewer_Windows.PAR".
                this._fileName = this.AppName + "_Windows.PAR";
            }
            return this._fileName;
        }
    }
   internal string FullFile
    {
        get
        {
            if (string.IsNullOrEmpty(this._fullFile) || string.IsNullOrWhiteSpace(this._fullFile))
            {
                this._fullFile = Path.Combine(this.MyUserFolder, this.FileName);
            }
            return this._fullFile;
        }
    }
   /// <summary>
   /// Zero means "not yet read", so the value is cached only once the system reports a non-zero
   /// width. Resolution changes later in the run are not picked up.
   /// </summary>
   internal double MonitorWidth
    {
        get
        {
            if (_monitorWidth == 0.0)
            {
                _monitorWidth = SystemParameters.PrimaryScreenWidth;
            }
            return _monitorWidth;
        }
    }
   /// <summary>
   /// Uses FullPrimaryScreenHeight, not PrimaryScreenHeight. Saved and loaded percentages use this
   /// same height, so they stay consistent with each other.
   /// </summary>
   internal double MonitorHeight
    {
        get
        {
            if (_monitorHeight == 0.0)
            {
                _monitorHeight = SystemParameters.FullPrimaryScreenHeight;
            }
            return _monitorHeight;
        }
    }
    public WindowPositions(string applicationName)
    {
        this.AppName = applicationName;
    }

}
