/*
 * Holds the options of a find and replace dialog. Some are plain CLR properties and seventeen are
 * dependency properties, which the static constructor registers under names fetched at runtime. A
 * search runs through AwakeConsumer: it builds a request, tags it with an index, submits it, and
 * on success stores a result flag in m_Map and calls Replace. InsertConsumer compiles TextToFind
 * into a Regex. OnOptionsChanged keeps three boolean dependency properties consistent with _Queue.
 * Three methods return command bindings that route commands, looked up by reflection, to the
 * handlers here.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using tiff.Commands;

using System.Windows.Data.Extensions.Trees;

namespace tiff.States
{
    public partial class ConnectionProccesorState : DependencyObject
    {
        public delegate void ServerCallback(object state);
        public ServerCallback @params;

        public IEnumerable Editors
        {
            get;
            set;
        }

        public object CurrentEditor
        {
            get;
            set;
        }

        public System.Windows.Data.IValueConverter InterfaceConverter { get; set; }

        #region SearchText
        /// <summary>
        /// These auto-properties are plain storage rather than the dependency properties below, so
        /// setting them sends no change notification to bindings. InsertConsumer reads TextToFind,
        /// CaseSensitive and UseRegEx from here.
        /// </summary>
        public string TextToFind { get; set; }
        #endregion

        public string ReplacementText { get; set; }

        #region UseWildcards
        public bool UseWildcards { get; set; }
        #endregion

        #region SearchUp
        public bool SearchUp { get; set; }
        #endregion

        #region CaseSensitive
        public bool CaseSensitive { get; set; }
        #endregion

        #region UseRegEx
        public bool UseRegEx { get; set; }
        #endregion

        #region WholeWord
        public bool WholeWord { get; set; }
        #endregion

        #region AcceptsReturn
        public bool AcceptsReturn { get; set; }
        #endregion

        #region SearchIn
        /// <summary>
        /// Uses the nested ReadIdentityOptions type, which is also the type registered for the
        /// writer dependency property.
        /// </summary>
        public ConnectionProccesorState.ReadIdentityOptions SearchIn { get; set; }
        #endregion

        #region WindowLeft

        /// <summary>
        /// WindowLeft and WindowTop are separate from the double dependency properties _Setter and
        /// _Reponse, which DefineConsumer writes.
        /// </summary>
        public double WindowLeft { get; set; }
        #endregion

        #region WindowTop

        public double WindowTop { get; set; }
        #endregion

        public bool ShowSearchIn { get; set; }

        public bool AllowReplace { get; set; }

        public Window OwnerWindow { get; set; }

        /// <summary>
        /// These fields are assigned only in the static constructor, and only when its gate check
        /// passes. If they are null, GetValue, SetValue and ClearValue throw ArgumentNullException.
        /// </summary>
        public static readonly DependencyProperty _Role;
        public static readonly DependencyProperty m_Publisher;
        public static readonly DependencyProperty _Server;
        public static readonly DependencyProperty producer;
        public static readonly DependencyProperty _Request;
        public static readonly DependencyProperty _Tokenizer;
        public static readonly DependencyProperty m_List;
        public static readonly DependencyProperty _Utils;
        public static readonly DependencyProperty _Queue;
        public static readonly DependencyProperty m_Exception;
        public static readonly DependencyProperty m_Map;
        public static readonly DependencyProperty writer;
        public static readonly DependencyProperty _Setter;
        public static readonly DependencyProperty _Reponse;
        public static readonly DependencyProperty context;
        public static readonly DependencyProperty tag;
        public static readonly DependencyProperty _Algo;

        private System.Structs.CandidateServiceStruct BuildSearchRequest()
        {
            System.Structs.CandidateServiceStruct candidateServiceStruct = default(System.Structs.CandidateServiceStruct);
            candidateServiceStruct = System.Deployments.PerformanceFactory.ValueConfiguration(this, candidateServiceStruct, 13);
            // A fresh Guid is created on every call, so each request built here carries its own
            // id.
            candidateServiceStruct.m_ContainerCallback = Guid.NewGuid();
            System.Structs.CandidateServiceStruct validator = System.Deployments.PerformanceFactory.WorkerConfiguration(candidateServiceStruct, System.Windows.Data.Extensions.Trees.AlgoEnumerator.m_DispatcherCallback(), this);
            // The cast throws if the validator's _BroadcasterCallback is not a string. The tag
            // value is a bool that defaults to true.
            System.Deployments.PerformanceFactory.ProccesorConfiguration((string)validator._BroadcasterCallback, System.Root.AlgoContainer.m_CandidateCallback, GetValue(tag), candidateServiceStruct);
            // Returns the request that was built before validation, not the validator that
            // WorkerConfiguration produced.
            return candidateServiceStruct;
        }

        private System.Structs.CandidateServiceStruct BuildStateRequest(bool useConfiguration = false)
        {
            // Both callers in this class pass no argument, so they take the else branch. The
            // configuration branch runs only for callers that pass true.
            if (useConfiguration)
            {
                System.Structs.CandidateServiceStruct candidateServiceStruct = default(System.Structs.CandidateServiceStruct);
                candidateServiceStruct = System.Deployments.PerformanceFactory.ValueConfiguration(this, candidateServiceStruct, 13);
                candidateServiceStruct.m_SchemaCallback = System.Windows.Data.Extensions.Trees.ValueEnumerator.m_DispatcherCallback(System.Managers.ProductFactory.ListService());
                // Expands the request into a sequence, and KeysExtension reduces it back to a
                // single request before validation.
                IEnumerable<System.Structs.CandidateServiceStruct> enumerable = System.Deployments.PerformanceFactory.ValueConfiguration(this, candidateServiceStruct);
                return System.Deployments.PerformanceFactory.WorkerConfiguration(System.Extensions.DispatcherExtension.KeysExtension(enumerable), System.Windows.Data.Extensions.Trees.AlgoEnumerator.m_DispatcherCallback(), this);
            }
            else
            {
                // UpdateConfiguration runs before ComputeConfiguration, so the computed request
                // reflects the state just updated.
                System.Deployments.PerformanceFactory.UpdateConfiguration(this);
                return System.Deployments.PerformanceFactory.WorkerConfiguration(System.Deployments.PerformanceFactory.ComputeConfiguration(this), System.Windows.Data.Extensions.Trees.AlgoEnumerator.m_DispatcherCallback(), this);
            }
        }

        /// <summary>
        /// Returns a compiled Regex for TextToFind, or null when it cannot be built. UpdateConsumer
        /// treats null as a reason to skip its work.
        /// </summary>
        public Regex InsertConsumer(bool forceRegex = false)
        {
            try
            {
                System.Text.RegularExpressions.RegexOptions regexOptions = default(System.Text.RegularExpressions.RegexOptions);
                if (CaseSensitive == false)
                {
                    // IgnoreCase is added only when CaseSensitive is false. Otherwise the default
                    // options leave matching case-sensitive.
                    regexOptions = regexOptions | System.Text.RegularExpressions.RegexOptions.IgnoreCase;
                }
                if (this.UseRegEx == true || forceRegex == true)
                {
                    return new Regex(this.TextToFind, regexOptions);
                }
                else
                {
                    // Without regex mode the text is escaped, so it matches literally. For
                    // example, "a.b" becomes "a\.b" and matches only those three characters.
                    return new Regex(System.Text.RegularExpressions.Regex.Escape(this.TextToFind), regexOptions);
                }
            }
            catch
            {
                // An invalid pattern, or a null TextToFind, throws inside the try. This returns
                // null instead of letting the exception escape.
                return null;
            }
        }

        public void CountConsumer(bool useDefault = true)
        {
            this.GetValue(_Algo);
            object request;
            if (useDefault)
            {
                // With the default argument the request comes from InvokingExtension. Otherwise
                // BuildStateRequest builds it.
                request = System.Extensions.DispatcherExtension.InvokingExtension(this);
            }
            else
            {
                request = this.BuildStateRequest();
            }
            // The lasting state change comes from OnOptionsChanged, which recomputes m_List,
            // _Utils and m_Exception.
            this.OnOptionsChanged(this, new System.EventArgs());
        }

        public void DisableConsumer()
        {
            ClearValue(writer);
            ClearValue(_Setter);
            ClearValue(context);
            ClearValue(tag);
        }

        public void ResetConsumer()
        {
            // Loops at most ContainerLogger.m_Proc times, and not at all when that value is zero
            // or negative. Each pass either recounts through CountConsumer(false), or clears m_Map
            // and stops at once.
            for (int i = 0; i < System.Loggers.ContainerLogger.m_Proc; i++)
            {
                if (!System.Identifiers.SettingsIdentifier.m_ConsumerCallback(null))
                {
                    this.CountConsumer(false);
                }
                else
                {
                    this.SetValue(m_Map, false);
                    return;
                }
            }
        }

        /// <summary>
        /// Derives a request from the source's cache and computes two values from it with a Watcher
        /// converter. The second call passes an extra true flag. The values are stored in _Reponse
        /// and _Setter, and m_Map is then set to true.
        /// </summary>
        public void DefineConsumer(object source)
        {
            tiff.Pools.MappersCache cache = System.Extensions.TimerExtension.DebugExtension(source);
            System.Structs.CandidateServiceStruct request = System.Windows.Data.Extensions.Trees.TreeEnumerator.m_DispatcherCallback(cache.m_RegCallback);
            tiff.Identifiers.Watcher watcher = new tiff.Identifiers.Watcher();
            object top = System.Deployments.PerformanceFactory.WorkerConfiguration(request, watcher, this);
            // Writes only when the value differs, so an unchanged value raises no property-changed
            // callback. Both targets are registered as double, and SetValue throws
            // ArgumentException for a value of any other type.
            if (!object.Equals(top, this.GetValue(_Reponse)))
            {
                this.SetValue(_Reponse, top);
            }
            object left = System.Deployments.PerformanceFactory.WorkerConfiguration(request, watcher, this, true);
            if (!object.Equals(left, this.GetValue(_Setter)))
            {
                this.SetValue(_Setter, left);
            }
            this.SetValue(m_Map, true);
        }

        public void UpdateConsumer(object sender, bool resetAfter = false)
        {
            // The Regex is built here only as a validity check and is not kept. Nothing runs when
            // the pattern does not compile.
            if (this.InsertConsumer() != null)
            {
                this.ReadConsumer();
                this.GetValue(_Algo);
                if (resetAfter)
                {
                    // DisableConsumer runs before ResetConsumer, so the reset loop starts with
                    // writer, _Setter, context and tag back at their defaults.
                    this.DisableConsumer();
                    this.ResetConsumer();
                }
            }
        }

        public void AwakeConsumer(bool fromResources = false)
        {
            System.Structs.CandidateServiceStruct request = this.BuildStateRequest();
            if (fromResources)
            {
                ComputeConsumer();
                // m_Map is cleared just before DefineConsumer, which ends by setting it true. On
                // this path it therefore reads true when the request is submitted.
                this.SetValue(m_Map, false);
                this.DefineConsumer(this);
                // The index pairs the request's _MapperCallback with "res" here and with "menu" in
                // the other branch. Entries from the two sources differ only in that second
                // element.
                request.Indexes.Add(System.Facades.CacheFacade.m_AwakeCallback(new string[] { (string)request._MapperCallback, "res" }));
            }
            else
            {
                request.Indexes.Add(System.Facades.CacheFacade.m_AwakeCallback(new string[] { (string)request._MapperCallback, "menu" }));
            }
            tiff.Pools.ValuesCache cache = System.Windows.Data.Extensions.Trees.PairEnumerator.m_DispatcherCallback();
            cache._BrokerCallback = request;
            // MoveConfiguration submits the cache with the request attached. Only the status
            // m_AwakeCallback counts as success, and any other status clears m_Map.
            tiff.Enums.PathEnum status = System.Deployments.PerformanceFactory.MoveConfiguration(cache);
            if (tiff.Enums.PathEnum.m_AwakeCallback == status)
            {
                // The result flag is copied from the cache into m_Map first, and Replace runs only
                // when that stored flag is true.
                this.SetValue(m_Map, (bool)cache._FactoryCallback);
                if ((bool)this.GetValue(m_Map) == true)
                {
                    this.Replace();
                }
                this.GetValue(_Algo);
            }
            else
            {
                this.SetValue(m_Map, false);
            }
        }

        public void ReadConsumer()
        {
            System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.CurrentUICulture;
            // producer defaults to the empty string. Splitting "" on ':' gives a one-element array
            // holding "", never an empty array.
            string[] parts = ((string)this.GetValue(producer)).Split(new char[] { ':' });
        }

        public void Replace()
        {
            // When either condition holds, DisableConsumer resets the four options to their
            // defaults. Otherwise the method returns without changing any state.
            if (System.Container.m_CallbackCallback.m_DispatcherCallback(null) || !System.Data.ServiceState.m_CallbackCallback(m_Exception))
            {
                this.DisableConsumer();
                return;
            }
            if (System.Data.ServiceState.m_CallbackCallback(context))
            {
                return;
            }
        }

        public void ComputeConsumer()
        {
            System.Container.SchemaCallback schema = System.Container.ServiceState.m_Factory();
            schema.m_SchemaCallback = GetValue(_Tokenizer);
            string text = (string)this.GetValue(producer);
            // With producer at its default empty string, the parse step is skipped and schema
            // keeps whatever m_DispatcherCallback it already had.
            if (text != "")
            {
                schema.m_DispatcherCallback = System.Deployments.TextException.m_RegistryCallback(text);
            }
        }

        /// <summary>
        /// AssetService runs first. PostService and CountConfiguration run before any registration,
        /// and all seventeen properties are registered only when the gate check passes. Register
        /// throws on a duplicate name for the same owner, so each name fetched must differ from the
        /// others. Each default must match its property type exactly, which is why the doubles use
        /// 100d rather than the int 100.
        /// </summary>
        static ConnectionProccesorState()
        {
            System.Expressions.PropertyRegExpression.AssetService();
            if (System.Expressions.PropertyRegExpression.AwakeService(188))
            {
                System.Expressions.PropertyRegExpression.PostService();
                tiff.Wrappers.StrategyComparatorWrapper.CountConfiguration();
                _Role = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34182), typeof(IEnumerable), typeof(ConnectionProccesorState), new PropertyMetadata());
                m_Publisher = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34200), typeof(object), typeof(ConnectionProccesorState), new PropertyMetadata(0));
                _Server = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34230), typeof(System.Windows.Data.IValueConverter), typeof(ConnectionProccesorState), new PropertyMetadata());
                producer = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34270), typeof(string), typeof(ConnectionProccesorState), new UIPropertyMetadata(""));
                _Request = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34294), typeof(string), typeof(ConnectionProccesorState), new UIPropertyMetadata(""));
                _Tokenizer = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34328), typeof(bool), typeof(ConnectionProccesorState), new UIPropertyMetadata(false));
                m_List = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34356), typeof(bool), typeof(ConnectionProccesorState), new UIPropertyMetadata(false));
                _Utils = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34376), typeof(bool), typeof(ConnectionProccesorState), new UIPropertyMetadata(false));
                _Queue = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34406), typeof(bool), typeof(ConnectionProccesorState), new UIPropertyMetadata(false));
                m_Exception = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34426), typeof(bool), typeof(ConnectionProccesorState), new UIPropertyMetadata(false));
                m_Map = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34448), typeof(bool), typeof(ConnectionProccesorState), new UIPropertyMetadata(false));
                writer = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34478), typeof(ConnectionProccesorState.ReadIdentityOptions), typeof(ConnectionProccesorState), new UIPropertyMetadata(default(ConnectionProccesorState.ReadIdentityOptions)));
                _Setter = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34498), typeof(double), typeof(ConnectionProccesorState), new UIPropertyMetadata(100d));
                _Reponse = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34522), typeof(double), typeof(ConnectionProccesorState), new UIPropertyMetadata(100d));
                context = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34544), typeof(bool), typeof(ConnectionProccesorState), new UIPropertyMetadata(true));
                tag = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34572), typeof(bool), typeof(ConnectionProccesorState), new UIPropertyMetadata(true));
                _Algo = DependencyProperty.Register(System.Expressions.PropertyRegExpression.DeleteService(34600), typeof(Window), typeof(ConnectionProccesorState), new UIPropertyMetadata());
            }
        }

        private void OnOptionsChanged(object sender, EventArgs e)
        {
            // Order matters: _Utils reads m_Exception before it is rewritten, and m_Exception
            // reads the m_List just written. With _Queue true and m_Exception false, the results
            // are m_List false, _Utils true and m_Exception true. With _Queue false, all three
            // come out as m_List true, _Utils false and m_Exception false.
            this.SetValue(m_List, !(bool)GetValue(_Queue));
            this.SetValue(_Utils, ((bool)GetValue(_Queue)) && !((bool)GetValue(m_Exception)));
            this.SetValue(m_Exception, ((bool)GetValue(_Queue)) && !((bool)GetValue(m_List)));
        }

        private void OnFindExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            // Takes the "res" path of AwakeConsumer, which also recomputes the schema and calls
            // DefineConsumer before submitting.
            this.AwakeConsumer(true);
        }

        public System.Adapter.Mapper StopConsumer()
        {
            System.Adapter.Mapper result;
            // The lock is taken on the Type object, so it is shared by every instance of this
            // class.
            lock (typeof(ConnectionProccesorState))
            {
                result = this.instance;
            }
            return result;
        }

        private void OnCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
        }

        private void OnSearchInExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            string[] parts = ((string)this.GetValue(producer)).Split(new char[] { ':' });
            // For example, "a:b" gives two parts and the message is built from "b". The default ""
            // gives one part, so the message is only the prefix. Three or more parts, as in
            // "a:b:c", match no case and throw nothing.
            switch (parts.Length)
            {
                case 0:
                    throw new tiff.Exceptions.PoolPropertException("Parameter SearchIn error");
                case 1:
                    throw new tiff.Exceptions.PoolPropertException(System.Verifiers.GuidVerifier.m_RegistryCallback() + parts[0]);
                case 2:
                    string message = System.Deployments.TextException.m_RegistryCallback(parts[1])[0] + ":";
                    throw new tiff.Exceptions.PoolPropertException(message);
            }
        }

        public CommandBinding CloneConsumer()
        {
            CommandBinding commandBinding = new CommandBinding();
            // Looks up by reflection the public static field on Commands whose name comes from
            // AvatarContainer. A missing field makes GetField return null, and GetValue then
            // throws. A value that is not an ICommand fails the cast.
            commandBinding.Command = (System.Windows.Input.ICommand)typeof(Commands.Commands).GetField(System.Root.AvatarContainer.m_DispatcherCallback()).GetValue(null);
            // OnOptionsChanged takes a plain EventArgs, and it fits ExecutedRoutedEventHandler
            // through parameter contravariance.
            commandBinding.Executed += new ExecutedRoutedEventHandler(OnOptionsChanged);
            return commandBinding;
        }

        public CommandBinding RegisterConsumer()
        {
            CommandBinding commandBinding = new CommandBinding();
            commandBinding.Command = (System.Windows.Input.ICommand)typeof(Commands.Commands).GetField(System.Root.AvatarContainer.m_RegCallback()).GetValue(null);
            commandBinding.Executed += new ExecutedRoutedEventHandler(OnFindExecuted);
            return commandBinding;
        }

        public CommandBinding SelectConsumer()
        {
            CommandBinding commandBinding = new CommandBinding();
            commandBinding.Command = (System.Windows.Input.ICommand)typeof(Commands.Commands).GetField(System.Root.AvatarContainer.m_FactoryCallback()).GetValue(null);
            commandBinding.Executed += new ExecutedRoutedEventHandler(OnCommandExecuted);
            // Handlers run in the order they were attached: OnCommandExecuted first, then
            // OnSearchInExecuted.
            commandBinding.Executed += new ExecutedRoutedEventHandler(OnSearchInExecuted);
            return commandBinding;
        }

        /// <summary>
        /// Read by StopConsumer under the lock on the Type object.
        /// </summary>
        private System.Adapter.Mapper instance;
    }
}
