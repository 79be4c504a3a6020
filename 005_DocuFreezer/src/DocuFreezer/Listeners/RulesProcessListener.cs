/*
 * Holds a group of internal and public fields and has almost no logic of its own. StopInfo always
 * returns null, the instance constructor is empty, and the static constructor calls
 * AdapterInfoModel.RunMapper before the type is first used.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

using DocuFreezer.Consumers;
using DocuFreezer.Mappers;
using DocuFreezer.Properties;
using DocuFreezer.Writers;
using System.States;
using System.Models;

using FCUtils;

using Utils;
using Utils.Controls;

namespace DocuFreezer.Listeners
{
  class RulesProcessListener
  {
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    internal static string StopInfo(String res)
    {
      return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public RulesProcessListener()
    {
    }

    /// <summary>
    /// Runs once, before the first instance is created or any static member such as StopInfo is
    /// used, so AdapterInfoModel.RunMapper has already been called by then.
    /// </summary>
    static RulesProcessListener()
    {
      AdapterInfoModel.RunMapper();
    }

    internal ObservableUniqueCollection<System.Factories.MerchantIssuer> m_Algo;
    internal string method;
    internal FileType _Broadcaster;
    internal int stub;
    internal bool _Comparator;
    internal bool _Importer;
    internal bool _State;
    internal bool @object;
    internal bool predicate;
    internal bool _Worker;
    internal bool tag;
    internal bool m_Context;
    internal int m_Interpreter;
    internal bool server;
    internal int m_Tests;
    internal string attr;
    internal string m_Task;
    internal string _Page;
    internal string _Callback;
    internal string m_Creator;
    internal DateTime m_Global;
    internal string _Map;
    internal double _Watcher;
    internal double m_Invocation;
    internal double m_Config;
    internal double _Pool;
    internal int reponse;
    internal double m_Instance;
    internal double m_Policy;
    internal int exception;
    internal readonly PrEdSettings product;
    internal PageExpressionMapper.GridRowChangedType _Params;
    /// <summary>
    /// _Container starts as an empty list, while the other list and dictionary fields stay null
    /// until something assigns them, and m_Global starts as DateTime.MinValue.
    /// </summary>
    public List<string> _Container = new List<string>();
    internal WatcherIssuerState m_Ref;
    internal bool _Publisher;
    internal List<ManagerInfoModel> repository;
    internal List<ManagerInfoModel> m_Database;
    internal List<string> m_Prototype;
    internal Dictionary<string, string> error;
  }
}
