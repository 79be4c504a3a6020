/*
 * Holds a pointer-sized integer whose storage depends on the process bitness. The shown
 * constructor wraps the value in a TagProccesor when IntPtr.Size is 8 and in a MappingProccesor
 * otherwise, and members that read the stored fields check IntPtr.Size again to choose the
 * matching cast. Conversions to other numeric forms are forwarded to that inner holder. PopFilter
 * picks one of these conversions by a ContextProccesor kind, and NewFilter turns the value into an
 * IntPtr or UIntPtr. The arithmetic members first normalise the other operand through
 * EnableException and SearchException, then accept it either as a MappingProccesor or as another
 * TokenizerProccesor. They return a new TokenizerProccesor holding the negation, sum, difference,
 * product or quotient, and the variants wrapped in checked blocks throw OverflowException on
 * out-of-range results.
 */
using System;

namespace DocuFreezer.Connections
{
  internal partial class BasePrototypeConnector
  {
    private partial class TokenizerProccesor : BasePrototypeConnector.ParserPrototypeConnector
    {
      /// <summary>
      /// param_min carries the raw bits and is narrowed to the process width. ivk is kept in
      /// candidateProccesor, where NewFilter later uses it to choose between IntPtr and UIntPtr
      /// when no specific target type is requested.
      /// </summary>
      public TokenizerProccesor(ulong param_min, BasePrototypeConnector.ContextProccesor ivk)
      {
        this.m_DatabaseSingleton = BasePrototypeConnector.MoveDirection.Doubledble_mi;
        // The holder type is fixed here for the lifetime of the instance, and every later cast to
        // TagProccesor or MappingProccesor relies on the same IntPtr.Size test giving the same
        // answer.
        if (IntPtr.Size == 8)
        {
          // On the 64-bit path the full ulong is passed on unchanged, so no bits are lost.
          this.importerProccesor = (BasePrototypeConnector.ParserPrototypeConnector) new BasePrototypeConnector.TagProccesor(param_min);
          this.candidateProccesor = ivk;
        }
        else
        {
          // The cast to uint keeps only the low 32 bits. In the default unchecked context,
          // param_min 0x1_0000_0005 is stored as 5 in a 32-bit process, with no error raised.
          this.importerProccesor = (BasePrototypeConnector.ParserPrototypeConnector) new BasePrototypeConnector.MappingProccesor((uint) param_min);
          // candidateProccesor is assigned on both branches, so NewFilter always finds the kind
          // set regardless of bitness.
          this.candidateProccesor = ivk;
        }
      }

      /// <summary>
      /// The answer comes from the inner holder, so it reflects the width chosen at construction
      /// rather than anything stored on this wrapper.
      /// </summary>
      public override bool AddFilter()
      {
        return this.importerProccesor.AddFilter();
      }

      /// <summary>
      /// Defined as the negation of AddFilter, so the two never agree for the same instance.
      /// DestroyFilter in turn returns this same negated value.
      /// </summary>
      public override bool PrintFilter()
      {
        return !this.AddFilter();
      }

      internal override bool DestroyFilter()
      {
        return this.PrintFilter();
      }

      /// <summary>
      /// Returns true for every instance, independent of the stored value or width.
      /// </summary>
      internal override bool RunException()
      {
        return true;
      }

      /// <summary>
      /// Maps a requested kind to the conversion that produces it. Most cases forward to the inner
      /// holder through the overrides further down, two kinds hand back this instance, and any kind
      /// not listed throws with the message shown.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic PopFilter(BasePrototypeConnector.ContextProccesor kind)
      {
        switch (kind)
        {
          case BasePrototypeConnector.ContextProccesor.CreateFilter:
            return (BasePrototypeConnector.RulesValueDic) this.RunFilter();
          case BasePrototypeConnector.ContextProccesor.DestroyFilter:
            return (BasePrototypeConnector.RulesValueDic) this.SetupFilter();
          case BasePrototypeConnector.ContextProccesor.EnableFilter:
            return (BasePrototypeConnector.RulesValueDic) this.EnableFilter();
          case BasePrototypeConnector.ContextProccesor.AddFilter:
            return (BasePrototypeConnector.RulesValueDic) this.ListFilter();
          case BasePrototypeConnector.ContextProccesor.PrintFilter:
            return (BasePrototypeConnector.RulesValueDic) this.ValidateFilter();
          case BasePrototypeConnector.ContextProccesor.DisableFilter:
            return (BasePrototypeConnector.RulesValueDic) this.ChangeFilter();
          case BasePrototypeConnector.ContextProccesor.ValidateFilter:
            return (BasePrototypeConnector.RulesValueDic) this.StartFilter();
          case BasePrototypeConnector.ContextProccesor.ChangeFilter:
            return (BasePrototypeConnector.RulesValueDic) this.InsertFilter();
          case BasePrototypeConnector.ContextProccesor.StartFilter:
            return (BasePrototypeConnector.RulesValueDic) this.MoveFilter();
          // These two kinds need no conversion, so the caller receives this very instance rather
          // than a copy.
          case BasePrototypeConnector.ContextProccesor.InsertFilter:
            return (BasePrototypeConnector.RulesValueDic) this;
          case BasePrototypeConnector.ContextProccesor.PatchFilter:
            return (BasePrototypeConnector.RulesValueDic) this;
          case BasePrototypeConnector.ContextProccesor.ForgotFilter:
            return (BasePrototypeConnector.RulesValueDic) this.RestartFilter();
          // Reaching here means the kind has no conversion from this type, so callers must only
          // pass the kinds listed above.
          default:
            throw new Exception("truncation not supported");
        }
      }

      /// <summary>
      /// Reads the signed field of the inner holder as an IntPtr. This is
      /// recordProccesor.processProccesor in a 64-bit process and templateProccesor._EventProccesor
      /// otherwise.
      /// </summary>
      internal IntPtr ChangeMap()
      {
        if (IntPtr.Size == 8)
          return new IntPtr(((BasePrototypeConnector.TagProccesor) this.importerProccesor).recordProccesor.processProccesor);
        return new IntPtr(((BasePrototypeConnector.MappingProccesor) this.importerProccesor).templateProccesor._EventProccesor);
      }

      /// <summary>
      /// Produces a boxed pointer value for a requested target type. The result is an IntPtr from
      /// the signed field or a UIntPtr from the unsigned field; for null or object the choice is
      /// left to candidateProccesor.
      /// </summary>
      internal override object NewFilter(Type targetType)
      {
        // A by-ref type such as IntPtr& is reduced to its element type first, so ref and out
        // parameters get the same result as plain ones. The null check keeps a missing type from
        // reaching GetElementType.
        if (targetType != (Type) null && targetType.IsByRef)
          targetType = targetType.GetElementType();
        if (targetType == typeof (IntPtr))
        {
          if (IntPtr.Size == 8)
            return (object) new IntPtr(((BasePrototypeConnector.TagProccesor) this.importerProccesor).recordProccesor.processProccesor);
          return (object) new IntPtr(((BasePrototypeConnector.MappingProccesor) this.importerProccesor).templateProccesor._EventProccesor);
        }
        // UIntPtr is built from the unsigned field, _MockProccesor on 64-bit or
        // specificationProccesor on 32-bit, not from the signed one.
        if (targetType == typeof (UIntPtr))
        {
          if (IntPtr.Size == 8)
            return (object) new UIntPtr(((BasePrototypeConnector.TagProccesor) this.importerProccesor).recordProccesor._MockProccesor);
          return (object) new UIntPtr(((BasePrototypeConnector.MappingProccesor) this.importerProccesor).templateProccesor.specificationProccesor);
        }
        // Any other concrete target type, for example int or long, is rejected with
        // CollectionContainerConfig. Only null and object fall through to the default choice
        // below.
        if (!(targetType == (Type) null) && !(targetType == typeof (object)))
          throw new BasePrototypeConnector.CollectionContainerConfig();
        // Without a specific target, the kind given at construction decides. InsertFilter yields a
        // signed IntPtr and every other kind an unsigned UIntPtr.
        if (IntPtr.Size == 8)
        {
          if (this.candidateProccesor == BasePrototypeConnector.ContextProccesor.InsertFilter)
            return (object) new IntPtr(((BasePrototypeConnector.TagProccesor) this.importerProccesor).recordProccesor.processProccesor);
          return (object) new UIntPtr(((BasePrototypeConnector.TagProccesor) this.importerProccesor).recordProccesor._MockProccesor);
        }
        if (this.candidateProccesor == BasePrototypeConnector.ContextProccesor.InsertFilter)
          return (object) new IntPtr(((BasePrototypeConnector.MappingProccesor) this.importerProccesor).templateProccesor._EventProccesor);
        return (object) new UIntPtr(((BasePrototypeConnector.MappingProccesor) this.importerProccesor).templateProccesor.specificationProccesor);
      }

      /// <summary>
      /// From here through InsertFilter each override forwards to the inner holder. A result
      /// therefore depends on whether a TagProccesor or a MappingProccesor was stored.
      /// </summary>
      public override BasePrototypeConnector.MappingProccesor MoveFilter()
      {
        return this.importerProccesor.MoveFilter();
      }

      public override BasePrototypeConnector.MappingProccesor RunFilter()
      {
        return this.importerProccesor.RunFilter();
      }

      public override BasePrototypeConnector.MappingProccesor SetupFilter()
      {
        return this.importerProccesor.SetupFilter();
      }

      public override BasePrototypeConnector.MappingProccesor EnableFilter()
      {
        return this.importerProccesor.EnableFilter();
      }

      public override BasePrototypeConnector.MappingProccesor ListFilter()
      {
        return this.importerProccesor.ListFilter();
      }

      public override BasePrototypeConnector.MappingProccesor ValidateFilter()
      {
        return this.importerProccesor.ValidateFilter();
      }

      public override BasePrototypeConnector.MappingProccesor ChangeFilter()
      {
        return this.importerProccesor.ChangeFilter();
      }

      /// <summary>
      /// StartFilter and InsertFilter return the TagProccesor form. The 64-bit paths of the
      /// arithmetic below read their fields through StartFilter.
      /// </summary>
      public override BasePrototypeConnector.TagProccesor StartFilter()
      {
        return this.importerProccesor.StartFilter();
      }

      public override BasePrototypeConnector.TagProccesor InsertFilter()
      {
        return this.importerProccesor.InsertFilter();
      }

      /// <summary>
      /// PostFilter through ConnectFilter are aliases that call the forwarding overrides above, so
      /// changing one of those overrides also changes its alias.
      /// </summary>
      public override BasePrototypeConnector.MappingProccesor PostFilter()
      {
        return this.RunFilter();
      }

      public override BasePrototypeConnector.MappingProccesor QueryFilter()
      {
        return this.EnableFilter();
      }

      public override BasePrototypeConnector.MappingProccesor ComputeFilter()
      {
        return this.ValidateFilter();
      }

      public override BasePrototypeConnector.TagProccesor PatchFilter()
      {
        return this.StartFilter();
      }

      public override BasePrototypeConnector.MappingProccesor SelectFilter()
      {
        return this.SetupFilter();
      }

      public override BasePrototypeConnector.MappingProccesor WriteFilter()
      {
        return this.ListFilter();
      }

      public override BasePrototypeConnector.MappingProccesor IncludeFilter()
      {
        return this.ChangeFilter();
      }

      public override BasePrototypeConnector.TagProccesor ConnectFilter()
      {
        return this.InsertFilter();
      }

      /// <summary>
      /// ForgotFilter is also reached from PopFilter's ForgotFilter case, through the path that
      /// calls RestartFilter.
      /// </summary>
      public override BasePrototypeConnector.MappingProccesor ForgotFilter()
      {
        return this.importerProccesor.ForgotFilter();
      }

      public override BasePrototypeConnector.MappingProccesor PrepareFilter()
      {
        return this.importerProccesor.PrepareFilter();
      }

      public override BasePrototypeConnector.MappingProccesor DeleteFilter()
      {
        return this.importerProccesor.DeleteFilter();
      }

      public override BasePrototypeConnector.MappingProccesor InvokeFilter()
      {
        return this.importerProccesor.InvokeFilter();
      }

      public override BasePrototypeConnector.MappingProccesor ReadFilter()
      {
        return this.importerProccesor.ReadFilter();
      }

      public override BasePrototypeConnector.MappingProccesor RevertFilter()
      {
        return this.importerProccesor.RevertFilter();
      }

      public override BasePrototypeConnector.TagProccesor CompareException()
      {
        return this.importerProccesor.CompareException();
      }

      public override BasePrototypeConnector.TagProccesor MapException()
      {
        return this.importerProccesor.MapException();
      }

      public override BasePrototypeConnector.MappingProccesor CancelException()
      {
        return this.importerProccesor.CancelException();
      }

      public override BasePrototypeConnector.MappingProccesor ViewException()
      {
        return this.importerProccesor.ViewException();
      }

      public override BasePrototypeConnector.MappingProccesor ReflectException()
      {
        return this.importerProccesor.ReflectException();
      }

      public override BasePrototypeConnector.MappingProccesor DisableException()
      {
        return this.importerProccesor.DisableException();
      }

      public override BasePrototypeConnector.MappingProccesor RemoveException()
      {
        return this.importerProccesor.RemoveException();
      }

      public override BasePrototypeConnector.MappingProccesor CustomizeException()
      {
        return this.importerProccesor.CustomizeException();
      }

      public override BasePrototypeConnector.TagProccesor SetException()
      {
        return this.importerProccesor.SetException();
      }

      public override BasePrototypeConnector.TagProccesor VerifyException()
      {
        return this.importerProccesor.VerifyException();
      }

      /// <summary>
      /// DefineException, CountException and PushException return StateMapPage values produced
      /// entirely by the inner holder.
      /// </summary>
      public override BasePrototypeConnector.StateMapPage DefineException()
      {
        return this.importerProccesor.DefineException();
      }

      public override BasePrototypeConnector.StateMapPage CountException()
      {
        return this.importerProccesor.CountException();
      }

      public override BasePrototypeConnector.StateMapPage PushException()
      {
        return this.importerProccesor.PushException();
      }

      /// <summary>
      /// ResetException through CheckException each build a fresh TokenizerProccesor from a
      /// converted form. On 64-bit they read the converted TagProccesor's signed or unsigned field;
      /// on 32-bit they read the converted MappingProccesor's field, widened to long or ulong to
      /// select the constructor overload.
      /// </summary>
      public override BasePrototypeConnector.TokenizerProccesor ResetException()
      {
        if (IntPtr.Size == 8)
          return new BasePrototypeConnector.TokenizerProccesor(this.PatchFilter().recordProccesor.processProccesor);
        // Widening the signed 32-bit field to long keeps its sign, so -1 stays -1 in the new
        // instance.
        return new BasePrototypeConnector.TokenizerProccesor((long) this.ComputeFilter().templateProccesor._EventProccesor);
      }

      /// <summary>
      /// This method and InstantiateException and CheckException take the unsigned field, so they
      /// pick the ulong constructor and keep the value unsigned.
      /// </summary>
      public override BasePrototypeConnector.TokenizerProccesor FindException()
      {
        if (IntPtr.Size == 8)
          return new BasePrototypeConnector.TokenizerProccesor(this.ConnectFilter().recordProccesor._MockProccesor);
        return new BasePrototypeConnector.TokenizerProccesor((ulong) this.IncludeFilter().templateProccesor.specificationProccesor);
      }

      public override BasePrototypeConnector.TokenizerProccesor FillException()
      {
        if (IntPtr.Size == 8)
          return new BasePrototypeConnector.TokenizerProccesor(this.CompareException().recordProccesor.processProccesor);
        return new BasePrototypeConnector.TokenizerProccesor((long) this.ReadFilter().templateProccesor._EventProccesor);
      }

      public override BasePrototypeConnector.TokenizerProccesor InstantiateException()
      {
        if (IntPtr.Size == 8)
          return new BasePrototypeConnector.TokenizerProccesor(this.SetException().recordProccesor._MockProccesor);
        return new BasePrototypeConnector.TokenizerProccesor((ulong) this.RemoveException().templateProccesor.specificationProccesor);
      }

      public override BasePrototypeConnector.TokenizerProccesor RateException()
      {
        if (IntPtr.Size == 8)
          return new BasePrototypeConnector.TokenizerProccesor(this.MapException().recordProccesor.processProccesor);
        return new BasePrototypeConnector.TokenizerProccesor((long) this.RevertFilter().templateProccesor._EventProccesor);
      }

      public override BasePrototypeConnector.TokenizerProccesor CheckException()
      {
        if (IntPtr.Size == 8)
          return new BasePrototypeConnector.TokenizerProccesor(this.VerifyException().recordProccesor._MockProccesor);
        return new BasePrototypeConnector.TokenizerProccesor((ulong) this.CustomizeException().templateProccesor.specificationProccesor);
      }

      /// <summary>
      /// Negates the signed field and wraps the result in a new instance, so a stored 5 becomes -5.
      /// On the 32-bit path the negation is done in the field's own type before the cast to long.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic SortException()
      {
        if (IntPtr.Size == 8)
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(-((BasePrototypeConnector.TagProccesor) this.importerProccesor).recordProccesor.processProccesor);
        return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) -((BasePrototypeConnector.MappingProccesor) this.importerProccesor).templateProccesor._EventProccesor);
      }

      /// <summary>
      /// Adds spec to this value with no checked block. If EnableException reports true, spec is
      /// first replaced by SearchException's result. An operand for which neither AssetAdapter nor
      /// ExcludeAdapter is true throws CollectionContainerConfig.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic VisitException(BasePrototypeConnector.RulesValueDic spec)
      {
        if (spec.EnableException())
          spec = spec.SearchException();
        // The AssetAdapter branch relies on that test being true only for MappingProccesor
        // instances, since the cast below would otherwise throw InvalidCastException.
        if (spec.AssetAdapter())
        {
          // In a 64-bit process the MappingProccesor operand is first brought into the
          // TagProccesor form through its own StartFilter, then the two signed fields are added.
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor + ((BasePrototypeConnector.MappingProccesor) spec).StartFilter().recordProccesor.processProccesor);
          // In a 32-bit process the two signed 32-bit fields are added, and only the finished sum
          // is widened to long.
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor + ((BasePrototypeConnector.MappingProccesor) spec).templateProccesor._EventProccesor));
        }
        if (!spec.ExcludeAdapter())
          throw new BasePrototypeConnector.CollectionContainerConfig();
        // The ExcludeAdapter branch treats the operand as another TokenizerProccesor and reads its
        // field through the same conversion used for this instance.
        if (IntPtr.Size == 8)
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor + ((BasePrototypeConnector.TokenizerProccesor) spec).StartFilter().recordProccesor.processProccesor);
        return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor + ((BasePrototypeConnector.TokenizerProccesor) spec).ValidateFilter().templateProccesor._EventProccesor));
      }

      /// <summary>
      /// Performs the same addition as VisitException, but inside a checked block. On the 64-bit
      /// path 9223372036854775807 + 1 throws OverflowException instead of producing a wrapped
      /// value.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic InterruptException(BasePrototypeConnector.RulesValueDic res)
      {
        if (res.EnableException())
          res = res.SearchException();
        // The checked scope covers only the arithmetic. Operand normalisation above runs first,
        // and the 32-bit sums are checked in the field's type before the widening cast.
        checked
        {
          if (res.AssetAdapter())
          {
            if (IntPtr.Size == 8)
              return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor + ((BasePrototypeConnector.MappingProccesor) res).StartFilter().recordProccesor.processProccesor);
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor + ((BasePrototypeConnector.MappingProccesor) res).templateProccesor._EventProccesor));
          }
          if (!res.ExcludeAdapter())
            throw new BasePrototypeConnector.CollectionContainerConfig();
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor + ((BasePrototypeConnector.TokenizerProccesor) res).StartFilter().recordProccesor.processProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor + ((BasePrototypeConnector.TokenizerProccesor) res).ValidateFilter().templateProccesor._EventProccesor));
        }
      }

      /// <summary>
      /// Checked addition of the unsigned fields, _MockProccesor and specificationProccesor, so the
      /// sum must stay within the unsigned range of the type being added.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic GetException(BasePrototypeConnector.RulesValueDic init)
      {
        if (init.EnableException())
          init = init.SearchException();
        checked
        {
          if (init.AssetAdapter())
          {
            // With a MappingProccesor operand on 64-bit, its unsigned field is added as is, rather
            // than going through StartFilter as in the signed sums.
            if (IntPtr.Size == 8)
              return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor._MockProccesor + ((BasePrototypeConnector.MappingProccesor) init).templateProccesor.specificationProccesor);
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor.specificationProccesor + ((BasePrototypeConnector.MappingProccesor) init).templateProccesor.specificationProccesor));
          }
          if (!init.ExcludeAdapter())
            throw new BasePrototypeConnector.CollectionContainerConfig();
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor._MockProccesor + ((BasePrototypeConnector.TokenizerProccesor) init).StartFilter().recordProccesor._MockProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((ulong) (this.ValidateFilter().templateProccesor.specificationProccesor + ((BasePrototypeConnector.TokenizerProccesor) init).ValidateFilter().templateProccesor.specificationProccesor));
        }
      }

      /// <summary>
      /// Subtracts info from this value (this minus info) with no checked block. The operand
      /// handling matches VisitException.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic CloneException(BasePrototypeConnector.RulesValueDic info)
      {
        if (info.EnableException())
          info = info.SearchException();
        if (info.AssetAdapter())
        {
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor - ((BasePrototypeConnector.MappingProccesor) info).StartFilter().recordProccesor.processProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor - ((BasePrototypeConnector.MappingProccesor) info).templateProccesor._EventProccesor));
        }
        if (!info.ExcludeAdapter())
          throw new BasePrototypeConnector.CollectionContainerConfig();
        if (IntPtr.Size == 8)
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor - ((BasePrototypeConnector.TokenizerProccesor) info).StartFilter().recordProccesor.processProccesor);
        return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor - ((BasePrototypeConnector.TokenizerProccesor) info).ValidateFilter().templateProccesor._EventProccesor));
      }

      /// <summary>
      /// Performs the reverse subtraction, where the argument is the minuend. With this at 3 and
      /// reference at 10 the result holds 7 rather than -7, and no checked block applies.
      /// </summary>
      public BasePrototypeConnector.RulesValueDic StartMap(BasePrototypeConnector.RulesValueDic reference)
      {
        if (reference.EnableException())
          reference = reference.SearchException();
        if (reference.AssetAdapter())
        {
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(((BasePrototypeConnector.MappingProccesor) reference).StartFilter().recordProccesor.processProccesor - this.StartFilter().recordProccesor.processProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (((BasePrototypeConnector.MappingProccesor) reference).templateProccesor._EventProccesor - this.ValidateFilter().templateProccesor._EventProccesor));
        }
        if (!reference.ExcludeAdapter())
          throw new BasePrototypeConnector.CollectionContainerConfig();
        if (IntPtr.Size == 8)
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(((BasePrototypeConnector.TokenizerProccesor) reference).StartFilter().recordProccesor.processProccesor - this.StartFilter().recordProccesor.processProccesor);
        return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (((BasePrototypeConnector.TokenizerProccesor) reference).ValidateFilter().templateProccesor._EventProccesor - this.ValidateFilter().templateProccesor._EventProccesor));
      }

      /// <summary>
      /// Checked signed subtraction of param from this value. On 64-bit, -9223372036854775808 minus
      /// 1 throws OverflowException.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic CalculateException(BasePrototypeConnector.RulesValueDic param)
      {
        if (param.EnableException())
          param = param.SearchException();
        checked
        {
          if (param.AssetAdapter())
          {
            if (IntPtr.Size == 8)
              return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor - ((BasePrototypeConnector.MappingProccesor) param).StartFilter().recordProccesor.processProccesor);
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor - ((BasePrototypeConnector.MappingProccesor) param).templateProccesor._EventProccesor));
          }
          if (!param.ExcludeAdapter())
            throw new BasePrototypeConnector.CollectionContainerConfig();
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor - ((BasePrototypeConnector.TokenizerProccesor) param).StartFilter().recordProccesor.processProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor - ((BasePrototypeConnector.TokenizerProccesor) param).ValidateFilter().templateProccesor._EventProccesor));
        }
      }

      /// <summary>
      /// Checked reverse signed subtraction, asset minus this. It is the checked counterpart of
      /// StartMap.
      /// </summary>
      public BasePrototypeConnector.RulesValueDic InsertMap(BasePrototypeConnector.RulesValueDic asset)
      {
        if (asset.EnableException())
          asset = asset.SearchException();
        checked
        {
          if (asset.AssetAdapter())
          {
            if (IntPtr.Size == 8)
              return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(((BasePrototypeConnector.MappingProccesor) asset).StartFilter().recordProccesor.processProccesor - this.StartFilter().recordProccesor.processProccesor);
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (((BasePrototypeConnector.MappingProccesor) asset).templateProccesor._EventProccesor - this.ValidateFilter().templateProccesor._EventProccesor));
          }
          if (!asset.ExcludeAdapter())
            throw new BasePrototypeConnector.CollectionContainerConfig();
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(((BasePrototypeConnector.TokenizerProccesor) asset).StartFilter().recordProccesor.processProccesor - this.StartFilter().recordProccesor.processProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (((BasePrototypeConnector.TokenizerProccesor) asset).ValidateFilter().templateProccesor._EventProccesor - this.ValidateFilter().templateProccesor._EventProccesor));
        }
      }

      /// <summary>
      /// Checked unsigned subtraction of spec from this value. Because the fields are unsigned, any
      /// negative result throws: 3 minus 5 raises OverflowException instead of wrapping.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic AwakeException(BasePrototypeConnector.RulesValueDic spec)
      {
        if (spec.EnableException())
          spec = spec.SearchException();
        checked
        {
          if (spec.AssetAdapter())
          {
            if (IntPtr.Size == 8)
              return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor._MockProccesor - ((BasePrototypeConnector.MappingProccesor) spec).templateProccesor.specificationProccesor);
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor.specificationProccesor - ((BasePrototypeConnector.MappingProccesor) spec).templateProccesor.specificationProccesor));
          }
          if (!spec.ExcludeAdapter())
            throw new BasePrototypeConnector.CollectionContainerConfig();
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor._MockProccesor - ((BasePrototypeConnector.TokenizerProccesor) spec).StartFilter().recordProccesor._MockProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((ulong) (this.ValidateFilter().templateProccesor.specificationProccesor - ((BasePrototypeConnector.TokenizerProccesor) spec).ValidateFilter().templateProccesor.specificationProccesor));
        }
      }

      /// <summary>
      /// Checked unsigned reverse subtraction, first minus this, so first must be at least this
      /// value. For example, first 5 and this 3 give 2, while first 3 and this 5 throw.
      /// </summary>
      public BasePrototypeConnector.RulesValueDic PostMap(BasePrototypeConnector.RulesValueDic first)
      {
        if (first.EnableException())
          first = first.SearchException();
        checked
        {
          if (first.AssetAdapter())
          {
            if (IntPtr.Size == 8)
              return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(((BasePrototypeConnector.MappingProccesor) first).templateProccesor.specificationProccesor - this.StartFilter().recordProccesor._MockProccesor);
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (((BasePrototypeConnector.MappingProccesor) first).templateProccesor.specificationProccesor - this.ValidateFilter().templateProccesor.specificationProccesor));
          }
          if (!first.ExcludeAdapter())
            throw new BasePrototypeConnector.CollectionContainerConfig();
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(((BasePrototypeConnector.TokenizerProccesor) first).StartFilter().recordProccesor._MockProccesor - this.StartFilter().recordProccesor._MockProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((ulong) (((BasePrototypeConnector.TokenizerProccesor) first).ValidateFilter().templateProccesor.specificationProccesor - this.ValidateFilter().templateProccesor.specificationProccesor));
        }
      }

      /// <summary>
      /// Signed multiplication with no checked block. The operand handling matches VisitException.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic AssetException(BasePrototypeConnector.RulesValueDic key)
      {
        if (key.EnableException())
          key = key.SearchException();
        if (key.AssetAdapter())
        {
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor * ((BasePrototypeConnector.MappingProccesor) key).StartFilter().recordProccesor.processProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor * ((BasePrototypeConnector.MappingProccesor) key).templateProccesor._EventProccesor));
        }
        if (!key.ExcludeAdapter())
          throw new BasePrototypeConnector.CollectionContainerConfig();
        if (IntPtr.Size == 8)
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor * ((BasePrototypeConnector.TokenizerProccesor) key).StartFilter().recordProccesor.processProccesor);
        return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor * ((BasePrototypeConnector.TokenizerProccesor) key).ValidateFilter().templateProccesor._EventProccesor));
      }

      /// <summary>
      /// Checked signed multiplication. On 64-bit, 4611686018427387904 times 2 exceeds the long
      /// range and throws OverflowException.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic ExcludeException(BasePrototypeConnector.RulesValueDic config)
      {
        if (config.EnableException())
          config = config.SearchException();
        checked
        {
          if (config.AssetAdapter())
          {
            if (IntPtr.Size == 8)
              return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor * ((BasePrototypeConnector.MappingProccesor) config).StartFilter().recordProccesor.processProccesor);
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor * ((BasePrototypeConnector.MappingProccesor) config).templateProccesor._EventProccesor));
          }
          if (!config.ExcludeAdapter())
            throw new BasePrototypeConnector.CollectionContainerConfig();
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor * ((BasePrototypeConnector.TokenizerProccesor) config).StartFilter().recordProccesor.processProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor * ((BasePrototypeConnector.TokenizerProccesor) config).ValidateFilter().templateProccesor._EventProccesor));
        }
      }

      /// <summary>
      /// Checked unsigned multiplication of the unsigned fields. A product above the type's maximum
      /// throws rather than wrapping.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic CreateException(BasePrototypeConnector.RulesValueDic item)
      {
        if (item.EnableException())
          item = item.SearchException();
        checked
        {
          if (item.AssetAdapter())
          {
            if (IntPtr.Size == 8)
              return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor._MockProccesor * ((BasePrototypeConnector.MappingProccesor) item).templateProccesor.specificationProccesor);
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor.specificationProccesor * ((BasePrototypeConnector.MappingProccesor) item).templateProccesor.specificationProccesor));
          }
          if (!item.ExcludeAdapter())
            throw new BasePrototypeConnector.CollectionContainerConfig();
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor._MockProccesor * ((BasePrototypeConnector.TokenizerProccesor) item).StartFilter().recordProccesor._MockProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((ulong) (this.ValidateFilter().templateProccesor.specificationProccesor * ((BasePrototypeConnector.TokenizerProccesor) item).ValidateFilter().templateProccesor.specificationProccesor));
        }
      }

      /// <summary>
      /// Signed division of this value by divisor, truncating toward zero, so 7 divided by -2 gives
      /// -3. A zero divisor throws DivideByZeroException.
      /// </summary>
      public override BasePrototypeConnector.RulesValueDic OrderException(BasePrototypeConnector.RulesValueDic divisor)
      {
        if (divisor.EnableException())
          divisor = divisor.SearchException();
        if (divisor.AssetAdapter())
        {
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor / ((BasePrototypeConnector.MappingProccesor) divisor).StartFilter().recordProccesor.processProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor / ((BasePrototypeConnector.MappingProccesor) divisor).templateProccesor._EventProccesor));
        }
        if (!divisor.ExcludeAdapter())
          throw new BasePrototypeConnector.CollectionContainerConfig();
        if (IntPtr.Size == 8)
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(this.StartFilter().recordProccesor.processProccesor / ((BasePrototypeConnector.TokenizerProccesor) divisor).StartFilter().recordProccesor.processProccesor);
        return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (this.ValidateFilter().templateProccesor._EventProccesor / ((BasePrototypeConnector.TokenizerProccesor) divisor).ValidateFilter().templateProccesor._EventProccesor));
      }

      /// <summary>
      /// Reverse division with dividend on the left and this value as the divisor. With dividend 10
      /// and this 3 the result is 3, and a zero stored here throws DivideByZeroException.
      /// </summary>
      public BasePrototypeConnector.RulesValueDic QueryMap(BasePrototypeConnector.RulesValueDic dividend)
      {
        if (dividend.EnableException())
          dividend = dividend.SearchException();
        if (dividend.AssetAdapter())
        {
          if (IntPtr.Size == 8)
            return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(((BasePrototypeConnector.MappingProccesor) dividend).StartFilter().recordProccesor.processProccesor / this.StartFilter().recordProccesor.processProccesor);
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (((BasePrototypeConnector.MappingProccesor) dividend).templateProccesor._EventProccesor / this.ValidateFilter().templateProccesor._EventProccesor));
        }
        if (!dividend.ExcludeAdapter())
          throw new BasePrototypeConnector.CollectionContainerConfig();
        if (IntPtr.Size == 8)
          return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor(((BasePrototypeConnector.TokenizerProccesor) dividend).StartFilter().recordProccesor.processProccesor / this.StartFilter().recordProccesor.processProccesor);
        return (BasePrototypeConnector.RulesValueDic) new BasePrototypeConnector.TokenizerProccesor((long) (((BasePrototypeConnector.TokenizerProccesor) dividend).ValidateFilter().templateProccesor._EventProccesor / this.ValidateFilter().templateProccesor._EventProccesor));
      }
    }
  }
}
