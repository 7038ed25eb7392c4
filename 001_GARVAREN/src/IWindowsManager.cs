/*
 * Contract for loading, saving and resetting WPF window positions, for a single window or by file
 * name.
 */
using System.Windows;
using static SharedCode;

public interface IWindowsManager
{
    bool LoadCurrentWindowsPositions(string thisFileName);
    void LoadWindowPosition(Window win);
    bool ResetAllWindowsPositions();
    bool SaveCurrentWindowsPositions(string thisFileName);
    void SaveWindowPosition(Window win);
}
