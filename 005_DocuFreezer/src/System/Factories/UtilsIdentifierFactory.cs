/*
 * An AppLogger subclass whose members all return fixed results: the validating and deleting
 * methods clear their out parameters and report true, and the rest do nothing. Each method is
 * marked NoInlining, so the JIT keeps it as a separate call instead of folding it into callers.
 * The outer type and its nested DefinitionIdentifierFactory each run AdapterInfoModel.RunMapper in
 * their own static constructor, so it runs before each type is first used.
 */
using System.Models;
using System.Exporters;
using System.Runtime.CompilerServices;
using TaskProcessor.Communicator;
using Utils;

namespace System.Factories
{
    public class UtilsIdentifierFactory : AppLogger
    {
        /// <summary>
        /// Ignores last; b and res always come back null and the result is always true.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool ValidateMock(Val last, out string b, out string res)
        { b = null; res = null; return true; }

        /// <summary>
        /// The out values are always null, zero and zero, and the result true, whatever res holds.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static bool DeleteMock(string res, out string connection, out ulong dir, out ulong instance2)
        { connection = null; dir = 0; instance2 = 0; return true; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void CompareMock(string info, bool includepred = false)
        { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void DestroyMock(string i)
        { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void AwakeMock()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void RemoveMock(Val instance)
        { return; }

        /// <summary>
        /// An empty override, so this type adds no work of its own when the next log opens.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void AfterOpenNextLog(string res)
        {
        }

        static UtilsIdentifierFactory()
        {
            AdapterInfoModel.RunMapper();
        }

        private sealed class DefinitionIdentifierFactory
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            public DefinitionIdentifierFactory()
                : base()
            {
            }

            /// <summary>
            /// FillMapper, StartMapper and CustomizeMapper all return true without reading their
            /// arguments.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool FillMapper(Utils.Controls.ItemBase item)
            {
                return true; 
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool StartMapper(ProcId pid, string sect, int idx, Tp_Base tpbase)
            {
                return true; 
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool CustomizeMapper(ProcId pid, string sect,
                int idx, Tp_Base tpbase)
            {
                return true; 
            }

            static DefinitionIdentifierFactory()
            {
                AdapterInfoModel.RunMapper();
            }

        }
        
   }


}
