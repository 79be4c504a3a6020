/*
 * Calls AdapterInfoModel.RunMapper from a static constructor, before the initializer type is first
 * used.
 */
using System.Models;

internal sealed class AssemblyInitializer
{
    static AssemblyInitializer()
    {
        AdapterInfoModel.RunMapper();
    }
}
