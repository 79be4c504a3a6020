/*
 * Converter subclass that overrides the setup, cancellation, callback and attachment hooks with
 * fixed results. Setup and IsCancelling return true, ValidateUtils and GetAttachments return
 * default(RC), and GetAttachments sets its list output to null. The remaining hooks return without
 * acting. The static constructor calls CandidateParser.InitMock before first use.
 */
using DocuFreezer.Containers;
using Utils.Archive;
using DocuFreezer.Instances;
using Utils;
using System.Collections.Generic;
using TaskProcessor.Communicator;
using System.Runtime.CompilerServices;

#pragma warning disable

using ContainerListenerConvert = TaskProcessor.Communicator.Converter;

namespace DocuFreezer.Configurations
{
    /// <summary>
    /// ContainerListenerConvert is the alias declared above for
    /// TaskProcessor.Communicator.Converter.
    /// </summary>
    public class VisitorWrapper : ContainerListenerConvert
    {
        #region Methods Overrides

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override bool Setup(string value, XmlLogger second, bool outputfilter)
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override bool IsCancelling()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnWaitForTL() { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnAbnormalExit(RC config, string col) { }

        /// <summary>
        /// None of the four arguments is read, and the result is default(RC).
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public RC ValidateUtils(ContainerListenerInstance config, string cont, FileType third,
            IniFile init2)
        {
            return default;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnCallback(string task) { }

        // 从压缩包获取附件
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override RC GetAttachments(string spec, out List<Entry> visitor, in List<string> srcPwd)
        {
            visitor = null;
            return default;
        }

        /// <summary>
        /// The IniFile argument is neither read nor filled.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnFillLoadingSettings(IniFile task) { }

        #endregion
        [MethodImpl(MethodImplOptions.NoInlining)]
        public VisitorWrapper()
        {
        }
        static VisitorWrapper()
        {
            CandidateParser.InitMock();
        }
    }
}
