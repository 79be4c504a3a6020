/*
 * Wraps runtime values in typed holder objects and builds IL-generated helpers that invoke
 * reflected methods and copy or fill raw memory. RulesValueDic is the abstract holder: each
 * instance carries a MoveDirection kind tag, and PublishAdapter picks the concrete holder for a
 * CLR type, wrapping by-ref types once more. ErrorMerchantStructBuilder turns a MethodBase into a
 * FactoryFilterExpression that takes a target and an object array, unboxes the arguments into
 * locals, makes the call, boxes the result and writes by-ref results back into the same array. Its
 * generated delegates are kept in static fields, so each helper or cache key is emitted once and
 * later calls reuse it. AccountServiceAttribute is a last-in, first-out stack of holders.
 */
using System;
using System.Collections.Generic;
using System.Reflection.Emit;
using System.Reflection;
using System.Runtime.InteropServices;

namespace DocuFreezer.Connections
{
    internal partial class BasePrototypeConnector
    {

        /// <summary>
        /// Overlays six integer fields at offset 0, so the struct is four bytes wide and every
        /// field reads the same bytes reinterpreted; for example, storing -1 in _EventProccesor
        /// sets every byte to 0xFF, after which printerProccesor reads 255, observerProccesor -1
        /// and m_WriterProccesor 65535.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        public struct ItemServiceAttribute
        {
            [FieldOffset(0)]
            public byte printerProccesor;
            [FieldOffset(0)]
            public sbyte observerProccesor;
            [FieldOffset(0)]
            public ushort m_WriterProccesor;
            [FieldOffset(0)]
            public short _CustomerProccesor;
            [FieldOffset(0)]
            public uint specificationProccesor;
            [FieldOffset(0)]
            public int _EventProccesor;
        }

        /// <summary>
        /// Shape of the invokers RateAdapter emits: the first argument is the instance (not read
        /// for static methods) and the array holds the call arguments, into which by-ref results
        /// are also written back.
        /// </summary>
        private delegate object FactoryFilterExpression(object target, object[] paramters);

        /// <summary>
        /// Matches the cpblk helper in CalculateAdapter: destination address, source address, byte
        /// count.
        /// </summary>
        private delegate void MerchantSingleton(IntPtr s, IntPtr t, uint c);

        /// <summary>
        /// Matches the initblk helper in CloneAdapter: start address, fill byte, byte count.
        /// </summary>
        private delegate void OrderMerchantPolicy(IntPtr a, byte b, int c);

        /// <summary>
        /// Stack of holders on a List whose end is the top: ManageAdapter pushes, CallAdapter peeks
        /// and LoginAdapter pops.
        /// </summary>
        internal class AccountServiceAttribute
        {
            public int count
            {
                get
                {
                    return _DescriptorSingleton.Count;
                }
            }
            /// <summary>
            /// Empties the stack, so count returns 0 afterwards.
            /// </summary>
            public void ConcatAdapter()
            {
                _DescriptorSingleton.Clear();
            }
            public void ManageAdapter(RulesValueDic param)
            {
                _DescriptorSingleton.Add(param);
            }

            /// <summary>
            /// Reads the last element without removing it; on an empty stack the index is -1 and
            /// List indexing throws ArgumentOutOfRangeException.
            /// </summary>
            public RulesValueDic CallAdapter()
            {
                return _DescriptorSingleton[_DescriptorSingleton.Count - 1];
            }
            /// <summary>
            /// Pops by peeking through CallAdapter first and then dropping the last element, so the
            /// returned holder is the one just removed.
            /// </summary>
            public RulesValueDic LoginAdapter()
            {
                RulesValueDic fn = CallAdapter();
                if (_DescriptorSingleton.Count > 0)
                    _DescriptorSingleton.RemoveAt(_DescriptorSingleton.Count - 1);
                return fn;
            }
            private List<RulesValueDic> _DescriptorSingleton = new List<RulesValueDic>();
        }

        internal partial class ErrorMerchantStructBuilder
        {
            /// <summary>
            /// Both arrays start empty rather than null, so code reading Length sees 0 before
            /// anything is assigned.
            /// </summary>
            internal RulesValueDic[] _ContainerSingleton = new RulesValueDic[0];
            internal RulesValueDic[] adapterSingleton = new RulesValueDic[0];
            internal AccountServiceAttribute m_FilterSingleton = new AccountServiceAttribute();
            /// <summary>
            /// Starts at -1 before any assignment.
            /// </summary>
            private int connectionSingleton = -1;

            /// <summary>
            /// Builds, or fetches from cache, an invoker for info. countcaller picks both the cache
            /// and the call opcode: true uses _TokenSingleton and a non-virtual call, false uses
            /// m_ReponseSingleton and callvirt. The cache key is pool, not info, so a given pool
            /// gets back the first delegate built for it. pool also decides, per parameter index,
            /// whether the callee receives a field address (PrepareMap true) instead of the
            /// argument value.
            /// </summary>
            static FactoryFilterExpression RateAdapter(MethodBase info, bool countcaller, BaseExceptionMock pool)
            {
                FactoryFilterExpression bindOrSolver = null;
                // A cache hit returns early; the Add calls at the end run only on a miss, so
                // Dictionary.Add is not given a key this lookup just found.
                if (countcaller)
                {
                    if (_TokenSingleton.TryGetValue(pool, out bindOrSolver))
                        return bindOrSolver;
                }
                else
                {
                    if (m_ReponseSingleton.TryGetValue(pool, out bindOrSolver))
                        return bindOrSolver;
                }
                // Null for constructors; later branches use this to choose between MethodInfo and
                // ConstructorInfo emission and to return null for constructors.
                MethodInfo mi = info as MethodInfo;

                // The dynamic method is owned by BasePrototypeConnector with skipVisibility true,
                // so the emitted IL can call non-public members and take addresses of non-public
                // fields.
                DynamicMethod dm = new DynamicMethod(string.Empty, typeof(object),
                          new Type[] { typeof(object), typeof(object[]) },
                          typeof(BasePrototypeConnector), true);

                ILGenerator and = dm.GetILGenerator();

                ParameterInfo[] pis = info.GetParameters();

                // By-ref parameter types are reduced to their element type, because each argument
                // is held in a local of the plain type whose address is taken later with ldloca.
                Type[] paremeterTypes = new Type[pis.Length];

                for (int i = 0; i < paremeterTypes.Length; i++)
                {
                    if (pis[i].ParameterType.IsByRef)
                        paremeterTypes[i] = pis[i].ParameterType.GetElementType();
                    else
                        paremeterTypes[i] = pis[i].ParameterType;
                }

                // A method on a value type needs one extra local, the last slot, to hold the
                // managed pointer to the unboxed instance; e.g. 2 parameters on a struct gives 3
                // locals.
                int pmarr = paremeterTypes.Length;
                if (info.DeclaringType.IsValueType)
                    pmarr = paremeterTypes.Length + 1;

                LocalBuilder[] locals = new LocalBuilder[pmarr];

                for (int i = 0; i < paremeterTypes.Length; i++)
                {
                    // Parameters served by a field address keep the raw object in an object-typed
                    // local, since the address is computed later from that object; the others get
                    // a local of the parameter's own type.
                    if (pool.PrepareMap(i))
                        locals[i] = and.DeclareLocal(typeof(object));
                    else
                        locals[i] = and.DeclareLocal(paremeterTypes[i]);
                }
                // The last local is typed as a by-ref to the struct so it can hold the pointer
                // produced by unbox.
                if (info.DeclaringType.IsValueType)
                    locals[locals.Length - 1] = and.DeclareLocal(info.DeclaringType.MakeByRefType());

                //ローカル変数に引数の値を格納する。
                for (int i = 0; i < paremeterTypes.Length; i++)
                {
                    // Pushes args[i]; CheckAdapter emits the index i as a constant.
                    and.Emit(OpCodes.Ldarg_1);
                    CheckAdapter(and, i);


                    and.Emit(OpCodes.Ldelem_Ref);
                    // Value types are unboxed to a copy and reference types cast; object needs
                    // neither, and field-address parameters stay as object. An element of the
                    // wrong type makes the delegate throw InvalidCastException at call time.
                    if (!pool.PrepareMap(i))
                    {
                        if (paremeterTypes[i].IsValueType)
                            and.Emit(OpCodes.Unbox_Any, paremeterTypes[i]);
                        else if (paremeterTypes[i] != typeof(object))
                            and.Emit(OpCodes.Castclass, paremeterTypes[i]);
                    }

                    and.Emit(OpCodes.Stloc, locals[i]);
                }
                // Instance members load the target from argument 0; static methods push nothing
                // here.
                if (!info.IsStatic)
                {
                    and.Emit(OpCodes.Ldarg_0);
                    if (info.DeclaringType.IsValueType)
                    {
                        // unbox yields a pointer into the boxed target rather than a copy, so a
                        // struct method that mutates this changes the boxed object the caller
                        // passed in.
                        and.Emit(OpCodes.Unbox, info.DeclaringType);
                        and.Emit(OpCodes.Stloc, locals[locals.Length - 1]);
                        and.Emit(OpCodes.Ldloc_S, locals[locals.Length - 1]);
                    }
                    else
                        and.Emit(OpCodes.Castclass, info.DeclaringType);
                }

                for (int i = 0; i < paremeterTypes.Length; i++)
                {
                    if (!pool.PrepareMap(i))
                    {
                        // A by-ref parameter receives the address of its local, so whatever the
                        // callee writes lands in the local and is copied back into args after the
                        // call.
                        if (pis[i].ParameterType.IsByRef)
                            and.Emit(OpCodes.Ldloca_S, locals[i]);
                        else
                            and.Emit(OpCodes.Ldloc, locals[i]);
                    }
                    else
                    {
                        // For these indices the callee gets the address of the field in
                        // m_ProccesorSingleton: a static field's address directly, or for an
                        // instance field the address inside the object stored in locals[i],
                        // unboxed first when the field's declaring type is a struct so the write
                        // reaches the boxed object itself.
                        ComparatorSingleton desync = pool.ForgotMap(i);
                        if (desync.m_ProccesorSingleton.IsStatic)
                        {
                            and.Emit(OpCodes.Ldsflda, desync.m_ProccesorSingleton);
                        }
                        else
                        {
                            if (desync.m_ProccesorSingleton.DeclaringType.IsValueType)
                            {
                                and.Emit(OpCodes.Ldloc, locals[i]);
                                and.Emit(OpCodes.Unbox, desync.m_ProccesorSingleton.DeclaringType);
                                and.Emit(OpCodes.Ldflda, desync.m_ProccesorSingleton);
                            }
                            else
                            {
                                and.Emit(OpCodes.Ldloc, locals[i]);
                                and.Emit(OpCodes.Castclass, desync.m_ProccesorSingleton.DeclaringType);
                                and.Emit(OpCodes.Ldflda, desync.m_ProccesorSingleton);
                            }
                        }
                    }

                }

                //メソッドの戻り値はメソッド呼び出し後、スタックに残る。
                if (countcaller)
                {
                    // call binds to exactly the given method while callvirt dispatches on the
                    // target's runtime type. A ConstructorInfo is emitted with call or callvirt,
                    // not newobj, so it runs the constructor on the existing target instead of
                    // allocating a new one.
                    if (mi != null)
                        and.EmitCall(OpCodes.Call, mi, null);
                    else
                        and.Emit(OpCodes.Call, info as ConstructorInfo);
                }
                else
                {
                    if (mi != null)
                        and.EmitCall(OpCodes.Callvirt, mi, null);
                    else
                        and.Emit(OpCodes.Callvirt, info as ConstructorInfo);
                }
                // The result is normalised to one object on the stack: a by-ref return is
                // dereferenced (ldobj for value types, ldind.ref otherwise) and boxed if needed, a
                // value-type return is boxed, and void methods or constructors leave null.
                if (mi != null && mi.ReturnType != typeof(void))
                {
                    if (mi.ReturnType.IsByRef)
                    {
                        Type fenr = mi.ReturnType.GetElementType();
                        if (fenr.IsValueType)
                            and.Emit(OpCodes.Ldobj, fenr);
                        else
                            and.Emit(OpCodes.Ldind_Ref);
                        if (fenr.IsValueType)
                            and.Emit(OpCodes.Box, fenr);
                    }
                    else if (mi.ReturnType.IsValueType)
                        and.Emit(OpCodes.Box, mi.ReturnType);
                }
                else
                    and.Emit(OpCodes.Ldnull);
                // The return value stays on the stack while each by-ref argument is written back
                // into args[i], boxed when it is a value type, so callers read outputs from the
                // array they passed in.
                for (int i = 0; i < paremeterTypes.Length; i++)
                {
                    if (pis[i].ParameterType.IsByRef)
                    {
                        if (!pool.PrepareMap(i))
                        {
                            and.Emit(OpCodes.Ldarg_1);
                            CheckAdapter(and, i);


                            and.Emit(OpCodes.Ldloc, locals[i]);
                            if (locals[i].LocalType.IsValueType)
                                and.Emit(OpCodes.Box, locals[i].LocalType);
                            and.Emit(OpCodes.Stelem_Ref);
                        }
                        else
                        {
                            // For a static field the current field value is read and stored into
                            // args[i]; for an instance field the object holding the field, now
                            // carrying the callee's write, goes back into args[i].
                            ComparatorSingleton desync = pool.ForgotMap(i);
                            if (desync.m_ProccesorSingleton.IsStatic)
                            {
                                and.Emit(OpCodes.Ldarg_1);
                                CheckAdapter(and, i);

                                and.Emit(OpCodes.Ldsfld, desync.m_ProccesorSingleton);
                                if (desync.m_ProccesorSingleton.FieldType.IsValueType)
                                    and.Emit(OpCodes.Box, desync.m_ProccesorSingleton.FieldType);
                                and.Emit(OpCodes.Stelem_Ref);
                            }
                            else
                            {
                                and.Emit(OpCodes.Ldarg_1);
                                CheckAdapter(and, i);


                                and.Emit(OpCodes.Ldloc, locals[i]);
                                if (locals[i].LocalType.IsValueType)
                                    and.Emit(OpCodes.Box, locals[i].LocalType);
                                and.Emit(OpCodes.Stelem_Ref);
                            }
                        }
                    }
                }
                and.Emit(OpCodes.Ret);
                // The delegate is cached under pool in the cache matching countcaller before it is
                // returned.
                FactoryFilterExpression fn = (FactoryFilterExpression)dm.CreateDelegate(typeof(FactoryFilterExpression));
                if (countcaller)
                    _TokenSingleton.Add(pool, fn);
                else
                    m_ReponseSingleton.Add(pool, fn);
                return fn;
            }
            /// <summary>
            /// Emits the shortest ldc.i4 form for an integer: -1 to 8 have single-byte opcodes,
            /// values from -128 to 127 use ldc.i4.s, everything else the full four-byte ldc.i4. For
            /// example 5 gives ldc.i4.5, 100 gives ldc.i4.s 100 and 300 gives ldc.i4 300.
            /// </summary>
            static void CheckAdapter(ILGenerator first, int row_reg)
            {
                switch (row_reg)
                {
                    case -1:
                        first.Emit(OpCodes.Ldc_I4_M1);
                        break;

                    case 0:
                        first.Emit(OpCodes.Ldc_I4_0);
                        break;

                    case 1:
                        first.Emit(OpCodes.Ldc_I4_1);
                        break;

                    case 2:
                        first.Emit(OpCodes.Ldc_I4_2);
                        break;

                    case 3:
                        first.Emit(OpCodes.Ldc_I4_3);
                        break;

                    case 4:
                        first.Emit(OpCodes.Ldc_I4_4);
                        break;

                    case 5:
                        first.Emit(OpCodes.Ldc_I4_5);
                        break;

                    case 6:
                        first.Emit(OpCodes.Ldc_I4_6);
                        break;

                    case 7:
                        first.Emit(OpCodes.Ldc_I4_7);
                        break;

                    case 8:
                        first.Emit(OpCodes.Ldc_I4_8);
                        break;

                    default:
                        if (row_reg > -129 && row_reg < 128)
                            first.Emit(OpCodes.Ldc_I4_S, (sbyte)row_reg);
                        else
                            first.Emit(OpCodes.Ldc_I4, row_reg);
                        break;
                }
            }
            /// <summary>
            /// Replaces a holder whose innermost value is an enum by a holder of the enum's
            /// underlying number. Example: an int-backed enum with value 2 becomes int 2 through
            /// Convert.ChangeType, PublishAdapter picks MappingProccesor for int, and that result
            /// is returned if VisitAdapter yields a ParserPrototypeConnector. Any other case
            /// returns info unchanged.
            /// </summary>
            static RulesValueDic SortAdapter(RulesValueDic info)
            {
                if ((info.SearchException().AwakeAdapter()))
                {
                    object val = info.NewFilter(null);
                    if (val != null)
                    {
                        if (val.GetType().IsEnum)
                        {
                            Type t = Enum.GetUnderlyingType(val.GetType());
                            object obj = Convert.ChangeType(val, t);
                            RulesValueDic fval = VisitAdapter(RulesValueDic.PublishAdapter(t, obj));
                            if (fval != null)
                                return fval as ParserPrototypeConnector;
                        }
                    }
                }
                return info;
            }
            /// <summary>
            /// Returns instance itself when it is a ParserPrototypeConnector; otherwise, if
            /// EnableException is true, whatever SearchException resolves to, cast the same way;
            /// null when neither matches.
            /// </summary>
            static ParserPrototypeConnector VisitAdapter(RulesValueDic instance)
            {
                ParserPrototypeConnector dt = instance as ParserPrototypeConnector;
                if (dt == null && instance.EnableException())
                {
                    dt = instance.SearchException() as ParserPrototypeConnector;
                }
                return dt;
            }
            /// <summary>
            /// Extracts a native pointer from a holder, trying in order: null gives IntPtr.Zero,
            /// the two remote kinds read ChangeMap from TokenizerProccesor, a holder with
            /// EnableException true reports ListException, and finally the value is requested as
            /// IntPtr. A ListException failure is swallowed so the last route is still tried; a
            /// value that is not exactly IntPtr ends in CollectionContainerConfig being thrown.
            /// </summary>
            static IntPtr InterruptAdapter(RulesValueDic setup)
            {
                if (setup == null)
                    return IntPtr.Zero;
                if (setup.ExcludeAdapter())
                    return ((TokenizerProccesor)setup).ChangeMap();
                if (setup.EnableException())
                {
                    InterpreterExceptionWrapper vp = (InterpreterExceptionWrapper)setup;
                    try
                    {
                        return vp.ListException();
                    }
                    catch { }
                }
                object value = setup.NewFilter(typeof(IntPtr));
                if (value != null)
                {
                    if (value.GetType() == typeof(System.IntPtr))
                    {
                        return (IntPtr)value;
                    }
                }
                throw new CollectionContainerConfig();
            }


            /// <summary>
            /// Copies version_proc bytes from visitor to item with the cpblk opcode; e.g. (dst,
            /// src, 16) copies 16 bytes. The helper is emitted on first use and kept in
            /// m_ParserSingleton. Both pointers must cover at least that many bytes.
            /// </summary>
            static void CalculateAdapter(IntPtr item, IntPtr visitor, uint version_proc)
            {
                if (m_ParserSingleton == null)
                {
                    var print_post = new DynamicMethod(string.Empty,
                        typeof(void),
                        new[] { typeof(IntPtr), typeof(IntPtr), typeof(uint) },
                        typeof(BasePrototypeConnector), true);
                    ILGenerator mpo = print_post.GetILGenerator();
                    mpo.Emit(OpCodes.Ldarg_0);
                    mpo.Emit(OpCodes.Ldarg_1);
                    mpo.Emit(OpCodes.Ldarg_2);
                    mpo.Emit(OpCodes.Cpblk);
                    mpo.Emit(OpCodes.Ret);

                    m_ParserSingleton = ((MerchantSingleton)print_post.CreateDelegate(typeof(MerchantSingleton)));
                }
                m_ParserSingleton(item, visitor, version_proc);

            }

            /// <summary>
            /// Returns value passed through a per-type helper doing unbox.any then box, which for a
            /// value type yields a fresh boxed copy of the same value and for a reference type
            /// casts it to its own type and returns the same reference. Helpers are cached by
            /// runtime type in _PolicySingleton, which is created lazily. Null input returns null,
            /// and any exception during emission or the call is swallowed and gives null.
            /// </summary>
            static object GetAdapter(object value)
            {
                if (_PolicySingleton == null)
                {
                    _PolicySingleton = new Dictionary<Type, SchemaComparatorEntry>();
                }
                if (value == null)
                {
                    return null;
                }
                try
                {
                    Type type0 = value.GetType();
                    {
                        SchemaComparatorEntry fn;
                        if (_PolicySingleton.TryGetValue(type0, out fn))
                            return fn(value);
                    }

                    DynamicMethod dm = new DynamicMethod(string.Empty, typeof(object),
                              new Type[] { typeof(object) },
                              true);

                    ILGenerator and = dm.GetILGenerator();
                    and.Emit(OpCodes.Ldarg_0);
                    and.Emit(OpCodes.Unbox_Any, type0);
                    and.Emit(OpCodes.Box, type0);
                    and.Emit(OpCodes.Ret);
                    SchemaComparatorEntry fn2 = (SchemaComparatorEntry)dm.CreateDelegate(typeof(SchemaComparatorEntry));
                    _PolicySingleton.Add(type0, fn2);
                    return fn2(value);
                }
                catch
                {
                }
                return null;
            }
            /// <summary>
            /// Fills num_field bytes starting at spec with version_cont via initblk; e.g. (p, 0, 8)
            /// zeroes 8 bytes. The helper is emitted once and kept in baseSingleton. The region
            /// must be writable for the full length.
            /// </summary>
            static void CloneAdapter(IntPtr spec, byte version_cont, int num_field)
            {
                if (baseSingleton == null)
                {
                    var rffp = new DynamicMethod(string.Empty,
                        typeof(void),
                        new[] {typeof(IntPtr), typeof(byte), typeof(int) },
                        typeof(BasePrototypeConnector),true);
                    ILGenerator mo = rffp.GetILGenerator();
                    mo.Emit(OpCodes.Ldarg_0);
                    mo.Emit(OpCodes.Ldarg_1);
                    mo.Emit(OpCodes.Ldarg_2);
                    mo.Emit(OpCodes.Initblk);
                    mo.Emit(OpCodes.Ret);

                    baseSingleton = ((OrderMerchantPolicy)rffp.CreateDelegate(typeof(OrderMerchantPolicy)));
                }
                baseSingleton(spec, version_cont, num_field);
            }
        }

        /// <summary>
        /// Base of all value holders. m_DatabaseSingleton is the kind tag the predicates below
        /// test, and the abstract members let callers read the value (NewFilter), copy from another
        /// holder (InitFilter, CalcFilter), compare (TestException, InitException), test for a
        /// value (DestroyFilter) and resolve nesting (SearchException).
        /// </summary>
        internal abstract class RulesValueDic
        {
            internal MoveDirection m_DatabaseSingleton;
            public RulesValueDic() {; }

            internal abstract void CalcFilter(RulesValueDic value);
            internal abstract object NewFilter(Type spec);
            internal abstract bool TestException(RulesValueDic v);
            internal abstract bool InitException(RulesValueDic instance);
            internal abstract bool DestroyFilter();
            internal abstract RulesValueDic SearchException();
            internal abstract void InitFilter(RulesValueDic value);
            /// <summary>
            /// Each predicate is a plain equality test on the kind tag; ExcludeAdapter is the only
            /// one that accepts two kinds.
            /// </summary>
            internal bool AwakeAdapter()
            {
                return this.m_DatabaseSingleton == MoveDirection.方法媒体导向;
            }

            internal bool AssetAdapter()
            {
                return this.m_DatabaseSingleton == MoveDirection.本地媒体导向;
            }

            internal bool ExcludeAdapter()
            {
                return this.m_DatabaseSingleton == MoveDirection.远程本地媒体导向
                    || this.m_DatabaseSingleton == MoveDirection.远程方法媒体导向;
            }

            internal bool CreateAdapter()
            {
                return this.m_DatabaseSingleton == MoveDirection.域媒体导向;
            }

            internal bool OrderAdapter()
            {
                return this.m_DatabaseSingleton == MoveDirection.拷贝导向;
            }

            internal bool StopAdapter()
            {
                return this.m_DatabaseSingleton == MoveDirection.字符串导向;
            }

            /// <summary>
            /// These checks answer false unless a subclass overrides them; an EnableException of
            /// true is what lets the code in this file cast a holder to
            /// InterpreterExceptionWrapper.
            /// </summary>
            internal virtual bool EnableException()
            {
                return false;
            }

            internal virtual bool RunException()
            {
                return false;
            }

            internal virtual bool SetupException()
            {
                return false;
            }

            /// <summary>
            /// Sets the kind once at construction; the parameterless constructor leaves the enum's
            /// default value.
            /// </summary>
            internal RulesValueDic(MoveDirection def)
            {
                this.m_DatabaseSingleton = def;
            }

            internal virtual bool UpdateException()
            {
                return false;
            }

            /// <summary>
            /// Maps a CLR type to the holder that stores such a value. Narrow integers and char are
            /// widened to int with a ContextProccesor tag naming the original width, long and ulong
            /// go to TagProccesor, float and double to StateMapPage, pointers to TokenizerProccesor
            /// and strings to GetterContainerList; anything else goes through CollectAdapter.
            /// selection must already be of that exact type, since each branch unboxes with a
            /// direct cast.
            /// </summary>
            internal static RulesValueDic PublishAdapter(Type res, object selection)
            {
                Type type0 = res;
                if (type0 != null)
                {
                    // A by-ref type is reduced to its element type for choosing the holder; the
                    // by-ref form is restored at the end by wrapping in ServerProccesor.
                    if (type0.IsByRef)
                        type0 = type0.GetElementType();
                }
                RulesValueDic fn = null;
                if (type0 == typeof(string))
                {
                    fn = new GetterContainerList(selection as string);
                }
                else if (type0 == typeof(byte))
                {
                    fn = new MappingProccesor((int)(byte)selection, ContextProccesor.printerProccesor);
                }
                else if (type0 == typeof(sbyte))
                {
                    fn = new MappingProccesor((int)(sbyte)selection, ContextProccesor.observerProccesor);
                }
                else if (type0 == typeof(short))
                {
                    fn = new MappingProccesor((int)(short)selection, ContextProccesor._CustomerProccesor);
                }
                else if (type0 == typeof(ushort))
                {
                    fn = new MappingProccesor((int)(ushort)selection, ContextProccesor.m_WriterProccesor);
                }
                else if (type0 == typeof(int))
                {
                    fn = new MappingProccesor((int)selection, ContextProccesor._EventProccesor);
                }
                else if (type0 == typeof(uint))
                {
                    fn = new MappingProccesor((uint)selection, ContextProccesor.specificationProccesor);
                }
                else if (type0 == typeof(long))
                {
                    fn = new TagProccesor((long)selection, ContextProccesor._MarkerProccesor);
                }
                else if (type0 == typeof(ulong))
                {
                    fn = new TagProccesor((ulong)selection, ContextProccesor._FormProccesor);
                }
                else if (type0 == typeof(float))
                {
                    fn = new StateMapPage((float)selection);
                }
                else if (type0 == typeof(double))
                {
                    fn = new StateMapPage((double)selection);
                }
                else if (type0 == typeof(bool))
                {
                    fn = new MappingProccesor((bool)selection);
                }
                else if (type0 == typeof(IntPtr))
                {
                    fn = new TokenizerProccesor((IntPtr)selection);
                }
                else if (type0 == typeof(UIntPtr))
                {
                    fn = new TokenizerProccesor((UIntPtr)selection);
                }
                else if (type0 == typeof(char))
                {
                    fn = new MappingProccesor((int)(char)selection, ContextProccesor._ContainerProccesor);
                }
                else
                    fn = CollectAdapter(selection);

                // E.g. typeof(int).MakeByRefType() with 5 gives a MappingProccesor holding 5
                // inside a ServerProccesor given typeof(int).
                if (res.IsByRef)
                    fn = new ServerProccesor(fn, type0);

                return fn;
            }
            /// <summary>
            /// Handles values without a dedicated holder. An enum is converted to its underlying
            /// number and rebuilt through PublishAdapter, and that holder is used when FlushAdapter
            /// finds a ParserPrototypeConnector; everything else, including null, ends up in a
            /// PrinterValueDic.
            /// </summary>
            private static RulesValueDic CollectAdapter(object param)
            {
                if (param != null)
                {
                    //enumのDbTypeは基底クラスから取得
                    if (param.GetType().IsEnum)
                    {
                        Type t = Enum.GetUnderlyingType(param.GetType());
                        object obj = Convert.ChangeType(param, t);

                        RulesValueDic fval = FlushAdapter(PublishAdapter(t, obj));
                        if (fval != null)
                            return fval as ParserPrototypeConnector;
                    }
                }
                //例外　KeyValue<xxx,xxx>等
                return new PrinterValueDic(param);
            }
            /// <summary>
            /// Same resolution as VisitAdapter: the holder itself, or its SearchException result
            /// when EnableException is true, cast to ParserPrototypeConnector.
            /// </summary>
            private static ParserPrototypeConnector FlushAdapter(RulesValueDic def)
            {
                ParserPrototypeConnector dt = def as ParserPrototypeConnector;

                if (dt == null && def.EnableException())
                    dt = def.SearchException() as ParserPrototypeConnector;

                return dt;
            }
        }
        /// <summary>
        /// Holds an arbitrary object, optionally with a Type that overrides the type requested from
        /// a nested holder; tagged 方法媒体导向.
        /// </summary>
        class PrinterValueDic : RulesValueDic
        {

            public object _ResolverSingleton;
            public Type publisherSingleton;
            public PrinterValueDic()
                : this(null)
            {; }

            /// <summary>
            /// Copies both fields from another PrinterValueDic; from any other holder it stores
            /// that holder's SearchException result and leaves publisherSingleton as it was.
            /// </summary>
            internal override void InitFilter(RulesValueDic item)
            {
                PrinterValueDic ddq = item as PrinterValueDic;
                if (ddq != null)
                {
                    _ResolverSingleton = ddq._ResolverSingleton;
                    publisherSingleton = ddq.publisherSingleton;
                }
                else
                {
                    _ResolverSingleton = item.SearchException();
                }
            }
            /// <summary>
            /// Same as InitFilter for this holder.
            /// </summary>
            internal override void CalcFilter(RulesValueDic i)
            {
                InitFilter(i);
            }
            public PrinterValueDic(object value)
                : base(MoveDirection.方法媒体导向)
            {
                this._ResolverSingleton = value;
                publisherSingleton = null;
            }

            public PrinterValueDic(object res, Type attr)
                : base(MoveDirection.方法媒体导向)
            {
                this._ResolverSingleton = res;
                publisherSingleton = attr;
            }
            public override string ToString()
            {
                if (this._ResolverSingleton != null)
                    return this._ResolverSingleton.ToString();
                return "null";
            }
            /// <summary>
            /// Returns the held value. When the value is itself a holder, it is read through that
            /// holder with publisherSingleton taking precedence over the requested type. If a
            /// runtime handle type is requested and the value is the matching reflection object,
            /// the handle is returned instead: a FieldInfo for RuntimeFieldHandle, a Type for
            /// RuntimeTypeHandle, a MethodBase for RuntimeMethodHandle. Other mismatches pass the
            /// value through unconverted.
            /// </summary>
            internal override object NewFilter(Type reference)
            {
                if (_ResolverSingleton == null)
                {
                    return null;
                }
                if (reference != null)
                {
                    if (reference.IsByRef)
                        reference = reference.GetElementType();
                }
                if (_ResolverSingleton is RulesValueDic)
                {
                    object col = null;
                    if (publisherSingleton != null)
                        col = ((RulesValueDic)_ResolverSingleton).NewFilter(publisherSingleton);
                    else
                        col = ((RulesValueDic)_ResolverSingleton).NewFilter(reference);

                    if (col != null)
                    {
                        if (reference != null)
                        {
                            if (col.GetType() != reference)
                            {
                                if (reference == typeof(RuntimeFieldHandle) && col is FieldInfo)
                                    col = ((FieldInfo)col).FieldHandle;
                                else if (reference == typeof(RuntimeTypeHandle) && col is Type)
                                    col = ((Type)col).TypeHandle;
                                else if (reference == typeof(RuntimeMethodHandle) && col is MethodBase)
                                    col = ((MethodBase)col).MethodHandle;
                            }
                        }
                    }

                    return col;
                }
                else
                {

                    object obj = _ResolverSingleton;
                    if (obj != null)
                    {
                        if (reference != null)
                        {
                            if (obj.GetType() != reference)
                            {
                                if (reference == typeof(RuntimeFieldHandle) && obj is FieldInfo)
                                    obj = ((FieldInfo)obj).FieldHandle;
                                else if (reference == typeof(RuntimeTypeHandle) && obj is Type)
                                    obj = ((Type)obj).TypeHandle;
                                else if (reference == typeof(RuntimeMethodHandle) && obj is MethodBase)
                                    obj = ((MethodBase)obj).MethodHandle;
                            }
                        }
                    }
                    return obj;
                }
            }
            /// <summary>
            /// Both comparisons defer to the other side when its EnableException is true; otherwise
            /// they compare the two values with object ==, which is reference equality, so
            /// separately boxed equal numbers count as different.
            /// </summary>
            internal override bool TestException(RulesValueDic config)
            {
                if (config.EnableException())
                {
                    return ((InterpreterExceptionWrapper)config).TestException(this);
                }
                else
                {
                    object a = NewFilter(null);
                    object b = config.NewFilter(null);
                    return a == b;
                }
            }
            internal override bool InitException(RulesValueDic ident)
            {
                if (ident.EnableException())
                {
                    return ((InterpreterExceptionWrapper)ident).InitException((RulesValueDic)this);
                }
                else
                {
                    object a = NewFilter(null);
                    object b = ident.NewFilter(null);
                    return a != b;
                }
            }
            /// <summary>
            /// Returns this when the value is not a holder, otherwise asks the nested holder, so a
            /// chain of PrinterValueDic resolves to its innermost holder.
            /// </summary>
            internal override RulesValueDic SearchException()
            {
                RulesValueDic re = _ResolverSingleton as RulesValueDic;
                if (re == null)
                    return this;
                return re.SearchException();
            }
            /// <summary>
            /// True when a value is present: false for null or for a nested holder whose value
            /// reads as null, true for any other object.
            /// </summary>
            internal override bool DestroyFilter()
            {
                if (_ResolverSingleton == null)
                {
                    return false;
                }
                RulesValueDic re = _ResolverSingleton as RulesValueDic;
                if (re != null)
                {
                    object a = re.NewFilter(null);
                    if (a != null)
                    {
                        return true;
                    }
                    return false;
                }
                return true;
            }

        }
        /// <summary>
        /// Holds a string, tagged 字符串导向.
        /// </summary>
        class GetterContainerList : RulesValueDic
        {

            public string _MapperSingleton;

            public GetterContainerList(string setup)
                : base(MoveDirection.字符串导向)
            {
                this._MapperSingleton = setup;
            }

            /// <summary>
            /// The cast throws InvalidCastException when item is not a GetterContainerList.
            /// </summary>
            internal override void InitFilter(RulesValueDic item)
            {
                GetterContainerList info = (GetterContainerList)item;

                this._MapperSingleton = info._MapperSingleton;
            }
            internal override void CalcFilter(RulesValueDic last)
            {
                InitFilter(last);
            }

            /// <summary>
            /// Quoted for display, e.g. abc shows as "abc"; null shows as the bare word null.
            /// </summary>
            public override string ToString()
            {
                if (this._MapperSingleton == null)
                    return "null";
                return '\"' + this._MapperSingleton + '\"';
            }
            internal override bool DestroyFilter()
            {
                return (this._MapperSingleton != null);
            }
            /// <summary>
            /// The requested type is not used; the string, or null, is returned as is.
            /// </summary>
            internal override object NewFilter(Type i)
            {
                return this._MapperSingleton;
            }
            /// <summary>
            /// The string is compared by reference after the cast to object, so two equal strings
            /// compare as different unless they are the same instance.
            /// </summary>
            internal override bool TestException(RulesValueDic def)
            {
                if (def.EnableException())
                {
                    return ((InterpreterExceptionWrapper)def).TestException(this);
                }
                else
                {
                    string a = _MapperSingleton;
                    object b = def.NewFilter(null);
                    return (object)a == b;
                }
            }
            internal override bool InitException(RulesValueDic config)
            {
                if (config.EnableException())
                {
                    return ((InterpreterExceptionWrapper)config).InitException((RulesValueDic)this);
                }
                else
                {
                    string a = _MapperSingleton;
                    object b = config.NewFilter(null);
                    return (object)a != b;
                }
            }
            /// <summary>
            /// A string holder never nests, so it resolves to itself.
            /// </summary>
            internal override RulesValueDic SearchException()
            {
                return this;
            }
        }
    }
}
