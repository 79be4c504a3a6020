/*
 * Fills each public field of a type found by metadata token, as a static field, with a delegate to
 * a method whose token is derived from that field's own token.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace DocuFreezer.Maps
{
  class DelegateBinder
  {
    internal static Module _Module;
    internal delegate void ObjectHandler(object o);

    static DelegateBinder()
    {
      _Module = typeof(DelegateBinder).Assembly.ManifestModule;
    }
    internal static void BindFields(int typeToken)
    {
      // The TypeDef table prefix is added here, so callers pass only the row number.
      Type type = _Module.ResolveType(0x02000000 + typeToken);
      foreach (FieldInfo field in type.GetFields())
      {
        MethodInfo method = (MethodInfo)_Module.ResolveMethod(field.MetadataToken + 0x06000000);
        field.SetValue(null, Delegate.CreateDelegate(type, method));
      }
    }
  }
}
