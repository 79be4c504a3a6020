/*
 * Keeps the options of a text search panel (text to find, replacement text, match flags, search
 * scope, window position and owner) as WPF dependency properties, and passes each search action on
 * to one shared searcher held in _searcher. The static constructor registers every property,
 * taking each name from CandidateParser.PrepareMock, so the property accessors work only after it
 * has run to its end. MoveInterceptor creates or swaps the searcher. The forwarding methods and
 * the CommandBinding factories dereference _searcher, so one of them should be called only after
 * the searcher is set. annotationWrapper carries ServiceAccount flags into the searcher and is
 * replaced only when a new searcher passes the check in GetSearcher.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Runtime.CompilerServices;

namespace DocuFreezer.Configurations
{
    public class MapperParserConfig : System.Windows.DependencyObject
    {
        /// <summary>
        /// SearchIn defaults to (RenderingType)0, which is pageinteract.
        /// </summary>
        public enum RenderingType { pageinteract, pre_president }

        /// <summary>
        /// The values are powers of two, so they combine: pattern is 1, customers is 2, and both
        /// together give 3. A new instance starts annotationWrapper at 0, with no flag set.
        /// </summary>
        [Flags()]
        public enum ServiceAccount { pattern = 1, customers = 1 << 1 };
        
        /// <summary>
        /// Passed to the searcher by GetSearcher, MoveInterceptor, SetupInterceptor and Replace.
        /// Only GetSearcher assigns it, and only when the new searcher passes.
        /// </summary>
        public ServiceAccount annotationWrapper;

        /// <summary>
        /// Null until MoveInterceptor or CreateSearcher assigns it. The constructor leaves it
        /// unset.
        /// </summary>
        private DocuFreezer.Strategies.RegWrapper _searcher;
        
        /// <summary>
        /// Each DependencyProperty field is assigned once, in the static constructor, and stays
        /// null if that constructor returns early.
        /// </summary>
        public static readonly DependencyProperty pageWrapper;
        public static readonly DependencyProperty propertyWrapper;
        public static readonly DependencyProperty _TokenWrapper;
        public static readonly DependencyProperty _RoleWrapper;
        public static readonly DependencyProperty _SetterWrapper;
        public static readonly DependencyProperty m_FacadeWrapper;
        public static readonly DependencyProperty valWrapper;
        public static readonly DependencyProperty attrWrapper;
        public static readonly DependencyProperty m_RegistryWrapper;
        public static readonly DependencyProperty printerWrapper;
        public static readonly DependencyProperty proccesorWrapper;
        public static readonly DependencyProperty m_DatabaseWrapper;
        public static readonly DependencyProperty m_ServiceWrapper;
        public static readonly DependencyProperty clientWrapper;
        public static readonly DependencyProperty identifierWrapper;
        public static readonly DependencyProperty _ProducerWrapper;
        public static readonly DependencyProperty m_InvocationWrapper;

        /// <summary>
        /// Returns the current searcher without touching it, so the result is null if none has been
        /// set yet.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public DocuFreezer.Strategies.RegWrapper VisitInterceptor() { return (DocuFreezer.Strategies.RegWrapper)_searcher; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public MapperParserConfig()
        {
        }

        /// <summary>
        /// RunInterceptor and CallInterceptor bind the same command, Commands.Interceptor, to
        /// different handlers. A delegate cannot be made from a method of a null instance, so
        /// _searcher must be set before this is called.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public CommandBinding RunInterceptor()
        {
            return new CommandBinding(Commands.Interceptor, ((DocuFreezer.Bridges.AdvisorServerBridge)_searcher).ExecuteUtils);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public CommandBinding CallInterceptor()
        {
            return new CommandBinding(Commands.Interceptor, ((DocuFreezer.Bridges.AdvisorServerBridge)_searcher).CollectUtils);
        }

        /// <summary>
        /// Unlike the two methods above, this binds Commands.MapInterceptor, to RegisterUtils.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public CommandBinding CalcInterceptor()
        {
            return new CommandBinding(Commands.MapInterceptor, ((DocuFreezer.Bridges.AdvisorServerBridge)_searcher).RegisterUtils);
        }

        /// <summary>
        /// Returns the registered default, null, until a value is set or bound.
        /// </summary>
        public IEnumerable Editors { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (IEnumerable)GetValue(pageWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(pageWrapper, value); }
        }

        /// <summary>
        /// The registered default is a boxed int 0, so an unset CurrentEditor reads as 0 and not as
        /// null.
        /// </summary>
        public object CurrentEditor { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return GetValue(propertyWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(propertyWrapper, value); }
        }

        public IValueConverter InterfaceConverter { 
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (IValueConverter)GetValue(_TokenWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(_TokenWrapper, value); }
        }

        /// <summary>
        /// The default is the empty string, so the getter returns "" and not null before anything
        /// is set.
        /// </summary>
        public string TextToFind
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (string)GetValue(_RoleWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(_RoleWrapper, value); }
        }

        public string ReplacementText
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (string)GetValue(_SetterWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(_SetterWrapper, value); }
        }

        /// <summary>
        /// The bool properties default to false, except ShowSearchIn and AllowReplace, which
        /// default to true.
        /// </summary>
        public bool UseWildcards
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (bool)GetValue(m_FacadeWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(m_FacadeWrapper, value); }
        }
        public bool SearchUp
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (bool)GetValue(valWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(valWrapper, value); }
        }
        public bool CaseSensitive
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (bool)GetValue(attrWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(attrWrapper, value); }
        }

        public bool UseRegEx
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (bool)GetValue(m_RegistryWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(m_RegistryWrapper, value); }
        }

        public bool WholeWord
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (bool)GetValue(printerWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(printerWrapper, value); }
        }

        public bool AcceptsReturn
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (bool)GetValue(proccesorWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(proccesorWrapper, value); }
        }

        public RenderingType SearchIn
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (RenderingType)GetValue(m_DatabaseWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(m_DatabaseWrapper, value); }
        }

        /// <summary>
        /// Defaults to 100.0, as WindowTop does. The default must be a double literal, because WPF
        /// refuses at registration a default value whose type differs from the property type, so an
        /// int 100 would throw.
        /// </summary>
        public double WindowLeft
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (double)GetValue(m_ServiceWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(m_ServiceWrapper, value); }
        }
        public double WindowTop
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (double)GetValue(clientWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(clientWrapper, value); }
        }

        public bool ShowSearchIn
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (bool)GetValue(identifierWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(identifierWrapper, value); }
        }

        public bool AllowReplace
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (bool)GetValue(_ProducerWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(_ProducerWrapper, value); }
        }

        /// <summary>
        /// Defaults to null, so no owner window is set until a caller assigns one.
        /// </summary>
        public System.Windows.Window OwnerWindow
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return (System.Windows.Window)GetValue(m_InvocationWrapper); }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set { SetValue(m_InvocationWrapper, value); }
        }

        /// <summary>
        /// Replaces _searcher with a fresh instance without stopping the old one, unlike
        /// MoveInterceptor with resstop set.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private DocuFreezer.Bridges.AdvisorServerBridge CreateSearcher() {
            _searcher = new DocuFreezer.Strategies.RegWrapper();
            return _searcher;
        }

        /// <summary>
        /// Builds a candidate searcher and calls ExecuteUtils with the current flags and
        /// writeconfig. For example, if its Action has the CradleBot.PASS bit set, the returned
        /// flags, say 3, become annotationWrapper and the candidate is returned. Otherwise the
        /// candidate is dropped.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private DocuFreezer.Bridges.AdvisorServerBridge GetSearcher(bool writeconfig = false) {
            DocuFreezer.Strategies.RegWrapper searcher = new DocuFreezer.Strategies.RegWrapper();
            ServiceAccount account = searcher.ExecuteUtils(annotationWrapper, writeconfig);
            // A bitwise test, so any other bits set in Action do not matter.
            if ((searcher.Action & CradleBot.PASS) != 0) {
                annotationWrapper = account;
                return searcher;
            }
            // On failure the existing searcher is returned, which may be null, and
            // annotationWrapper keeps its old value.
            return _searcher;
        }

        /// <summary>
        /// Returns whatever Regex the searcher builds. includefirst is passed through unchanged.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public System.Text.RegularExpressions.Regex SelectUtils(bool includefirst = false) {
            return ((DocuFreezer.Strategies.RegWrapper)_searcher).SelectUtils(includefirst);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void AddUtils(bool removeident = true) {
            ((DocuFreezer.Strategies.RegWrapper)_searcher).AddUtils(removeident);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ViewUtils() {
            ((DocuFreezer.Strategies.RegWrapper)_searcher).ViewUtils();
        }

        /// <summary>
        /// OrderUtils, CancelUtils and RevertUtils call _searcher directly without a cast, and need
        /// it to be non-null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void OrderUtils() {
            _searcher.OrderUtils();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CancelUtils(object v) {
            _searcher.CancelUtils(v);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void RevertUtils(object v, bool movetoken = false) {
            _searcher.RevertUtils(v, movetoken);
        }

        /// <summary>
        /// Swaps in a searcher from GetSearcher and hands it the current flags through
        /// ReflectUtils. The old one is stopped first only when resstop is true. If GetSearcher
        /// fails its check, that stopped searcher is kept as _searcher.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void MoveInterceptor(bool resstop = false) {
            if (_searcher != null && resstop)
                _searcher.StopUtils();
            // GetSearcher returns either a new RegWrapper or the current _searcher, so this cast
            // gets back the type it returned.
            _searcher = (DocuFreezer.Strategies.RegWrapper)GetSearcher();
            // Null only when there was no previous searcher and the new one failed its check.
            // ReflectUtils is then skipped.
            if (_searcher == null)
                return;
            _searcher.ReflectUtils(annotationWrapper);
        }

        /// <summary>
        /// SetupInterceptor and Replace differ only in the extra false argument Replace passes to
        /// ResolveUtils.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SetupInterceptor() {
            _searcher.ResolveUtils(annotationWrapper);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void Replace() {
            _searcher.ResolveUtils(annotationWrapper, false);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CreateInterceptor()
        {
            _searcher.UpdateUtils();
        }

        /// <summary>
        /// Runs once, before first use of the type. It calls InitMock and then, unless
        /// PrintMock(368) is true, MapMock and NoticeWindows.AssetCode before registering the
        /// properties.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static MapperParserConfig() {
			DocuFreezer.Containers.CandidateParser.InitMock();
            // An early return leaves every DependencyProperty field null, and any property
            // accessor then passes null to GetValue or SetValue.
            if (DocuFreezer.Containers.CandidateParser.PrintMock(368))
                return;
            DocuFreezer.Containers.CandidateParser.MapMock();
            DocuFreezer.Instances.NoticeWindows.AssetCode();
            // Each name comes from PrepareMock. WPF throws if the same name is registered twice
            // for one owner type, so each call must yield a different name.
            pageWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38124), typeof(IEnumerable), typeof(MapperParserConfig), new PropertyMetadata(null));
            // Boxed int 0, not null, is the default for this object-typed property.
            propertyWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38142), typeof(object), typeof(MapperParserConfig), new PropertyMetadata(0));
            _TokenWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38172), typeof(IValueConverter), typeof(MapperParserConfig), new PropertyMetadata(null));
            _RoleWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38212), typeof(string), typeof(MapperParserConfig), new UIPropertyMetadata(""));
            _SetterWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38236), typeof(string), typeof(MapperParserConfig), new UIPropertyMetadata(""));
            m_FacadeWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38270), typeof(bool), typeof(MapperParserConfig), new UIPropertyMetadata(false));
            valWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38298), typeof(bool), typeof(MapperParserConfig), new UIPropertyMetadata(false));
            attrWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38318), typeof(bool), typeof(MapperParserConfig), new UIPropertyMetadata(false));
            m_RegistryWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38348), typeof(bool), typeof(MapperParserConfig), new UIPropertyMetadata(false));
            printerWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38368), typeof(bool), typeof(MapperParserConfig), new UIPropertyMetadata(false));
            proccesorWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38390), typeof(bool), typeof(MapperParserConfig), new UIPropertyMetadata(false));
            // A cast is needed so that the boxed default is a RenderingType and not an int.
            m_DatabaseWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38420), typeof(RenderingType), typeof(MapperParserConfig), new UIPropertyMetadata((RenderingType)0));
            m_ServiceWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38440), typeof(double), typeof(MapperParserConfig), new UIPropertyMetadata(100.0));
            clientWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38464), typeof(double), typeof(MapperParserConfig), new UIPropertyMetadata(100.0));
            // ShowSearchIn and AllowReplace are the only properties here with a default of true.
            identifierWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38486), typeof(bool), typeof(MapperParserConfig), new UIPropertyMetadata(true));
            _ProducerWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38514), typeof(bool), typeof(MapperParserConfig), new UIPropertyMetadata(true));
            m_InvocationWrapper = DependencyProperty.Register(DocuFreezer.Containers.CandidateParser.PrepareMock(38542), typeof(Window), typeof(MapperParserConfig), new UIPropertyMetadata(null));
        }
        /// <summary>
        /// Passes the sender on as the object handed to the searcher's CancelUtils.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void HandleCancel(object sender, EventArgs e) {
            CancelUtils(sender);
        }

        /// <summary>
        /// Reads AllowReplace from the sender, not from this instance. A sender of another type
        /// makes the cast throw InvalidCastException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void HandleReplace(object sender, ExecutedRoutedEventArgs e) {
            if (((MapperParserConfig)sender).AllowReplace)
                Replace();
        }

        /// <summary>
        /// Always passes movetoken as true, where a direct call to RevertUtils defaults it to
        /// false.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void HandleRevert(object sender, ExecutedRoutedEventArgs e) {
            RevertUtils(sender, true);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void HandleView(object sender, ExecutedRoutedEventArgs e) {
            ((DocuFreezer.Strategies.RegWrapper)_searcher).ViewUtils();
        }
    }
}
