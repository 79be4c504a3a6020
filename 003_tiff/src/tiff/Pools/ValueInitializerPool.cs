/*
 * Lays out a record for interop marshalling. It holds file attributes, eight unsigned and two
 * signed integers, and two fixed-length inline strings. ToString turns the instance into bytes
 * through a converter, then renders those bytes with SettingsType.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;
using System.Editors.Containers;

namespace tiff.Pools
{
    [Serializable]
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
    [BestFitMapping(false)]
    internal class ValueInitializerPool
    {
        public FileAttributes _ConsumerCallback;
        /// <summary>
        /// Sequential layout marshals fields in declaration order, so reordering or inserting
        /// fields changes the native layout.
        /// </summary>
        public uint identifierCallback;
        public uint m_RegCallback;
        public uint serviceCallback;
        public uint _CandidateCallback;
        public uint m_BroadcasterCallback;
        public uint m_FactoryCallback;
        public uint _DispatcherCallback;
        public uint _ComparatorCallback;
        public int _InitializerCallback;
        public int testsCallback;
        /// <summary>
        /// ByValTStr stores the string inline in a fixed 260-character buffer. A longer string is
        /// cut to fit, and room is kept for the terminating null.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
        public string _ProccesorCallback;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 14)]
        public string _ReaderCallback;

        public override string ToString()
        {
            // The whole instance is turned into bytes first, so every field, including both fixed
            // strings, feeds into the text that is returned.
            byte[] _Proc = Conversors.ConvertsConversor.m_ParameterCallback(this);
            SettingsType settingsType = new SettingsType();
            return settingsType.m_BrokerCallback(_Proc);
        }

        static ValueInitializerPool()
        {
            System.Expressions.PropertyRegExpression.AssetService();
        }
    }
}
