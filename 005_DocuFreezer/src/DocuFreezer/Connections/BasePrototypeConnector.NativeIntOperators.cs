/*
 * Implements arithmetic, bitwise, shift and comparison operations for TokenizerProccesor values,
 * each against a second RulesValueDic operand. Most binary methods share one shape: unwrap the
 * operand with SearchException when EnableException reports it wrapped, then branch on
 * AssetAdapter (read it as MappingProccesor) or ExcludeAdapter (read it as TokenizerProccesor),
 * and throw CollectionContainerConfig when neither holds. Inside each branch, IntPtr.Size picks
 * the storage to read: 8 in a 64-bit process selects StartFilter().recordProccesor, anything else
 * selects the templateProccesor fields. Most operations come in pairs that differ only in field
 * family, processProccesor/_EventProccesor versus _MockProccesor/specificationProccesor. The Map
 * methods put the argument on the left of the operator instead of this.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.IO.Compression;
using System.Runtime;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;


namespace DocuFreezer.Connections
{
    partial class BasePrototypeConnector
    {
        partial class TokenizerProccesor : ParserPrototypeConnector
        {
            /// <summary>
            /// Divides this value by the operand's _MockProccesor/specificationProccesor value and
            /// wraps the quotient in a new TokenizerProccesor; neither operand is modified. No zero
            /// check comes before the division, so a zero divisor goes straight to the field type's
            /// / operator. With built-in integers the quotient truncates toward zero: 7 / 2 gives 3
            /// and -7 / 2 gives -3.
            /// </summary>
            public override RulesValueDic StopException(RulesValueDic ident)
            {
                // A wrapped operand is first replaced by what SearchException returns, so the type
                // tests and casts below act on the underlying value and not on the wrapper.
                if (ident.EnableException())
                    ident = ident.SearchException();

                // The explicit casts below depend on AssetAdapter being true only for
                // MappingProccesor and ExcludeAdapter only for TokenizerProccesor; any other
                // runtime type would make the cast throw InvalidCastException. On the 32-bit path
                // a MappingProccesor is read through templateProccesor directly, while a
                // TokenizerProccesor goes through ValidateFilter() first.
                if (ident.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor._MockProccesor
                                / ((MappingProccesor)ident).StartFilter().recordProccesor._MockProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor.specificationProccesor
                                / ((MappingProccesor)ident).templateProccesor.specificationProccesor));
                else
                if (ident.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor._MockProccesor
                                / ((TokenizerProccesor)ident).StartFilter().recordProccesor._MockProccesor);
                    else
                        return new TokenizerProccesor(
                          (ulong)(ValidateFilter().templateProccesor.specificationProccesor
                                 / ((TokenizerProccesor)ident).ValidateFilter().templateProccesor.specificationProccesor));
                // Reached only when the unwrapped operand is neither kind the branches accept, so
                // an unsupported operand type ends the operation with this exception and not with
                // a result.
                throw new CollectionContainerConfig();
            }



            /// <summary>
            /// Same division as StopException with the operands swapped: the argument is the
            /// dividend and this is the divisor. If this holds 2 and config holds 10, ComputeMap
            /// gives 5, whereas StopException would compute 2 / 10 and, for integers, give 0.
            /// </summary>
            public RulesValueDic ComputeMap(RulesValueDic config)
            {
                if (config.EnableException())
                    config = config.SearchException();

                // Apart from operand order, the branches match StopException, including the long
                // cast in the MappingProccesor branch and the ulong cast in the TokenizerProccesor
                // branch on the 32-bit path.
                if (config.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          ((MappingProccesor)config).StartFilter().recordProccesor._MockProccesor
                                / StartFilter().recordProccesor._MockProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(((MappingProccesor)config).templateProccesor.specificationProccesor
                                / ValidateFilter().templateProccesor.specificationProccesor));
                else
                if (config.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          ((TokenizerProccesor)config).StartFilter().recordProccesor._MockProccesor
                                / StartFilter().recordProccesor._MockProccesor);
                    else
                        return new TokenizerProccesor(
                          (ulong)(((TokenizerProccesor)config).ValidateFilter().templateProccesor.specificationProccesor
                                 / ValidateFilter().templateProccesor.specificationProccesor));
                // Thrown for the same unsupported operand kinds as in StopException.
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Remainder of this value divided by the operand, using the
            /// processProccesor/_EventProccesor family, which is the family the bitwise methods
            /// also read. For built-in signed integers the remainder takes the sign of the
            /// dividend: -7 % 3 is -1 and 7 % -3 is 1. A zero divisor is passed to the % operator
            /// unchecked.
            /// </summary>
            public override RulesValueDic PublishException(RulesValueDic param)
            {
                if (param.EnableException())
                    param = param.SearchException();

                // On the 32-bit path both TokenizerProccesor and MappingProccesor results are cast
                // to long before construction, so this pair has no ulong branch, unlike
                // CollectException.
                if (param.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                % ((MappingProccesor)param).StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                % ((MappingProccesor)param).templateProccesor._EventProccesor));
                else
                if (param.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                % ((TokenizerProccesor)param).StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                % ((TokenizerProccesor)param).ValidateFilter().templateProccesor._EventProccesor));
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Reversed remainder: the argument's processProccesor/_EventProccesor value is divided
            /// by this one. With this holding 3 and init holding 7, the result is 7 % 3 = 1, while
            /// PublishException would give 3 % 7 = 3.
            /// </summary>
            public RulesValueDic PatchMap(RulesValueDic init)
            {
                if (init.EnableException())
                    init = init.SearchException();

                if (init.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          ((MappingProccesor)init).StartFilter().recordProccesor.processProccesor
                                % StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(((MappingProccesor)init).templateProccesor._EventProccesor
                                % ValidateFilter().templateProccesor._EventProccesor));
                else
                if (init.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          ((TokenizerProccesor)init).StartFilter().recordProccesor.processProccesor
                                % StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(((TokenizerProccesor)init).ValidateFilter().templateProccesor._EventProccesor
                                % ValidateFilter().templateProccesor._EventProccesor));
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Remainder over the _MockProccesor/specificationProccesor family, the same fields
            /// StopException divides. The 32-bit TokenizerProccesor branch casts its result to
            /// ulong, the MappingProccesor branch to long, so the constructor overload that runs
            /// depends on the operand kind.
            /// </summary>
            public override RulesValueDic CollectException(RulesValueDic info)
            {
                if (info.EnableException())
                    info = info.SearchException();

                if (info.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor._MockProccesor
                                % ((MappingProccesor)info).StartFilter().recordProccesor._MockProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor.specificationProccesor
                                % ((MappingProccesor)info).templateProccesor.specificationProccesor));
                else
                if (info.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor._MockProccesor
                                % ((TokenizerProccesor)info).StartFilter().recordProccesor._MockProccesor);
                    else
                        return new TokenizerProccesor(
                          (ulong)(ValidateFilter().templateProccesor.specificationProccesor
                                 % ((TokenizerProccesor)info).ValidateFilter().templateProccesor.specificationProccesor));
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Reversed counterpart of CollectException: the argument supplies the dividend and
            /// this supplies the divisor, with the same long/ulong split on the 32-bit path.
            /// </summary>
            public RulesValueDic SelectMap(RulesValueDic param)
            {
                if (param.EnableException())
                    param = param.SearchException();

                if (param.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          ((MappingProccesor)param).StartFilter().recordProccesor._MockProccesor
                                % StartFilter().recordProccesor._MockProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(((MappingProccesor)param).templateProccesor.specificationProccesor
                                % ValidateFilter().templateProccesor.specificationProccesor));
                else
                if (param.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          ((TokenizerProccesor)param).StartFilter().recordProccesor._MockProccesor
                                % StartFilter().recordProccesor._MockProccesor);
                    else
                        return new TokenizerProccesor(
                          (ulong)(((TokenizerProccesor)param).ValidateFilter().templateProccesor.specificationProccesor
                                 % ValidateFilter().templateProccesor.specificationProccesor));
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Bitwise AND of the processProccesor/_EventProccesor values. For example, 12 (1100)
            /// &amp; 10 (1010) gives 8 (1000). AND is symmetric, so this method has no reversed Map
            /// variant.
            /// </summary>
            public override RulesValueDic FlushException(RulesValueDic info)
            {
                if (info.EnableException())
                    info = info.SearchException();

                if (info.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                & ((MappingProccesor)info).StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                & ((MappingProccesor)info).templateProccesor._EventProccesor));
                else
                if (info.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                & ((TokenizerProccesor)info).StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                & ((TokenizerProccesor)info).ValidateFilter().templateProccesor._EventProccesor));
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Bitwise OR over the same field family as FlushException; 12 | 10 gives 14 (1110).
            /// The dispatch and the exception for unsupported kinds are the same as in the
            /// arithmetic methods.
            /// </summary>
            public override RulesValueDic ConcatException(RulesValueDic v)
            {
                if (v.EnableException())
                    v = v.SearchException();

                if (v.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                | ((MappingProccesor)v).StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                | ((MappingProccesor)v).templateProccesor._EventProccesor));
                else
                if (v.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                | ((TokenizerProccesor)v).StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                | ((TokenizerProccesor)v).ValidateFilter().templateProccesor._EventProccesor));
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Unary bitwise complement of this value alone. It takes no operand, so there is no
            /// unwrapping and no type dispatch, and it never throws CollectionContainerConfig. For
            /// a signed two's-complement field ~x equals -x - 1, so ~5 is -6 and ~0 is -1.
            /// </summary>
            public override RulesValueDic ManageException()
            {
                if (IntPtr.Size == 8)
                    return new TokenizerProccesor(
                      ~StartFilter().recordProccesor.processProccesor);
                else
                    return new TokenizerProccesor(
                      (long)~ValidateFilter().templateProccesor._EventProccesor);
            }

            /// <summary>
            /// Bitwise XOR over the processProccesor/_EventProccesor family; 12 ^ 10 gives 6
            /// (0110), and XOR of a value with itself gives 0.
            /// </summary>
            public override RulesValueDic CallException(RulesValueDic i)
            {
                if (i.EnableException())
                    i = i.SearchException();

                if (i.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                ^ ((MappingProccesor)i).StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                ^ ((MappingProccesor)i).templateProccesor._EventProccesor));
                else
                if (i.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                ^ ((TokenizerProccesor)i).StartFilter().recordProccesor.processProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                ^ ((TokenizerProccesor)i).ValidateFilter().templateProccesor._EventProccesor));

                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Left shift of this value's processProccesor/_EventProccesor. The shift count comes
            /// from a different field per operand kind: a MappingProccesor always supplies
            /// templateProccesor._EventProccesor, even in a 64-bit process, while a
            /// TokenizerProccesor supplies recordProccesor._ParameterProccesor on 64-bit and
            /// _EventProccesor otherwise. For built-in integer shifts C# uses only the low 5 bits
            /// of the count for 32-bit values and the low 6 for 64-bit values, so shifting a 64-bit
            /// value by 65 acts like shifting by 1.
            /// </summary>
            public override RulesValueDic LoginException(RulesValueDic shift)
            {
                if (shift.EnableException())
                    shift = shift.SearchException();

                if (shift.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                << ((MappingProccesor)shift).templateProccesor._EventProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                << ((MappingProccesor)shift).templateProccesor._EventProccesor));
                else
                if (shift.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                << ((TokenizerProccesor)shift).StartFilter().recordProccesor._ParameterProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                << ((TokenizerProccesor)shift).ValidateFilter().templateProccesor._EventProccesor));
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Right shift with the same choice of count fields as LoginException. For built-in
            /// signed integers the shift is arithmetic and keeps the sign, so -8 &gt;&gt; 1 gives
            /// -4; for unsigned types the vacated bits fill with zeros.
            /// </summary>
            public override RulesValueDic ResolveException(RulesValueDic info)
            {
                if (info.EnableException())
                    info = info.SearchException();

                if (info.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                >> ((MappingProccesor)info).templateProccesor._EventProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                >> ((MappingProccesor)info).templateProccesor._EventProccesor));
                else
                if (info.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor.processProccesor
                                >> ((TokenizerProccesor)info).StartFilter().recordProccesor._ParameterProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor._EventProccesor
                                >> ((TokenizerProccesor)info).ValidateFilter().templateProccesor._EventProccesor));
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Right shift of the _MockProccesor/specificationProccesor family, with the count
            /// drawn from the same fields as in ResolveException. If that family has an unsigned
            /// type, the result is a logical shift where ResolveException's may be arithmetic.
            /// </summary>
            public override RulesValueDic LogoutException(RulesValueDic res)
            {
                if (res.EnableException())
                    res = res.SearchException();

                if (res.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor._MockProccesor
                                >> ((MappingProccesor)res).templateProccesor._EventProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor.specificationProccesor
                                >> ((MappingProccesor)res).templateProccesor._EventProccesor));
                else
                if (res.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return new TokenizerProccesor(
                          StartFilter().recordProccesor._MockProccesor
                                >> ((TokenizerProccesor)res).StartFilter().recordProccesor._ParameterProccesor);
                    else
                        return new TokenizerProccesor(
                          (long)(ValidateFilter().templateProccesor.specificationProccesor
                                >> ((TokenizerProccesor)res).ValidateFilter().templateProccesor._EventProccesor));
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Shifts the given MappingProccesor's specificationProccesor right by this value's
            /// _EventProccesor, so the argument is the shifted value and this is the count. It
            /// takes MappingProccesor directly, so there is no unwrapping, no dispatch and no
            /// pointer-size check; ValidateFilter() is used on any platform.
            /// </summary>
            public RulesValueDic WriteMap(MappingProccesor reference)
            {
                return new TokenizerProccesor(
                  (long)(reference.templateProccesor.specificationProccesor
                        >> ValidateFilter().templateProccesor._EventProccesor));
            }

            /// <summary>
            /// Shifts the argument's _EventProccesor right by this value's
            /// recordProccesor._ParameterProccesor, read through StartFilter() on any pointer size.
            /// Like WriteMap, it assumes the caller already has a MappingProccesor.
            /// </summary>
            public RulesValueDic IncludeMap(MappingProccesor item)
            {
                return new TokenizerProccesor(
                  (long)(item.templateProccesor._EventProccesor
                        >> StartFilter().recordProccesor._ParameterProccesor));
            }

            /// <summary>
            /// Left-shift counterpart of IncludeMap: the argument's _EventProccesor is shifted left
            /// by this value's _ParameterProccesor. For example, 3 shifted by 4 gives 48.
            /// </summary>
            public RulesValueDic ConnectMap(MappingProccesor setup)
            {
                return new TokenizerProccesor(
                  (long)(setup.templateProccesor._EventProccesor
                        << StartFilter().recordProccesor._ParameterProccesor));
            }

            /// <summary>
            /// The text form comes from importerProccesor alone, not from the numeric fields the
            /// operators read.
            /// </summary>
            public override string ToString()
            {
                return importerProccesor.ToString();
            }




            /// <summary>
            /// Returns the instance itself, so unwrapping an operand that is already a
            /// TokenizerProccesor changes nothing and the dispatch in the operator methods reaches
            /// it unchanged.
            /// </summary>
            internal override RulesValueDic SearchException()
            {
                return this;
            }

            /// <summary>
            /// Always true, so TestException and InitException treat a resolved TokenizerProccesor
            /// as a value they may go on to compare.
            /// </summary>
            internal override bool UpdateException()
            {
                return true;
            }

            /// <summary>
            /// Equality test over the processProccesor/_EventProccesor family. An operand for which
            /// AwakeAdapter is true is never equal, and anything that is neither a MappingProccesor
            /// nor a TokenizerProccesor, or whose resolved form reports false from UpdateException,
            /// also gives false instead of throwing like the ordering methods.
            /// </summary>
            internal override bool TestException(RulesValueDic res)
            {
                // Checked before any unwrapping, so an AwakeAdapter operand gives false without
                // its resolved form being looked at.
                if (res.AwakeAdapter())
                    return false;

                // A wrapped operand is not unwrapped here; the comparison is handed to the
                // wrapper's own TestException with this as the argument, so the wrapper decides
                // equality.
                if (res.EnableException())
                    return ((InterpreterExceptionWrapper)res).TestException(this);

                // The wrapper case has already returned, so the casts below act on res itself,
                // while resolved is used only for the kind checks.
                var resolved = res.SearchException();

                // The TokenizerProccesor branch compares through
                // StartFilter().recordProccesor.processProccesor on any pointer size, whereas the
                // MappingProccesor branch switches to templateProccesor._EventProccesor when
                // IntPtr.Size is not 8.
                if (resolved.UpdateException())
                    if (resolved.AssetAdapter())
                        if (IntPtr.Size == 8)
                            return StartFilter().recordProccesor.processProccesor == ((MappingProccesor)res).StartFilter().recordProccesor.processProccesor;
                        else
                            return ValidateFilter().templateProccesor._EventProccesor == ((MappingProccesor)res).templateProccesor._EventProccesor;
                    else
                    if (resolved.ExcludeAdapter())
                        return StartFilter().recordProccesor.processProccesor == ((TokenizerProccesor)res).StartFilter().recordProccesor.processProccesor;
                    else
                        return false;
                else
                    return false;
            }

            /// <summary>
            /// Inequality test over the _MockProccesor/specificationProccesor family, the other
            /// family from TestException. Each branch returns the negation of ==, but every early
            /// exit (AwakeAdapter, UpdateException false, unknown kind) returns false, so for those
            /// operands TestException and InitException are both false and not opposites.
            /// </summary>
            internal override bool InitException(RulesValueDic spec)
            {
                if (spec.AwakeAdapter())
                    return false;

                // As in TestException, a wrapped operand handles the comparison itself, with this
                // passed as the argument.
                if (spec.EnableException())
                    return ((InterpreterExceptionWrapper)spec).InitException(this);
                // Once the wrapper case has returned, resolved serves only for the kind checks;
                // the casts below use spec.
                var resolved = spec.SearchException();
                // The TokenizerProccesor branch again reads StartFilter().recordProccesor on every
                // pointer size, while the MappingProccesor branch depends on IntPtr.Size.
                if (resolved.UpdateException())
                    if (resolved.AssetAdapter())
                        if (IntPtr.Size == 8)
                            return !(StartFilter().recordProccesor._MockProccesor == ((MappingProccesor)spec).StartFilter().recordProccesor._MockProccesor);
                        else
                            return !(ValidateFilter().templateProccesor.specificationProccesor == ((MappingProccesor)spec).templateProccesor.specificationProccesor);
                    else
                    if (resolved.ExcludeAdapter())
                        return !(StartFilter().recordProccesor._MockProccesor == ((TokenizerProccesor)spec).StartFilter().recordProccesor._MockProccesor);
                    else
                        return false;
                else
                    return false;
            }

            /// <summary>
            /// Greater-or-equal over the processProccesor/_EventProccesor family. Unlike the
            /// equality methods, an unsupported operand kind throws instead of returning false.
            /// </summary>
            public override bool CalcException(RulesValueDic last)
            {
                if (last.EnableException())
                    last = last.SearchException();

                if (last.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor.processProccesor >= ((MappingProccesor)last).StartFilter().recordProccesor.processProccesor;
                    else
                        return ValidateFilter().templateProccesor._EventProccesor >= ((MappingProccesor)last).templateProccesor._EventProccesor;
                else
                if (last.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor.processProccesor >= ((TokenizerProccesor)last).StartFilter().recordProccesor.processProccesor;
                    else
                        return ValidateFilter().templateProccesor._EventProccesor >= ((TokenizerProccesor)last).ValidateFilter().templateProccesor._EventProccesor;
                // Ordering an operand of an unsupported kind is treated as an error, not as a
                // false result.
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Greater-or-equal over the _MockProccesor/specificationProccesor family. It
            /// dispatches the same way as CalcException and differs only in which fields it reads.
            /// </summary>
            public override bool RestartException(RulesValueDic i)
            {
                if (i.EnableException())
                    i = i.SearchException();

                if (i.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor._MockProccesor >= ((MappingProccesor)i).StartFilter().recordProccesor._MockProccesor;
                    else
                        return ValidateFilter().templateProccesor.specificationProccesor >= ((MappingProccesor)i).templateProccesor.specificationProccesor;
                else
                if (i.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor._MockProccesor >= ((TokenizerProccesor)i).StartFilter().recordProccesor._MockProccesor;
                    else
                        return ValidateFilter().templateProccesor.specificationProccesor >= ((TokenizerProccesor)i).ValidateFilter().templateProccesor.specificationProccesor;
                // Same failure rule as the other ordering methods.
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Strict greater-than over the processProccesor/_EventProccesor family; equal values
            /// give false, where CalcException would give true.
            /// </summary>
            public override bool AddException(RulesValueDic item)
            {
                if (item.EnableException())
                    item = item.SearchException();

                if (item.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor.processProccesor > ((MappingProccesor)item).StartFilter().recordProccesor.processProccesor;
                    else
                        return ValidateFilter().templateProccesor._EventProccesor > ((MappingProccesor)item).templateProccesor._EventProccesor;
                else
                if (item.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor.processProccesor > ((TokenizerProccesor)item).StartFilter().recordProccesor.processProccesor;
                    else
                        return ValidateFilter().templateProccesor._EventProccesor > ((TokenizerProccesor)item).ValidateFilter().templateProccesor._EventProccesor;
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Strict greater-than over the _MockProccesor/specificationProccesor family, paired
            /// with AddException.
            /// </summary>
            public override bool PrintException(RulesValueDic init)
            {
                if (init.EnableException())
                    init = init.SearchException();

                if (init.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor._MockProccesor > ((MappingProccesor)init).StartFilter().recordProccesor._MockProccesor;
                    else
                        return ValidateFilter().templateProccesor.specificationProccesor > ((MappingProccesor)init).templateProccesor.specificationProccesor;
                else
                if (init.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor._MockProccesor > ((TokenizerProccesor)init).StartFilter().recordProccesor._MockProccesor;
                    else
                        return ValidateFilter().templateProccesor.specificationProccesor > ((TokenizerProccesor)init).ValidateFilter().templateProccesor.specificationProccesor;
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Less-or-equal over the processProccesor/_EventProccesor family. For the supported
            /// kinds it gives the opposite of AddException on the same operand.
            /// </summary>
            public override bool PopException(RulesValueDic i)
            {
                if (i.EnableException())
                    i = i.SearchException();

                if (i.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor.processProccesor <= ((MappingProccesor)i).StartFilter().recordProccesor.processProccesor;
                    else
                        return ValidateFilter().templateProccesor._EventProccesor <= ((MappingProccesor)i).templateProccesor._EventProccesor;
                else
                if (i.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor.processProccesor <= ((TokenizerProccesor)i).StartFilter().recordProccesor.processProccesor;
                    else
                        return ValidateFilter().templateProccesor._EventProccesor <= ((TokenizerProccesor)i).ValidateFilter().templateProccesor._EventProccesor;
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Less-or-equal over the _MockProccesor/specificationProccesor family, the opposite of
            /// PrintException for the supported kinds.
            /// </summary>
            public override bool NewException(RulesValueDic reference)
            {
                if (reference.EnableException())
                    reference = reference.SearchException();

                if (reference.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor._MockProccesor <= ((MappingProccesor)reference).StartFilter().recordProccesor._MockProccesor;
                    else
                        return ValidateFilter().templateProccesor.specificationProccesor <= ((MappingProccesor)reference).templateProccesor.specificationProccesor;
                else
                if (reference.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor._MockProccesor <= ((TokenizerProccesor)reference).StartFilter().recordProccesor._MockProccesor;
                    else
                        return ValidateFilter().templateProccesor.specificationProccesor <= ((TokenizerProccesor)reference).ValidateFilter().templateProccesor.specificationProccesor;
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Strict less-than over the processProccesor/_EventProccesor family, the opposite of
            /// CalcException for the supported kinds; with values 3 and 3 it gives false.
            /// </summary>
            public override bool MoveException(RulesValueDic ident)
            {
                if (ident.EnableException())
                    ident = ident.SearchException();

                if (ident.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor.processProccesor < ((MappingProccesor)ident).StartFilter().recordProccesor.processProccesor;
                    else
                        return ValidateFilter().templateProccesor._EventProccesor < ((MappingProccesor)ident).templateProccesor._EventProccesor;
                else
                if (ident.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor.processProccesor < ((TokenizerProccesor)ident).StartFilter().recordProccesor.processProccesor;
                    else
                        return ValidateFilter().templateProccesor._EventProccesor < ((TokenizerProccesor)ident).ValidateFilter().templateProccesor._EventProccesor;
                throw new CollectionContainerConfig();
            }

            /// <summary>
            /// Strict less-than over the _MockProccesor/specificationProccesor family. Like every
            /// ordering method here, it unwraps first and throws CollectionContainerConfig for
            /// other operand kinds.
            /// </summary>
            public override bool DestroyException(RulesValueDic init)
            {
                if (init.EnableException())
                    init = init.SearchException();

                if (init.AssetAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor._MockProccesor < ((MappingProccesor)init).StartFilter().recordProccesor._MockProccesor;
                    else
                        return ValidateFilter().templateProccesor.specificationProccesor < ((MappingProccesor)init).templateProccesor.specificationProccesor;
                else
                if (init.ExcludeAdapter())
                    if (IntPtr.Size == 8)
                        return StartFilter().recordProccesor._MockProccesor < ((TokenizerProccesor)init).StartFilter().recordProccesor._MockProccesor;
                    else
                        return ValidateFilter().templateProccesor.specificationProccesor < ((TokenizerProccesor)init).ValidateFilter().templateProccesor.specificationProccesor;
                throw new CollectionContainerConfig();
            }
        }
    }
}
