/*
 * Builds ManagerInfoModel entries from an INI file. EnableSingleton creates one entry and fills it
 * through StartSingleton and FillSingleton, which read its keys from a given section.
 * PrintSingleton and TestSingleton gather several entries according to the section's count values.
 * PrintSingleton returns a new list with duplicate download paths removed in its first pass, while
 * TestSingleton appends to a list the caller supplies.
 */
using System;
using System.Collections.Generic;

using DocuFreezer.Mocks;
using DocuFreezer.Mappers;
using System.States;
using System.Windows;
using static FCUtils.FC;
using System.Windows.Controls;

namespace System.Models
{
  public class ManagerInfoModel : ICloneable
  {
    public enum Type { Regular, CustomInfo };

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static public ManagerInfoModel CalculateSingleton(Utils.IniFile info, string ord, string c, int pol2_Z)
    {
      return EnableSingleton(info, ord, pol2_Z);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static public ManagerInfoModel EnableSingleton(Utils.IniFile param, string reg, int indexOf_c)
    {
      ManagerInfoModel _info = new ManagerInfoModel();
      // Returns the filled entry only when StartSingleton reports success; otherwise it returns
      // null, which PrintSingleton and TestSingleton skip.
      if (_info.StartSingleton(param, reg, indexOf_c))
      {
        return _info;
      }
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public object Clone()
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public bool WriteSingleton(ManagerInfoModel def)
    {
      return true;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private bool FillSingleton(Utils.IniFile last, String result, String tag, int v2_low)
    {
      // Records the entry's index, where -1 marks the single-entry case used when no positive
      // count is set.
      _InfoIssuer = v2_low;

      // Each Read gets the field's current value as its default, so a missing key leaves the
      // initializer in place: enabled stays false, caption empty and type Regular.
      _StructIssuer = last.Read(result, "enabled", _StructIssuer);
      proc = last.Read(result, "caption", proc);
      // The stored int is cast to Type without a range check, so values other than 0 (Regular) and
      // 1 (CustomInfo) pass through as undefined enum values.
      _Parameter = (Type)last.Read(result, "type", (int)_Parameter);

      m_DicIssuer = last.Read(result, "downloadfrompath", m_DicIssuer);

      return true;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private bool StartSingleton(Utils.IniFile v, String b, int dic)
    {
      return FillSingleton(v, b, null, dic);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private void CustomizeSingleton(Utils.IniFile info, String cfg, int column_res)
    {
      {
        {
          // Reads the targets key of section cfg into _Connection and keeps the current value if
          // the key is absent.
          _Connection = info.Read(cfg, "targets", _Connection);
        }
        return;
      }
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static public List<ManagerInfoModel> PrintSingleton(Utils.IniFile param, string map, string third, List<ManagerInfoModel> caller2)
    {
      List<ManagerInfoModel> _info = new List<ManagerInfoModel>();

      // A missing count gives the default -1, and like any value of zero or below it takes the
      // single-entry branch.
      int amount = param.ReadIssuerIssuer(map, "count", -1);
      if (amount > 0)
      {
        //collecting
        for (int i = 0; i < amount; i++)
        {
          ManagerInfoModel rule = EnableSingleton(param, map, i);
          // Before adding, drops any earlier entry whose download path matches ignoring case; two
          // null paths also compare equal. The later index therefore wins and moves to the end: if
          // entries 0 and 2 share a path, only entry 2 remains.
          if (rule != null)
            _info.RemoveAll(x => string.Compare(x.m_DicIssuer, rule.m_DicIssuer, true) == 0);

          if (rule != null)
            _info.Add(rule);
        }

        //at last let us take some lead - retrieving of two-key's
        {
          amount = 0;
          // The second pass reads count2 from section third, with a default of 0 so a missing key
          // adds nothing. Its entries are appended without the duplicate check.
          amount = param.ReadIssuerIssuer(third, "count2", amount);

          //collecting
          for (int i = 0; i < amount; i++)
          {
            ManagerInfoModel rule2x = EnableSingleton(param, third, i);

            if (rule2x != null)
              _info.Add(rule2x);
          }
        }
      }
      else
      {
        // Without a positive count, at most one entry is produced.
        ManagerInfoModel rule = EnableSingleton(param, map, -1);

        if (rule != null)
          _info.Add(rule);
      }

      return _info;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static public void TestSingleton(Utils.IniFile asset, string reg, string third, List<ManagerInfoModel> columns)
    {
      {
        // Gathers entries the same way as PrintSingleton but appends them to the caller's list,
        // without clearing it and without removing duplicate paths. columns must not be null
        // whenever an entry is added.
        int amount = asset.ReadIssuerIssuer(reg, "count", -1);
        if (amount > 0)
        {
          //collecting
          for (int i = 0; i < amount; i++)
          {
            ManagerInfoModel rule = EnableSingleton(asset, reg, i);

            if (rule != null)
              columns.Add(rule);
          }

          //at last let us take some lead - retrieving of two-key's
          {
            amount = 0;
            amount = asset.ReadIssuerIssuer(third, "count2", amount);

            //collecting
            for (int i = 0; i < amount; i++)
            {
              ManagerInfoModel rule2x = EnableSingleton(asset, third, i);

              if (rule2x != null)
                columns.Add(rule2x);
            }
          }
        }
        else
        {
          ManagerInfoModel rule = EnableSingleton(asset, reg, -1);

          if (rule != null)
            columns.Add(rule);
        }

        return;
      }
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public ManagerInfoModel()
    {
    }

    static ManagerInfoModel()
    {
      AdapterInfoModel.RunMapper();
    }

    public string m_DicIssuer = null;
    public int _IssuerIssuer = int.MaxValue;

    public bool _StructIssuer = false;
    public Type _Parameter = Type.Regular;
    public string _Connection = null;
    public string proc = string.Empty;
    public bool consumer = false;
    public int _InfoIssuer;
  }
}
