/*
 * Stores user options under the per-user application registry key that
 * Application.UserAppDataRegistry provides. Both classes open that key once at construction and
 * keep only its full path string. They then read and write through the static
 * Registry.GetValue/SetValue by path. Settings exposes fixed boolean options stored as
 * "True"/"False" strings. AppSettings gives id-based access, storing strings as REG_SZ and other
 * values as DWORD.
 */
using System;
using System.Windows.Forms;
using Microsoft.Win32;


namespace APIViewer
{
  internal class Settings
  {
    private string _regPath;

    #region Constructor(s)
    public Settings()
    {
      // Opening the key is only needed to get its full path (starting "HKEY_CURRENT_USER"), which
      // Registry.GetValue/SetValue accept, so the key is disposed at once.
      using (RegistryKey _key = Application.UserAppDataRegistry)
      {
        _regPath = _key.ToString();
      }
    }
    #endregion

    public bool ImportFunction
    {
      // A missing value yields the default "true". Convert.ToBoolean parses "True" or "true"
      // without regard to case, matching what bool.ToString writes.
      get { return Convert.ToBoolean(Registry.GetValue(_regPath, "ImportFunction", "true").ToString()); }
      set { Registry.SetValue(_regPath, "ImportFunction", value.ToString(), RegistryValueKind.String); }
    }

    public bool AutoFormat
    {
      get { return Convert.ToBoolean(Registry.GetValue(_regPath, "AutoFormat", "true").ToString()); }
      set { Registry.SetValue(_regPath, "AutoFormat", value.ToString(), RegistryValueKind.String); }
    }

    public bool SmartPrefixes
    {
      get { return Convert.ToBoolean(Registry.GetValue(_regPath, "SmartPrefixes", "true").ToString()); }
      set { Registry.SetValue(_regPath, "SmartPrefixes", value.ToString(), RegistryValueKind.String); }
    }

    public bool UseFN_LoadDLL
    {
      get { return Convert.ToBoolean(Registry.GetValue(_regPath, "UseFN_LoadDLL", "true").ToString()); }
      set { Registry.SetValue(_regPath, "UseFN_LoadDLL", value.ToString(), RegistryValueKind.String); }
    }

    public bool UNICODE
    {
      // UNICODE defaults to false, while the other four options default to true.
      get { return Convert.ToBoolean(Registry.GetValue(_regPath, "UNICODE", "false").ToString()); }
      set { Registry.SetValue(_regPath, "UNICODE", value.ToString(), RegistryValueKind.String); }
    }
  }
}



/*Software settings functions*/

namespace APIViewer
{
  public class AppSettings
  {
    protected string regPath;

    public AppSettings()
    {
      using (RegistryKey _key = Application.UserAppDataRegistry)
      {
        regPath = _key.ToString();
      }
    }

    /// <summary>
    /// Any non-string value is written as REG_DWORD; for example, an int 5 is stored as DWORD 5.
    /// </summary>
    public void SetValue(string id, object value)
    {
      RegistryValueKind kind;

      if (value is string)
        kind = RegistryValueKind.String;
      else
        kind = RegistryValueKind.DWord;

      Registry.SetValue(regPath, id, value, kind);

    }

    public int GetValue(string id, int defaultValue)
    {
      // The int cast expects the value to have been written as a DWORD by SetValue.
      return (int)Registry.GetValue(regPath, id, defaultValue);
    }

    public bool GetValue(string id, bool defaultValue)
    {
      // The default is passed as a string so that a missing value parses like a stored one:
      // "False" gives false.
      return Convert.ToBoolean(Registry.GetValue(regPath, id, defaultValue.ToString()));
    }

    public string GetValue(string id, string defaultValue)
    {
      return (string)Registry.GetValue(regPath, id, defaultValue);
    }
  }
}
