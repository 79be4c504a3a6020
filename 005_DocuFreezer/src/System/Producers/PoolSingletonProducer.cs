/*
 * A ScriptRunDataBase subclass that exposes a read-only log and temp folder path, plus
 * InvokeSingleton, which returns Converter's default value; its static constructor runs
 * AdapterInfoModel.RunMapper before first use.
 */
using System.Models;
using System.Runtime.CompilerServices;
using TaskProcessor.Communicator;
using Utils;
using Utils.Scripting;

namespace System.Producers
{
    public class PoolSingletonProducer : ScriptRunDataBase
    {
        public XmlLogger Log { [MethodImpl(MethodImplOptions.NoInlining)] get; }

        public string TempFolderPath { [MethodImpl(MethodImplOptions.NoInlining)] get; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Converter InvokeSingleton()
        { return default; }

        static PoolSingletonProducer()
        {
            AdapterInfoModel.RunMapper();
        }
    }
}
