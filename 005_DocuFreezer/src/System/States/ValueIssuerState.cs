using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Windows;

using DocuFreezer.Consumers;
using DocuFreezer.Listeners;
using DocuFreezer.Properties;
using DocuFreezer.Mocks;
using DocuFreezer.Writers;
using System.Models;

using Utils;
using Utils.Win32;
using Utils.Logging;
using FCUtils;

using static System.Configuration.ConfigurationManager;

namespace System.States
{
  public class ValueIssuerState : Application
  {
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
    [System.Security.SecurityCritical]
    void CallInfo(object spec, UnhandledExceptionEventArgs connection)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void ReadInfo(object i, StartupEventArgs b)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public void SelectInfo(Window instance, Utils.Styles.WindowChrome_Style.WindowKind cont)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public bool ExcludeInfo(String last, Boolean iscounter, out String role)
    {
      var idx = last.IndexOf("-s:");
      role = null;
      if (idx > -1)
      {
        int idx1 = idx + "-s:".Length;

        var idx_eq = last.IndexOf("=");
        if (idx_eq > -1)
        {
          role = last.Substring(idx1, idx_eq - idx1);
        }
      }
      return last.ToLower().StartsWith("docufreezer-") &&
            (
              (iscounter == true && idx > -1) ||
              (iscounter == false && idx == -1)
            );
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private String MapInfo(int configLow = 8, int offset_token = 0, bool createrule = true)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private String SortInfo(String item)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String ForgotInfo(String key, String token)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String PushInfo(String info, String map)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String VerifyInfo()
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public string PostInfo(String value)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String CreateInfo(String first)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String RevertInfo(String item)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String RestartSingleton(String item, string caller)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String InsertSingleton()
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String ListSingleton(String task)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String InitSingleton(String instance)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public String ManageSingleton()
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [System.Diagnostics.DebuggerNonUserCode]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    public void RegisterSingleton()
    {
    }

    public List<string> listener = new List<string>();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    [STAThread]
    [System.Diagnostics.DebuggerNonUserCode]
    [System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.14.0")]
    public static void CheckSingleton()
    {
      ValueIssuerState application = new ValueIssuerState();
      application.RegisterSingleton();
      application.Run();
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public ValueIssuerState()
    {
    }

    static ValueIssuerState()
    {
      AdapterInfoModel.RunMapper();
    }

    public const String Name = "DocuFreezer";

    internal SingleAppInstance merchant;
    internal string _Schema;
    internal ProcessStruct advisor;
    internal RulesProcessListener account;
    private bool dispatcher;
  }
}
