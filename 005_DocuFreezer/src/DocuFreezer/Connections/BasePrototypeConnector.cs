/*
 * Defines two value kinds nested in the connector. TagProccesor wraps a wide integer held in
 * recordProccesor and provides its conversions, arithmetic, bitwise, shift and comparison
 * operations. TokenizerProccesor wraps an address and writes values to the memory it names using
 * unsafe code. Most operations that take a second operand first unwrap it with SearchException
 * when EnableException reports a wrapper. They then require CreateAdapter before casting the
 * operand to TagProccesor, and throw CollectionContainerConfig otherwise. Many operations come in
 * pairs, one reading recordProccesor.processProccesor and one reading
 * recordProccesor._MockProccesor, while address handling branches on IntPtr.Size between a
 * TagProccesor holder (8-byte processes) and a MappingProccesor holder.
 */
using System;

namespace DocuFreezer.Connections
{
    internal partial class BasePrototypeConnector
    {
        private partial class TagProccesor : BasePrototypeConnector.ParserPrototypeConnector
        {
            /// <summary>
            /// The conversion group below builds a new MappingProccesor, TagProccesor or
            /// StateMapPage from one field of recordProccesor and tags it with a ContextProccesor
            /// kind. Here stateProccesor is cast to uint outside any checked expression, so unlike
            /// the range-checked conversions further down, this one cannot report a value that does
            /// not fit.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor ListFilter()
            {
                return new BasePrototypeConnector.MappingProccesor((uint)recordProccesor.stateProccesor, BasePrototypeConnector.ContextProccesor.IteratorMap);
            }

            /// <summary>
            /// Takes _ParameterProccesor without a check and tags it NodeMap. ReadFilter produces
            /// the same NodeMap kind from processProccesor, but with an overflow check.
            /// ComputeFilter forwards here, and ResetException's 4-byte path reads the result's
            /// templateProccesor._EventProccesor.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor ValidateFilter()
            {
                return new BasePrototypeConnector.MappingProccesor(recordProccesor._ParameterProccesor, BasePrototypeConnector.ContextProccesor.NodeMap);
            }

            /// <summary>
            /// Takes _ListenerProccesor tagged EdgeMap. IncludeFilter forwards here, and
            /// FindException's 4-byte path reads specificationProccesor from the result.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor ChangeFilter()
            {
                return new BasePrototypeConnector.MappingProccesor(recordProccesor._ListenerProccesor, BasePrototypeConnector.ContextProccesor.EdgeMap);
            }

            /// <summary>
            /// Copies processProccesor into a new TagProccesor tagged LocationMap, which is the tag
            /// ToString uses to pick the processProccesor reading. PatchFilter and CompareException
            /// give an equal result.
            /// </summary>
            public override BasePrototypeConnector.TagProccesor StartFilter()
            {
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor, BasePrototypeConnector.ContextProccesor.LocationMap);
            }

            /// <summary>
            /// Copies _MockProccesor into a new TagProccesor tagged PrinterMap, the counterpart of
            /// StartFilter. ConnectFilter forwards here and VerifyException builds the same value.
            /// </summary>
            public override BasePrototypeConnector.TagProccesor InsertFilter()
            {
                return new BasePrototypeConnector.TagProccesor(recordProccesor._MockProccesor, BasePrototypeConnector.ContextProccesor.PrinterMap);
            }

            /// <summary>
            /// This and the next seven methods only forward to another conversion. ComputeFilter
            /// equals ValidateFilter, PatchFilter equals StartFilter, WriteFilter equals
            /// ListFilter, IncludeFilter equals ChangeFilter and ConnectFilter equals InsertFilter,
            /// so editing a target also changes its alias.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor PostFilter()
            {
                return RunFilter();
            }

            public override BasePrototypeConnector.MappingProccesor QueryFilter()
            {
                return EnableFilter();
            }

            public override BasePrototypeConnector.MappingProccesor ComputeFilter()
            {
                return ValidateFilter();
            }

            public override BasePrototypeConnector.TagProccesor PatchFilter()
            {
                return StartFilter();
            }

            public override BasePrototypeConnector.MappingProccesor SelectFilter()
            {
                return SetupFilter();
            }

            public override BasePrototypeConnector.MappingProccesor WriteFilter()
            {
                return ListFilter();
            }

            public override BasePrototypeConnector.MappingProccesor IncludeFilter()
            {
                return ChangeFilter();
            }

            public override BasePrototypeConnector.TagProccesor ConnectFilter()
            {
                return InsertFilter();
            }

            /// <summary>
            /// The checked conversions each range-test one field and throw OverflowException when
            /// it does not fit, then widen the result to int. Here processProccesor must lie in
            /// -128..127: 100 yields a NaturalMap value of 100, while 200 throws.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor ForgotFilter()
            {
                return new BasePrototypeConnector.MappingProccesor((int)checked((sbyte)recordProccesor.processProccesor), BasePrototypeConnector.ContextProccesor.NaturalMap);
            }

            /// <summary>
            /// Applies the same sbyte range to _MockProccesor: 127 passes and 128 throws
            /// OverflowException.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor PrepareFilter()
            {
                return new BasePrototypeConnector.MappingProccesor((int)checked((sbyte)recordProccesor._MockProccesor), BasePrototypeConnector.ContextProccesor.NaturalMap);
            }

            /// <summary>
            /// Requires processProccesor to fit the short range -32768..32767 and tags it
            /// ControlMap, so -40000 throws OverflowException.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor DeleteFilter()
            {
                return new BasePrototypeConnector.MappingProccesor((int)checked((short)recordProccesor.processProccesor), BasePrototypeConnector.ContextProccesor.ControlMap);
            }

            /// <summary>
            /// Applies the same short range to _MockProccesor, also tagged ControlMap.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor InvokeFilter()
            {
                return new BasePrototypeConnector.MappingProccesor((int)checked((short)recordProccesor._MockProccesor), BasePrototypeConnector.ContextProccesor.ControlMap);
            }

            /// <summary>
            /// The checked counterpart of ValidateFilter, tagged NodeMap. For example, 3000000000
            /// throws because it exceeds int.MaxValue 2147483647. FillException's 4-byte path
            /// relies on this throw.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor ReadFilter()
            {
                return new BasePrototypeConnector.MappingProccesor(checked((int)recordProccesor.processProccesor), BasePrototypeConnector.ContextProccesor.NodeMap);
            }

            /// <summary>
            /// Applies the same int range check to _MockProccesor. RateException's 4-byte path goes
            /// through here.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor RevertFilter()
            {
                return new BasePrototypeConnector.MappingProccesor(checked((int)recordProccesor._MockProccesor), BasePrototypeConnector.ContextProccesor.NodeMap);
            }

            /// <summary>
            /// Builds the same value as StartFilter: processProccesor tagged LocationMap, with no
            /// range check.
            /// </summary>
            public override BasePrototypeConnector.TagProccesor CompareException()
            {
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor, BasePrototypeConnector.ContextProccesor.LocationMap);
            }

            /// <summary>
            /// Tags the value LocationMap but reads _MockProccesor, and throws OverflowException
            /// when that value lies outside the long range.
            /// </summary>
            public override BasePrototypeConnector.TagProccesor MapException()
            {
                return new BasePrototypeConnector.TagProccesor(checked((long)recordProccesor._MockProccesor), BasePrototypeConnector.ContextProccesor.LocationMap);
            }

            /// <summary>
            /// Requires processProccesor to fit the byte range 0..255 and tags it HandleMap: -1
            /// throws, 255 passes.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor CancelException()
            {
                return new BasePrototypeConnector.MappingProccesor((int)checked((byte)recordProccesor.processProccesor), BasePrototypeConnector.ContextProccesor.HandleMap);
            }

            /// <summary>
            /// Applies the same byte range to _MockProccesor.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor ViewException()
            {
                return new BasePrototypeConnector.MappingProccesor((int)checked((byte)recordProccesor._MockProccesor), BasePrototypeConnector.ContextProccesor.HandleMap);
            }

            /// <summary>
            /// Requires the ushort range 0..65535 and uses the IteratorMap kind, the same kind
            /// ListFilter produces from stateProccesor without a check.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor ReflectException()
            {
                return new BasePrototypeConnector.MappingProccesor((int)checked((ushort)recordProccesor.processProccesor), BasePrototypeConnector.ContextProccesor.IteratorMap);
            }

            /// <summary>
            /// Applies the same ushort range to _MockProccesor.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor DisableException()
            {
                return new BasePrototypeConnector.MappingProccesor((int)checked((ushort)recordProccesor._MockProccesor), BasePrototypeConnector.ContextProccesor.IteratorMap);
            }

            /// <summary>
            /// Requires processProccesor to fit the uint range 0..4294967295 and tags it EdgeMap,
            /// so any negative value throws OverflowException.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor RemoveException()
            {
                return new BasePrototypeConnector.MappingProccesor(checked((uint)recordProccesor.processProccesor), BasePrototypeConnector.ContextProccesor.EdgeMap);
            }

            /// <summary>
            /// Applies the same uint range to _MockProccesor. InstantiateException's 4-byte path
            /// depends on this check.
            /// </summary>
            public override BasePrototypeConnector.MappingProccesor CustomizeException()
            {
                return new BasePrototypeConnector.MappingProccesor(checked((uint)recordProccesor._MockProccesor), BasePrototypeConnector.ContextProccesor.EdgeMap);
            }

            /// <summary>
            /// A checked ulong conversion of processProccesor tagged PrinterMap, so a negative
            /// value throws instead of wrapping to a large positive number.
            /// </summary>
            public override BasePrototypeConnector.TagProccesor SetException()
            {
                return new BasePrototypeConnector.TagProccesor(checked((ulong)recordProccesor.processProccesor), BasePrototypeConnector.ContextProccesor.PrinterMap);
            }

            /// <summary>
            /// Builds the same value as InsertFilter: _MockProccesor tagged PrinterMap with no
            /// check.
            /// </summary>
            public override BasePrototypeConnector.TagProccesor VerifyException()
            {
                return new BasePrototypeConnector.TagProccesor(recordProccesor._MockProccesor, BasePrototypeConnector.ContextProccesor.PrinterMap);
            }

            /// <summary>
            /// Converts to float, which has a 24-bit significand, so large values round. For
            /// example, 16777217 becomes 16777216.
            /// </summary>
            public override BasePrototypeConnector.StateMapPage DefineException()
            {
                return new BasePrototypeConnector.StateMapPage((float)recordProccesor.processProccesor);
            }

            /// <summary>
            /// Converts to double, which represents every integer exactly up to 9007199254740992
            /// (2^53); larger values may round.
            /// </summary>
            public override BasePrototypeConnector.StateMapPage CountException()
            {
                return new BasePrototypeConnector.StateMapPage((double)recordProccesor.processProccesor);
            }

            /// <summary>
            /// Converts _MockProccesor to double, following the same rounding rule as
            /// CountException.
            /// </summary>
            public override BasePrototypeConnector.StateMapPage PushException()
            {
                return new BasePrototypeConnector.StateMapPage((double)recordProccesor._MockProccesor);
            }

            /// <summary>
            /// Each pointer-sized conversion builds a TokenizerProccesor. On 8-byte processes the
            /// full value from a TagProccesor conversion is used. Otherwise the 32-bit
            /// templateProccesor._EventProccesor of a MappingProccesor conversion is used; here
            /// that is ComputeFilter, the unchecked _ParameterProccesor reading.
            /// </summary>
            public override BasePrototypeConnector.TokenizerProccesor ResetException()
            {
                if (IntPtr.Size == 8)
                {
                    return new BasePrototypeConnector.TokenizerProccesor(PatchFilter().recordProccesor.processProccesor);
                }
                return new BasePrototypeConnector.TokenizerProccesor((long)ComputeFilter().templateProccesor._EventProccesor);
            }

            /// <summary>
            /// The _MockProccesor counterpart of ResetException. The 4-byte path casts
            /// specificationProccesor from IncludeFilter to ulong, which selects the constructor
            /// that sets MultiMap and MoveDirection.Ctor.
            /// </summary>
            public override BasePrototypeConnector.TokenizerProccesor FindException()
            {
                if (IntPtr.Size == 8)
                {
                    return new BasePrototypeConnector.TokenizerProccesor(ConnectFilter().recordProccesor._MockProccesor);
                }
                return new BasePrototypeConnector.TokenizerProccesor((ulong)IncludeFilter().templateProccesor.specificationProccesor);
            }

            /// <summary>
            /// Works like ResetException, but the 4-byte path goes through ReadFilter, so a
            /// processProccesor outside the int range throws OverflowException there.
            /// </summary>
            public override BasePrototypeConnector.TokenizerProccesor FillException()
            {
                if (IntPtr.Size == 8)
                {
                    return new BasePrototypeConnector.TokenizerProccesor(CompareException().recordProccesor.processProccesor);
                }
                return new BasePrototypeConnector.TokenizerProccesor((long)ReadFilter().templateProccesor._EventProccesor);
            }

            /// <summary>
            /// Works like FindException, but the 4-byte path goes through RemoveException, which
            /// throws for values outside 0..4294967295. The 8-byte path goes through the unchecked
            /// SetException on processProccesor... no range check applies to _MockProccesor here.
            /// </summary>
            public override BasePrototypeConnector.TokenizerProccesor InstantiateException()
            {
                if (IntPtr.Size == 8)
                {
                    return new BasePrototypeConnector.TokenizerProccesor(SetException().recordProccesor._MockProccesor);
                }
                return new BasePrototypeConnector.TokenizerProccesor((ulong)RemoveException().templateProccesor.specificationProccesor);
            }

            /// <summary>
            /// The 8-byte path goes through MapException, which throws when _MockProccesor is
            /// outside the long range, yet it then reads processProccesor of the copy. The 4-byte
            /// path uses the checked int reading from RevertFilter.
            /// </summary>
            public override BasePrototypeConnector.TokenizerProccesor RateException()
            {
                if (IntPtr.Size == 8)
                {
                    return new BasePrototypeConnector.TokenizerProccesor(MapException().recordProccesor.processProccesor);
                }
                return new BasePrototypeConnector.TokenizerProccesor((long)RevertFilter().templateProccesor._EventProccesor);
            }

            /// <summary>
            /// Uses no helper conversion. On 4-byte processes _MockProccesor must fit in uint, so
            /// 4294967296 throws OverflowException; on 8-byte processes it is passed whole.
            /// </summary>
            public override BasePrototypeConnector.TokenizerProccesor CheckException()
            {
                if (IntPtr.Size == 8)
                {
                    return new BasePrototypeConnector.TokenizerProccesor(recordProccesor._MockProccesor);
                }
                return new BasePrototypeConnector.TokenizerProccesor((ulong)checked((uint)recordProccesor._MockProccesor));
            }

            /// <summary>
            /// Negates processProccesor outside a checked expression, so in an unchecked context
            /// negating the type's minimum value yields that same value.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic SortException()
            {
                return new BasePrototypeConnector.TagProccesor(-recordProccesor.processProccesor);
            }

            /// <summary>
            /// Every binary operation shares one prologue. An operand reporting EnableException is
            /// replaced by what SearchException returns, and it must then report CreateAdapter,
            /// which the cast below treats as being a TagProccesor; anything else throws
            /// CollectionContainerConfig. This one adds the processProccesor values without an
            /// overflow check.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic VisitException(BasePrototypeConnector.RulesValueDic res)
            {
                if (res.EnableException())
                {
                    res = res.SearchException();
                }
                if (!res.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor + ((BasePrototypeConnector.TagProccesor)res).recordProccesor.processProccesor);
            }

            /// <summary>
            /// Adds processProccesor values with an overflow check, so a sum beyond the field's
            /// range throws OverflowException instead of wrapping like VisitException.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic InterruptException(BasePrototypeConnector.RulesValueDic key)
            {
                if (key.EnableException())
                {
                    key = key.SearchException();
                }
                if (!key.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(checked(recordProccesor.processProccesor + ((BasePrototypeConnector.TagProccesor)key).recordProccesor.processProccesor));
            }

            /// <summary>
            /// Performs the checked addition on _MockProccesor instead, so the overflow limit is
            /// that field's range rather than processProccesor's.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic GetException(BasePrototypeConnector.RulesValueDic item)
            {
                if (item.EnableException())
                {
                    item = item.SearchException();
                }
                if (!item.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(checked(recordProccesor._MockProccesor + ((BasePrototypeConnector.TagProccesor)item).recordProccesor._MockProccesor));
            }

            /// <summary>
            /// Subtracts processProccesor values without an overflow check; for example, 5 minus 7
            /// gives -2.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic CloneException(BasePrototypeConnector.RulesValueDic init)
            {
                if (init.EnableException())
                {
                    init = init.SearchException();
                }
                if (!init.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor - ((BasePrototypeConnector.TagProccesor)init).recordProccesor.processProccesor);
            }

            /// <summary>
            /// Subtracts processProccesor values with an overflow check, so a result outside the
            /// field's range throws OverflowException.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic CalculateException(BasePrototypeConnector.RulesValueDic key)
            {
                if (key.EnableException())
                {
                    key = key.SearchException();
                }
                if (!key.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(checked(recordProccesor.processProccesor - ((BasePrototypeConnector.TagProccesor)key).recordProccesor.processProccesor));
            }

            /// <summary>
            /// Performs the checked subtraction on _MockProccesor, so a result below that field's
            /// minimum throws OverflowException.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic AwakeException(BasePrototypeConnector.RulesValueDic init)
            {
                if (init.EnableException())
                {
                    init = init.SearchException();
                }
                if (!init.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(checked(recordProccesor._MockProccesor - ((BasePrototypeConnector.TagProccesor)init).recordProccesor._MockProccesor));
            }

            /// <summary>
            /// Multiplies processProccesor values without an overflow check; a product that does
            /// not fit wraps.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic AssetException(BasePrototypeConnector.RulesValueDic res)
            {
                if (res.EnableException())
                {
                    res = res.SearchException();
                }
                if (!res.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor * ((BasePrototypeConnector.TagProccesor)res).recordProccesor.processProccesor);
            }

            /// <summary>
            /// Multiplies processProccesor values with an overflow check, so a product that does
            /// not fit throws OverflowException.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic ExcludeException(BasePrototypeConnector.RulesValueDic value)
            {
                if (value.EnableException())
                {
                    value = value.SearchException();
                }
                if (!value.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(checked(recordProccesor.processProccesor * ((BasePrototypeConnector.TagProccesor)value).recordProccesor.processProccesor));
            }

            /// <summary>
            /// Performs the checked multiplication on _MockProccesor.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic CreateException(BasePrototypeConnector.RulesValueDic last)
            {
                if (last.EnableException())
                {
                    last = last.SearchException();
                }
                if (!last.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(checked(recordProccesor._MockProccesor * ((BasePrototypeConnector.TagProccesor)last).recordProccesor._MockProccesor));
            }

            /// <summary>
            /// Integer division of processProccesor truncates toward zero: -7 / 2 gives -3. A zero
            /// divisor throws DivideByZeroException.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic OrderException(BasePrototypeConnector.RulesValueDic ident)
            {
                if (ident.EnableException())
                {
                    ident = ident.SearchException();
                }
                if (!ident.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor / ((BasePrototypeConnector.TagProccesor)ident).recordProccesor.processProccesor);
            }

            /// <summary>
            /// Divides using the _MockProccesor reading of both operands; a zero divisor throws
            /// DivideByZeroException here as well.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic StopException(BasePrototypeConnector.RulesValueDic init)
            {
                if (init.EnableException())
                {
                    init = init.SearchException();
                }
                if (!init.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor._MockProccesor / ((BasePrototypeConnector.TagProccesor)init).recordProccesor._MockProccesor);
            }

            /// <summary>
            /// The remainder takes the sign of the dividend: -7 % 2 gives -1 and 7 % -2 gives 1. A
            /// zero divisor throws DivideByZeroException.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic PublishException(BasePrototypeConnector.RulesValueDic reference)
            {
                if (reference.EnableException())
                {
                    reference = reference.SearchException();
                }
                if (!reference.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor % ((BasePrototypeConnector.TagProccesor)reference).recordProccesor.processProccesor);
            }

            /// <summary>
            /// Takes the remainder using the _MockProccesor reading of both operands.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic CollectException(BasePrototypeConnector.RulesValueDic last)
            {
                if (last.EnableException())
                {
                    last = last.SearchException();
                }
                if (!last.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor._MockProccesor % ((BasePrototypeConnector.TagProccesor)last).recordProccesor._MockProccesor);
            }

            /// <summary>
            /// Bitwise AND of the processProccesor values; for example, 12 &amp; 10 gives 8.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic FlushException(BasePrototypeConnector.RulesValueDic last)
            {
                if (last.EnableException())
                {
                    last = last.SearchException();
                }
                if (!last.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor & ((BasePrototypeConnector.TagProccesor)last).recordProccesor.processProccesor);
            }

            /// <summary>
            /// Bitwise OR of the processProccesor values; for example, 12 | 10 gives 14.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic ConcatException(BasePrototypeConnector.RulesValueDic asset)
            {
                if (asset.EnableException())
                {
                    asset = asset.SearchException();
                }
                if (!asset.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor | ((BasePrototypeConnector.TagProccesor)asset).recordProccesor.processProccesor);
            }

            /// <summary>
            /// Bitwise complement of processProccesor. It takes no operand, so it skips the
            /// prologue; ~0 gives -1.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic ManageException()
            {
                return new BasePrototypeConnector.TagProccesor(~recordProccesor.processProccesor);
            }

            /// <summary>
            /// Bitwise XOR of the processProccesor values; for example, 12 ^ 10 gives 6.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic CallException(BasePrototypeConnector.RulesValueDic def)
            {
                if (def.EnableException())
                {
                    def = def.SearchException();
                }
                if (!def.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor ^ ((BasePrototypeConnector.TagProccesor)def).recordProccesor.processProccesor);
            }

            /// <summary>
            /// Shifts processProccesor left. The count comes from the operand's _ParameterProccesor
            /// when it is a TagProccesor; otherwise, when SetupException holds, from its
            /// ValidateFilter result; any other operand throws. C# masks the count to the shifted
            /// type's width, so on a 64-bit value a count of 65 shifts by 1.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic LoginException(BasePrototypeConnector.RulesValueDic asset)
            {
                if (asset.EnableException())
                {
                    asset = asset.SearchException();
                }
                if (asset.CreateAdapter())
                {
                    return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor << ((BasePrototypeConnector.TagProccesor)asset).recordProccesor._ParameterProccesor);
                }
                if (!asset.SetupException())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                // This path casts the operand to ParserPrototypeConnector, relying on
                // SetupException to mean that cast holds. The count is the
                // templateProccesor._EventProccesor of the MappingProccesor returned by that
                // operand's own ValidateFilter.
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor << ((BasePrototypeConnector.ParserPrototypeConnector)asset).ValidateFilter().templateProccesor._EventProccesor);
            }

            /// <summary>
            /// Shifts processProccesor right using the same count rules. On a negative value the
            /// sign bit is copied in, so -8 &gt;&gt; 1 gives -4.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic ResolveException(BasePrototypeConnector.RulesValueDic info)
            {
                if (info.EnableException())
                {
                    info = info.SearchException();
                }
                if (info.CreateAdapter())
                {
                    return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor >> ((BasePrototypeConnector.TagProccesor)info).recordProccesor._ParameterProccesor);
                }
                if (!info.SetupException())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor.processProccesor >> ((BasePrototypeConnector.ParserPrototypeConnector)info).ValidateFilter().templateProccesor._EventProccesor);
            }

            /// <summary>
            /// Shifts _MockProccesor right using the same count rules; choosing this over
            /// ResolveException picks which field is shifted and how its top bits fill.
            /// </summary>
            public override BasePrototypeConnector.RulesValueDic LogoutException(BasePrototypeConnector.RulesValueDic config)
            {
                if (config.EnableException())
                {
                    config = config.SearchException();
                }
                if (config.CreateAdapter())
                {
                    return new BasePrototypeConnector.TagProccesor(recordProccesor._MockProccesor >> ((BasePrototypeConnector.TagProccesor)config).recordProccesor._ParameterProccesor);
                }
                if (!config.SetupException())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return new BasePrototypeConnector.TagProccesor(recordProccesor._MockProccesor >> ((BasePrototypeConnector.ParserPrototypeConnector)config).ValidateFilter().templateProccesor._EventProccesor);
            }

            /// <summary>
            /// LocationMap marks the processProccesor reading, as built by StartFilter and
            /// CompareException; any other tag prints _MockProccesor.
            /// </summary>
            public override string ToString()
            {
                if (_PredicateProccesor == BasePrototypeConnector.ContextProccesor.LocationMap)
                {
                    return recordProccesor.processProccesor.ToString();
                }
                return recordProccesor._MockProccesor.ToString();
            }

            /// <summary>
            /// A plain value unwraps to itself. TestException and InitException call this
            /// unconditionally, so a TagProccesor operand reaches their comparison unchanged.
            /// </summary>
            internal override BasePrototypeConnector.RulesValueDic SearchException()
            {
                return this;
            }

            internal override bool UpdateException()
            {
                return true;
            }

            /// <summary>
            /// Equality test. An operand reporting AwakeAdapter or EnableException receives the
            /// call with the operands swapped, so its own rules apply. Otherwise the operand is
            /// unwrapped and counts as equal only when it is a TagProccesor with the same
            /// processProccesor; another kind gives false rather than throwing.
            /// </summary>
            internal override bool TestException(BasePrototypeConnector.RulesValueDic last)
            {
                if (last.AwakeAdapter())
                {
                    return ((BasePrototypeConnector.PrinterValueDic)last).TestException(this);
                }
                if (last.EnableException())
                {
                    return ((BasePrototypeConnector.InterpreterExceptionWrapper)last).TestException(this);
                }
                BasePrototypeConnector.RulesValueDic rulesValueDic = last.SearchException();
                return rulesValueDic.CreateAdapter() && recordProccesor.processProccesor == ((BasePrototypeConnector.TagProccesor)rulesValueDic).recordProccesor.processProccesor;
            }

            /// <summary>
            /// Returns reference as a ParserPrototypeConnector. When it is not one but reports
            /// EnableException, its unwrapped form is tried instead. The result is null when
            /// neither gives one, so a caller must check before use.
            /// </summary>
            private static BasePrototypeConnector.ParserPrototypeConnector ListMap(BasePrototypeConnector.RulesValueDic reference)
            {
                BasePrototypeConnector.ParserPrototypeConnector parserPrototypeConnector = reference as BasePrototypeConnector.ParserPrototypeConnector;
                if (parserPrototypeConnector == null && reference.EnableException())
                {
                    parserPrototypeConnector = (reference.SearchException() as BasePrototypeConnector.ParserPrototypeConnector);
                }
                return parserPrototypeConnector;
            }

            /// <summary>
            /// Inequality test. Apart from the cases handed to the other operand, it is true only
            /// when both operands are TagProccesor with different bits. An operand that resolves to
            /// another kind yields false, not true.
            /// </summary>
            internal override bool InitException(BasePrototypeConnector.RulesValueDic key)
            {
                if (key.AwakeAdapter())
                {
                    return ((BasePrototypeConnector.PrinterValueDic)key).InitException(this);
                }
                if (key.EnableException())
                {
                    return ((BasePrototypeConnector.InterpreterExceptionWrapper)key).InitException(this);
                }
                BasePrototypeConnector.RulesValueDic rulesValueDic = key.SearchException();
                // This compares _MockProccesor, while the equality test in TestException compares
                // processProccesor.
                return rulesValueDic.CreateAdapter() && recordProccesor._MockProccesor != ((BasePrototypeConnector.TagProccesor)rulesValueDic).recordProccesor._MockProccesor;
            }

            /// <summary>
            /// The ordering tests come in pairs, one per field, and use the arithmetic prologue.
            /// Unlike the equality tests, a non-TagProccesor operand throws
            /// CollectionContainerConfig instead of giving false. This one is &gt;= on
            /// processProccesor.
            /// </summary>
            public override bool CalcException(BasePrototypeConnector.RulesValueDic task)
            {
                if (task.EnableException())
                {
                    task = task.SearchException();
                }
                if (!task.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return recordProccesor.processProccesor >= ((BasePrototypeConnector.TagProccesor)task).recordProccesor.processProccesor;
            }

            /// <summary>
            /// Applies &gt;= to the _MockProccesor reading of both operands.
            /// </summary>
            public override bool RestartException(BasePrototypeConnector.RulesValueDic asset)
            {
                if (asset.EnableException())
                {
                    asset = asset.SearchException();
                }
                if (!asset.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return recordProccesor._MockProccesor >= ((BasePrototypeConnector.TagProccesor)asset).recordProccesor._MockProccesor;
            }

            /// <summary>
            /// Applies &gt; to processProccesor; for example, -1 &gt; 0 is false.
            /// </summary>
            public override bool AddException(BasePrototypeConnector.RulesValueDic other)
            {
                if (other.EnableException())
                {
                    other = other.SearchException();
                }
                if (!other.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return recordProccesor.processProccesor > ((BasePrototypeConnector.TagProccesor)other).recordProccesor.processProccesor;
            }

            /// <summary>
            /// Applies &gt; to the _MockProccesor reading.
            /// </summary>
            public override bool PrintException(BasePrototypeConnector.RulesValueDic config)
            {
                if (config.EnableException())
                {
                    config = config.SearchException();
                }
                if (!config.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return recordProccesor._MockProccesor > ((BasePrototypeConnector.TagProccesor)config).recordProccesor._MockProccesor;
            }

            /// <summary>
            /// Applies &lt;= to processProccesor.
            /// </summary>
            public override bool PopException(BasePrototypeConnector.RulesValueDic instance)
            {
                if (instance.EnableException())
                {
                    instance = instance.SearchException();
                }
                if (!instance.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return recordProccesor.processProccesor <= ((BasePrototypeConnector.TagProccesor)instance).recordProccesor.processProccesor;
            }

            /// <summary>
            /// Applies &lt;= to the _MockProccesor reading.
            /// </summary>
            public override bool NewException(BasePrototypeConnector.RulesValueDic reference)
            {
                if (reference.EnableException())
                {
                    reference = reference.SearchException();
                }
                if (!reference.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return recordProccesor._MockProccesor <= ((BasePrototypeConnector.TagProccesor)reference).recordProccesor._MockProccesor;
            }

            /// <summary>
            /// Applies &lt; to processProccesor.
            /// </summary>
            public override bool MoveException(BasePrototypeConnector.RulesValueDic value)
            {
                if (value.EnableException())
                {
                    value = value.SearchException();
                }
                if (!value.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return recordProccesor.processProccesor < ((BasePrototypeConnector.TagProccesor)value).recordProccesor.processProccesor;
            }

            /// <summary>
            /// Applies &lt; to the _MockProccesor reading.
            /// </summary>
            public override bool DestroyException(BasePrototypeConnector.RulesValueDic i)
            {
                if (i.EnableException())
                {
                    i = i.SearchException();
                }
                if (!i.CreateAdapter())
                {
                    throw new BasePrototypeConnector.CollectionContainerConfig();
                }
                return recordProccesor._MockProccesor < ((BasePrototypeConnector.TagProccesor)i).recordProccesor._MockProccesor;
            }
        }

        private partial class TokenizerProccesor : BasePrototypeConnector.ParserPrototypeConnector
        {
            /// <summary>
            /// Holds the address itself: a TagProccesor on 8-byte processes and a MappingProccesor
            /// otherwise. InitFilter casts it back by the same IntPtr.Size test, so the two must
            /// stay in step.
            /// </summary>
            public BasePrototypeConnector.ParserPrototypeConnector importerProccesor;

            /// <summary>
            /// The kind tag: PrototypeMap from most constructors, MultiMap from the ulong one, or
            /// whatever the two-argument constructor is given.
            /// </summary>
            public BasePrototypeConnector.ContextProccesor candidateProccesor;

            /// <summary>
            /// Given another TokenizerProccesor (ExcludeAdapter is relied on to make the casts
            /// hold), it copies both fields, so this instance refers to the same address and
            /// nothing is written to memory. Any other value is stored through InitFilter.
            /// </summary>
            internal void ValidateMap(BasePrototypeConnector.RulesValueDic config)
            {
                if (config.ExcludeAdapter())
                {
                    importerProccesor = ((BasePrototypeConnector.TokenizerProccesor)config).importerProccesor;
                    candidateProccesor = ((BasePrototypeConnector.TokenizerProccesor)config).candidateProccesor;
                    return;
                }
                InitFilter(config);
            }

            /// <summary>
            /// Writes a value to the memory at the address in importerProccesor, reading that
            /// address from a TagProccesor or a MappingProccesor according to IntPtr.Size.
            /// </summary>
            internal override unsafe void InitFilter(BasePrototypeConnector.RulesValueDic setup)
            {
                if (setup.ExcludeAdapter())
                {
                    // When the source is itself a TokenizerProccesor, what gets stored is the
                    // source's address, not the memory behind it: 8 bytes on 8-byte processes, 4
                    // bytes otherwise.
                    if (IntPtr.Size == 8)
                    {
                        IntPtr intPtr = new IntPtr(((BasePrototypeConnector.TagProccesor)importerProccesor).recordProccesor.processProccesor);
                        IntPtr intPtr2 = new IntPtr(((BasePrototypeConnector.TagProccesor)((BasePrototypeConnector.TokenizerProccesor)setup).importerProccesor).recordProccesor.processProccesor);
                        *(long*)((void*)intPtr) = intPtr2.ToInt64();
                        return;
                    }
                    IntPtr intPtr3 = new IntPtr(((BasePrototypeConnector.MappingProccesor)importerProccesor).templateProccesor._EventProccesor);
                    IntPtr intPtr4 = new IntPtr(((BasePrototypeConnector.MappingProccesor)((BasePrototypeConnector.TokenizerProccesor)setup).importerProccesor).templateProccesor._EventProccesor);
                    *(int*)((void*)intPtr3) = intPtr4.ToInt32();
                    return;
                }
                else
                {
                    // Other sources are turned into a boxed object by NewFilter. A null result
                    // stores nothing and returns quietly.
                    object obj = setup.NewFilter(null);
                    if (obj == null)
                    {
                        return;
                    }
                    IntPtr intPtr5;
                    if (IntPtr.Size == 8)
                    {
                        intPtr5 = new IntPtr(((BasePrototypeConnector.TagProccesor)importerProccesor).recordProccesor.processProccesor);
                    }
                    else
                    {
                        intPtr5 = new IntPtr(((BasePrototypeConnector.MappingProccesor)importerProccesor).templateProccesor._EventProccesor);
                    }
                    // The boxed runtime type decides how many bytes are written: a byte writes 1,
                    // a short 2 and a double 8. A string is skipped without writing.
                    Type type = obj.GetType();
                    if (type == typeof(string))
                    {
                        return;
                    }
                    if (type == typeof(byte))
                    {
                        *(byte*)((void*)intPtr5) = (byte)obj;
                        return;
                    }
                    if (type == typeof(sbyte))
                    {
                        *(sbyte*)((void*)intPtr5) = (sbyte)obj;
                        return;
                    }
                    if (type == typeof(short))
                    {
                        *(short*)((void*)intPtr5) = (short)obj;
                        return;
                    }
                    if (type == typeof(ushort))
                    {
                        *(ushort*)((void*)intPtr5) = (ushort)obj;
                        return;
                    }
                    if (type == typeof(int))
                    {
                        *(int*)((void*)intPtr5) = (int)obj;
                        return;
                    }
                    // A uint is written through int and a ulong through long; in an unchecked
                    // context the bits are unchanged, so uint 4294967295 is stored as the int bit
                    // pattern -1.
                    if (type == typeof(uint))
                    {
                        *(int*)((void*)intPtr5) = (int)((uint)obj);
                        return;
                    }
                    if (type == typeof(long))
                    {
                        *(long*)((void*)intPtr5) = (long)obj;
                        return;
                    }
                    if (type == typeof(ulong))
                    {
                        *(long*)((void*)intPtr5) = (long)((ulong)obj);
                        return;
                    }
                    if (type == typeof(float))
                    {
                        *(float*)((void*)intPtr5) = (float)obj;
                        return;
                    }
                    if (type == typeof(double))
                    {
                        *(double*)((void*)intPtr5) = (double)obj;
                        return;
                    }
                    if (type == typeof(bool))
                    {
                        *(bool*)((void*)intPtr5) = (bool)obj;
                        return;
                    }
                    // IntPtr and UIntPtr fill a pointer-sized slot: 8 bytes on 8-byte processes
                    // and 4 bytes otherwise.
                    if (type == typeof(IntPtr))
                    {
                        *(IntPtr*)((void*)intPtr5) = (IntPtr)obj;
                        return;
                    }
                    if (type == typeof(UIntPtr))
                    {
                        *(IntPtr*)((void*)intPtr5) = (IntPtr)((void*)((UIntPtr)obj));
                        return;
                    }
                    // char is the last accepted type and writes 2 bytes. Any other type, for
                    // example decimal, throws CollectionContainerConfig before anything is
                    // written.
                    if (!(type == typeof(char)))
                    {
                        throw new BasePrototypeConnector.CollectionContainerConfig();
                    }
                    *(char*)((void*)intPtr5) = (char)obj;
                    return;
                }
            }

            /// <summary>
            /// Behaves the same as InitFilter. Unlike ValidateMap, given another TokenizerProccesor
            /// it does not rebind but stores that instance's address.
            /// </summary>
            internal override void CalcFilter(BasePrototypeConnector.RulesValueDic key)
            {
                InitFilter(key);
            }

            /// <summary>
            /// Every constructor picks the address holder by IntPtr.Size, and all except the ulong
            /// one set m_DatabaseSingleton to MoveDirection.Main. This one keeps the pointer's full
            /// value on either size.
            /// </summary>
            public TokenizerProccesor(IntPtr instance)
            {
                m_DatabaseSingleton = BasePrototypeConnector.MoveDirection.Main;
                if (IntPtr.Size == 8)
                {
                    importerProccesor = new BasePrototypeConnector.TagProccesor(instance.ToInt64());
                    candidateProccesor = BasePrototypeConnector.ContextProccesor.PrototypeMap;
                    return;
                }
                importerProccesor = new BasePrototypeConnector.MappingProccesor(instance.ToInt32());
                candidateProccesor = BasePrototypeConnector.ContextProccesor.PrototypeMap;
            }

            /// <summary>
            /// Reads the unsigned pointer through ToUInt64 or ToUInt32 to match the holder width;
            /// the tag is PrototypeMap.
            /// </summary>
            public TokenizerProccesor(UIntPtr i)
            {
                m_DatabaseSingleton = BasePrototypeConnector.MoveDirection.Main;
                if (IntPtr.Size == 8)
                {
                    importerProccesor = new BasePrototypeConnector.TagProccesor(i.ToUInt64());
                    candidateProccesor = BasePrototypeConnector.ContextProccesor.PrototypeMap;
                    return;
                }
                importerProccesor = new BasePrototypeConnector.MappingProccesor(i.ToUInt32());
                candidateProccesor = BasePrototypeConnector.ContextProccesor.PrototypeMap;
            }

            /// <summary>
            /// Starts at address zero with tag PrototypeMap, until ValidateMap rebinds it or
            /// importerProccesor is assigned.
            /// </summary>
            public TokenizerProccesor()
            {
                m_DatabaseSingleton = BasePrototypeConnector.MoveDirection.Main;
                if (IntPtr.Size == 8)
                {
                    importerProccesor = new BasePrototypeConnector.TagProccesor(0L);
                    candidateProccesor = BasePrototypeConnector.ContextProccesor.PrototypeMap;
                    return;
                }
                importerProccesor = new BasePrototypeConnector.MappingProccesor(0);
                candidateProccesor = BasePrototypeConnector.ContextProccesor.PrototypeMap;
            }

            /// <summary>
            /// Copies the value: the address holder is duplicated through its own RestartFilter and
            /// the tag carried over. Because the object initializer runs the parameterless
            /// constructor, m_DatabaseSingleton becomes Main even when the source was built with
            /// Ctor.
            /// </summary>
            public override BasePrototypeConnector.ParserPrototypeConnector RestartFilter()
            {
                return new BasePrototypeConnector.TokenizerProccesor
                {
                    importerProccesor = importerProccesor.RestartFilter(),
                    candidateProccesor = candidateProccesor
                };
            }

            /// <summary>
            /// On 4-byte processes the plain (int) cast keeps only the low 32 bits in an unchecked
            /// context; for example, 4294967300 becomes 4.
            /// </summary>
            public TokenizerProccesor(long index_init)
            {
                m_DatabaseSingleton = BasePrototypeConnector.MoveDirection.Main;
                if (IntPtr.Size == 8)
                {
                    importerProccesor = new BasePrototypeConnector.TagProccesor(index_init);
                    candidateProccesor = BasePrototypeConnector.ContextProccesor.PrototypeMap;
                    return;
                }
                importerProccesor = new BasePrototypeConnector.MappingProccesor((int)index_init);
                candidateProccesor = BasePrototypeConnector.ContextProccesor.PrototypeMap;
            }

            /// <summary>
            /// Behaves like the long constructor but stores a caller-chosen tag instead of
            /// PrototypeMap.
            /// </summary>
            public TokenizerProccesor(long def_ID, BasePrototypeConnector.ContextProccesor ord)
            {
                m_DatabaseSingleton = BasePrototypeConnector.MoveDirection.Main;
                if (IntPtr.Size == 8)
                {
                    importerProccesor = new BasePrototypeConnector.TagProccesor(def_ID);
                    candidateProccesor = ord;
                    return;
                }
                importerProccesor = new BasePrototypeConnector.MappingProccesor((int)def_ID);
                candidateProccesor = ord;
            }

            /// <summary>
            /// The only constructor that sets MoveDirection.Ctor and MultiMap. On 4-byte processes
            /// the (uint) cast keeps the low 32 bits in an unchecked context.
            /// </summary>
            public TokenizerProccesor(ulong i_offset)
            {
                m_DatabaseSingleton = BasePrototypeConnector.MoveDirection.Ctor;
                if (IntPtr.Size == 8)
                {
                    importerProccesor = new BasePrototypeConnector.TagProccesor(i_offset);
                    candidateProccesor = BasePrototypeConnector.ContextProccesor.MultiMap;
                    return;
                }
                importerProccesor = new BasePrototypeConnector.MappingProccesor((uint)i_offset);
                candidateProccesor = BasePrototypeConnector.ContextProccesor.MultiMap;
            }
        }
    }
}
