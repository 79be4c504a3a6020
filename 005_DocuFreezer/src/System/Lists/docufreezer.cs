/*
 * Supplies list-view helpers, a property-change base class and a processing-state record, all of
 * which run AdapterInfoModel.RunMapper from their static constructors before they are first used.
 * WorkerStruct pairs a ListView with a selector that turns each item into a string, and has a 250
 * ms dispatcher timer. SpecificationExpressionMapper is an abstract INotifyPropertyChanged base
 * whose nested helper classes each hold a mapper reference and a string, then call back into it.
 * InvocationIssuerState keeps public counters, lists and sets that callers fill and read directly.
 * AuthenticationProcessListener resolves a module once, when the type is first used.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Lists;
using System.Models;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.States;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Threading;
using DocuFreezer;
using DocuFreezer.Connections;
using DocuFreezer.Listeners;
using DocuFreezer.Mappers;
using DocuFreezer.Writers;
using TaskProcessor.Communicator;
using Utils;

namespace System.Lists
{
	/// <summary>
	/// Wraps a ListView and a selector that maps each item of type T to a string. T must be a
	/// reference type because items are converted with the as operator.
	/// </summary>
	public class WorkerStruct<T> where T : class
	{
		/// <summary>
		/// Nested in a generic type, so each closed WorkerStruct&lt;T&gt; gets its own copy of this
		/// class's static fields and runs its static constructor once per T.
		/// </summary>
		[Serializable]
		private sealed class ProcessWriterAdapter
		{
			public static readonly ProcessWriterAdapter m_AuthenticationSingleton;

			/// <summary>
			/// Static and per T; it stays null until some code assigns it.
			/// </summary>
			public static Func<object, T> _RegistrySingleton;

			/// <summary>
			/// The three setup calls finish before the singleton is created, so the readonly
			/// singleton is set once per T and is never reassigned.
			/// </summary>
			[MethodImpl(MethodImplOptions.NoInlining)]
			static ProcessWriterAdapter()
			{
				AdapterInfoModel.RunMapper();
				AdapterInfoModel.FindMapper();
				InterpreterMapperWriter.AddRule();
				m_AuthenticationSingleton = new ProcessWriterAdapter();
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public ProcessWriterAdapter()
				: base()
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal T MoveMapper(object item)
			{
				// Returns null, without throwing, when item is null or is not a T.
				return item as T;
			}
		}

		private readonly ListView tagStruct;

		private readonly Func<T, string> _ContextStruct;

		private readonly DispatcherTimer interpreterStruct;

		private string m_ServerStruct = "";

		private string testsStruct;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public WorkerStruct(ListView res, Func<T, string> propertySelector)
		{
			tagStruct = res;
			_ContextStruct = propertySelector;
			// DispatcherTimer binds to the dispatcher of the thread that creates it, so build this
			// object on the UI thread. The timer starts stopped and ticks only after it is
			// started.
			interpreterStruct = new DispatcherTimer
			{
				Interval = TimeSpan.FromMilliseconds(250.0)
			};
			// Tick handlers run on that dispatcher thread, every 250 ms while the timer is
			// enabled.
			interpreterStruct.Tick += CustomizeWriter;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void FillWriter(object config, TextCompositionEventArgs connection)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void StartWriter()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void CustomizeWriter(object last, EventArgs map)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private bool PrintWriter(T item)
		{
			return true;
		}

		static WorkerStruct()
		{
			AdapterInfoModel.RunMapper();
		}
	}
}
namespace DocuFreezer.Mappers
{
	public abstract partial class SpecificationExpressionMapper : INotifyPropertyChanged
	{
		/// <summary>
		/// Not generic, so one instance serves the whole program. It is created after the same
		/// three setup calls used elsewhere.
		/// </summary>
		[Serializable]
		private sealed class VisitorSingleton
		{
			public static readonly VisitorSingleton m_AdapterSingleton;

			public static Func<DependencyObject, bool> strategySingleton;

			[MethodImpl(MethodImplOptions.NoInlining)]
			static VisitorSingleton()
			{
				AdapterInfoModel.RunMapper();
				AdapterInfoModel.FindMapper();
				InterpreterMapperWriter.AddRule();
				m_AdapterSingleton = new VisitorSingleton();
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public VisitorSingleton()
				: base()
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal bool CalcMapper(DependencyObject x)
			{
				return true;
			}
		}

		private sealed class VisitorInfoModel
		{
			public SpecificationExpressionMapper utilsSingleton;

			public string _DefinitionSingleton;

			[MethodImpl(MethodImplOptions.NoInlining)]
			public VisitorInfoModel()
				: base()
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal string IncludeMapper()
			{
				// Forwards the stored string to the owning mapper's OrderWriter. It throws
				// NullReferenceException if utilsSingleton was never set.
				return utilsSingleton.OrderWriter(_DefinitionSingleton);
			}

			static VisitorInfoModel()
			{
				AdapterInfoModel.RunMapper();
			}
		}

		private sealed class PredicateMockStub
		{
			public SpecificationExpressionMapper m_ServiceSingleton;

			public string messageSingleton;

			[MethodImpl(MethodImplOptions.NoInlining)]
			public PredicateMockStub()
				: base()
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal void ValidateMapper()
			{
				// Goes through the virtual OnPropertyChanged, so a subclass override receives the
				// stored property name.
				m_ServiceSingleton.OnPropertyChanged(messageSingleton);
			}

			static PredicateMockStub()
			{
				AdapterInfoModel.RunMapper();
			}
		}

		private PropertyChangedEventHandler propertyChangedHandler;

		/// <summary>
		/// One object instance that all mappers share, created in the static constructor.
		/// </summary>
		private static readonly object _AttrStruct;

		/// <summary>
		/// Static, so every mapper instance sees the same worker. It starts null.
		/// </summary>
		private static AbortableBackgroundWorker m_TaskStruct;

		private ListDictionary _PageStruct;

		public event PropertyChangedEventHandler PropertyChanged
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			add
			{
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			remove
			{
			}
		}

		/// <summary>
		/// Each concrete mapper must supply these four hooks: a file-info check, value formatting,
		/// lookup by ident, and the ListView it works with.
		/// </summary>
		protected abstract bool CanGetFileInfo();

		protected abstract string PropertyToString(string value);

		protected abstract RC GetInfo(string ident);

		protected abstract ListView GetListView();

		[MethodImpl(MethodImplOptions.NoInlining)]
		public virtual void OnPropertyChanged(string res = null)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public SpecificationExpressionMapper()
			: base()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool TestWriter()
		{
			return true;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void CollectWriter(Action item)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected string OrderWriter(string ident)
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void InvokeWriter(object def, DoWorkEventArgs pol)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected virtual void Propagate(string value)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal void ResetWriter(string name, RegisterDirectiveAttribute selection)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected internal RegisterDirectiveAttribute CloneWriter(string v)
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static SpecificationExpressionMapper()
		{
			// Runs the shared setup calls first, then creates the shared object and clears the
			// worker reference before any instance or static member is used.
			AdapterInfoModel.RunMapper();
			AdapterInfoModel.FindMapper();
			InterpreterMapperWriter.AddRule();
			_AttrStruct = new object();
			m_TaskStruct = null;
		}
	}
}
namespace System.States
{
	/// <summary>
	/// Holds counters and string collections that callers read and write directly through public
	/// fields.
	/// </summary>
	public class InvocationIssuerState
	{
		[Serializable]
		private sealed class ItemSingleton
		{
			public static readonly ItemSingleton _ClientSingleton;

			public static Func<Tuple<string, string>, string> m_ProccesorSingleton;

			[MethodImpl(MethodImplOptions.NoInlining)]
			static ItemSingleton()
			{
				AdapterInfoModel.RunMapper();
				AdapterInfoModel.FindMapper();
				InterpreterMapperWriter.AddRule();
				_ClientSingleton = new ItemSingleton();
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			public ItemSingleton()
				: base()
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal string DeleteMapper(Tuple<string, string> x)
			{
				// Returns the first string of the pair. It throws NullReferenceException on a null
				// tuple.
				return x.Item1;
			}
		}

		private sealed class CodeSingleton
		{
			public StringBuilder _ExporterSingleton;

			public int _RoleSingleton;

			[MethodImpl(MethodImplOptions.NoInlining)]
			public CodeSingleton()
				: base()
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal void CompareMapper(string file)
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal void DestroyMapper(Tuple<string, string> file)
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal void AwakeMapper(int count, List<string> flist, string msg)
			{
			}

			[MethodImpl(MethodImplOptions.NoInlining)]
			internal void RemoveMapper(string file)
			{
			}

			static CodeSingleton()
			{
				AdapterInfoModel.RunMapper();
			}
		}

		/// <summary>
		/// A value type, so ConnectWriter and MoveWriter take it by ref; without ref, changes to
		/// the string or the back-reference would stay in a copy and the caller would not see them.
		/// </summary>
		[StructLayout(LayoutKind.Auto)]
		private struct InitializerSingleton
		{
			public string m_ModelSingleton;

			public InvocationIssuerState _SetterSingleton;
		}

		public int _CallbackStruct;

		public int specificationStruct;

		public int _ValueStruct;

		public int creatorStruct;

		public int _GlobalStruct;

		public int watcherStruct;

		public int m_InvocationStruct;

		public int _ConfigStruct;

		public int _PoolStruct;

		public int _ReponseStruct;

		public int _InstanceStruct;

		/// <summary>
		/// These lists and m_ContainerStruct and _PrototypeStruct start null and must be assigned
		/// before use, unlike the collections that are initialised inline.
		/// </summary>
		public List<string> policyStruct;

		public List<string> m_ExceptionStruct;

		public List<string> productStruct;

		public HashSet<string> _ParamsStruct = new HashSet<string>();

		public List<string> m_ContainerStruct;

		public List<string> m_WrapperStruct = new List<string>();

		public HashSet<string> m_AttributeStruct = new HashSet<string>();

		public List<string> m_RefStruct = new List<string>();

		public List<Tuple<string, AppId>> m_PublisherStruct = new List<Tuple<string, AppId>>();

		/// <summary>
		/// Tuple compares by its items, so pairs with equal strings and equal AppIds are stored
		/// once. The list above keeps duplicates and insertion order.
		/// </summary>
		public HashSet<Tuple<string, AppId>> repositoryStruct = new HashSet<Tuple<string, AppId>>();

		public List<string> m_DatabaseStruct = new List<string>();

		public List<string> _PrototypeStruct;

		public List<Tuple<string, string>> templateStruct = new List<Tuple<string, string>>();

		public bool m_ErrorStruct;

		public int threadStruct;

		private readonly string customerStruct;

		private readonly int listenerStruct;

		private bool m_SchemaStruct;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public InvocationIssuerState(string init, TaskInvoker cust, int proc)
		{
			// Sets the readonly fields, which cannot change after construction, and starts the
			// private flag false.
			listenerStruct = 31;
			customerStruct = init;
			m_SchemaStruct = false;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void ResolveWriter(XmlLogger param)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public string ReflectWriter()
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void ViewWriter()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void ConnectWriter(ref int def, int selection, List<string> filter, string beginTag, string endTag, ref InitializerSingleton state)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private int MoveWriter(ref InitializerSingleton config)
		{
			return 0;
		}

		static InvocationIssuerState()
		{
			AdapterInfoModel.RunMapper();
		}
	}
}
/// <summary>
/// Declared outside any namespace. Its static constructor runs the shared setup call the first time
/// the type is used.
/// </summary>
internal class AssemblyInitializer
{
	static AssemblyInitializer()
	{
		AdapterInfoModel.RunMapper();
	}
}
namespace DocuFreezer.Listeners
{
	internal class AuthenticationProcessListener
	{
		internal static Module pageSingleton;

		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static void EnableRule(int typemdt)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public AuthenticationProcessListener()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static AuthenticationProcessListener()
		{
			// Runs the setup calls before the type-handle lookup. The lookup resolves a type
			// through ErrorWriterConnector.CheckRule and stores the manifest module of that type's
			// assembly for later static use.
			AdapterInfoModel.RunMapper();
			AdapterInfoModel.FindMapper();
			InterpreterMapperWriter.AddRule();
			pageSingleton = Type.GetTypeFromHandle(ErrorWriterConnector.CheckRule(33554591)).Assembly.ManifestModule;
		}
	}
}
