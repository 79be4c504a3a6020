/*
 * Subclasses Converter and overrides its setup, cleanup, cancellation, callback, loading-settings
 * and page and attachment members with fixed behaviour. Setup and IsCancelling return true, the
 * RC-returning methods return default(RC), and out values become null or 0. The void hooks have
 * empty bodies, so calls into them have no effect. FindMock and QueryMock are extra members that
 * also return default(RC), and the _ManagerStruct field is never assigned or read.
 */
using System.Collections.Generic;
using TaskProcessor.Communicator;
using Utils;
using System.Runtime.CompilerServices;
using System.Models;
using System.Exporters;
using System.Factories;

namespace System.States
{
    public class WatcherIssuerState : Converter
    {
        private Val _ManagerStruct;

        static WatcherIssuerState()
        {
            AdapterInfoModel.RunMapper();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public WatcherIssuerState()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override bool Setup(string ident, XmlLogger counter, out string comp, bool issecond2)
        {
            comp = null;
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Cleanup()
        {
        }

        /// <summary>
        /// Returns true on every call, so any code that polls it gets the same answer each time.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override bool IsCancelling()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnWaitForTL()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnAbnormalExit(RC ident, string counter)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RC FindMock(MerchantIssuer last, string col, FileType role, IniFile last2, out List<string> resultList)
        {
            resultList = null;
            return default(RC);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnCallback(string instance)
        {
        }

        /// <summary>
        /// srcPwd is an in parameter, so this method cannot reassign the caller's reference,
        /// although it could still change the list's contents; it is not used. tag is set to null
        /// rather than to an empty list.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override RC GetAttachments(string item, string connection, out List<Archive.Entry> tag, in List<string> srcPwd)
        {
            tag = null;
            return default(RC);
        }

        /// <summary>
        /// proc is set to 0 for any file name, and default(RC) is the zero value of RC.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override RC GetPagesCount(string fileName, string cont , out int proc, bool removevisitor2, bool islast3, List<string> reference4)
        {
            proc = 0;
            return default(RC);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void OnFillLoadingSettings(IniFile instance)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal RC QueryMock(string def)
        {
            return default(RC);
        }
    }
}
