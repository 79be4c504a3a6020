/*
 * Converts lengths between millimetres, centimetres, inches and pixels at a given resolution. An
 * instance stores a value with its unit and dpi. The To methods convert that value out, the
 * SetFrom methods convert an amount into the stored unit, and all of them go through the static
 * ConvertValue. Pairs it does not handle, including any pair with percent, points or pica and any
 * same-unit pair, return the amount unchanged.
 */
namespace Logging
{
    public class UnitConverter
    {
        /// <summary>
        /// Only Pixel, Inch, Millimetre and Centimetre have conversion factors. The other names
        /// only have symbols.
        /// </summary>
        public enum LengthUnit : int
        {
            Pixel = 0,
            Percent = 1,
            Inch = 2,
            Millimetre = 3,
            Centimetre = 4,
            Point72 = 5,
            Pica = 6,
            Point100 = 7,
            Unknown = -1
        }

        /// <summary>
        /// Defaults to inches at 96 dpi, so a new instance reads Value as inches.
        /// </summary>
        private UnitConverter.LengthUnit unit = UnitConverter.LengthUnit.Inch;

        private decimal dpi = 96M;

        private decimal value;

        // Property with both a getter and setter.
        public UnitConverter.LengthUnit Unit
        {
            get { return unit; }
            set { unit = value; }
        }

        // Property with both a getter and setter.
        public decimal Dpi
        {
            get { return this.dpi; }
            set { this.dpi = value; }
        }

        // Property with both a getter and setter.
        public decimal Value
        {
            get { return this.value; }
            set { this.value = value; }
        }

        // Get value from value property as millimetres
        public decimal ToMillimetres()
        {
            return ConvertValue(Dpi, Unit, Value, UnitConverter.LengthUnit.Millimetre);
        }
        // Get value from value property as centimetres
        public decimal ToCentimetres()
        {
            return ConvertValue(Dpi, Unit, Value, UnitConverter.LengthUnit.Centimetre);
        }
        // Get value from value property as inches
        public decimal ToInches()
        {
            return ConvertValue(Dpi, Unit, Value, UnitConverter.LengthUnit.Inch);
        }
        // Get value from value property as pixels
        public decimal ToPixels()
        {
            return ConvertValue(Dpi, Unit, Value, UnitConverter.LengthUnit.Pixel);
        }
        /// <summary>
        /// Converts the given amount in the current unit, not Value, then adds 0.5 and truncates:
        /// 10 mm at 96 dpi is 37.79 px, plus 0.5 gives 38. Truncation goes toward zero, so -1.7 px
        /// becomes -1.
        /// </summary>
        public int RoundToPixels(decimal amount)
        {
            return (int)(ConvertValue(Dpi, Unit, amount, UnitConverter.LengthUnit.Pixel) + 0.5M);
        }
        /// <summary>
        /// Converts the amount into the current unit and stores it in Value. Unit does not change.
        /// </summary>
        public void SetFromMillimetres(decimal amount)
        {
            Value = ConvertValue(Dpi, UnitConverter.LengthUnit.Millimetre, amount, Unit);
        }
        public void SetFromCentimetres(decimal amount)
        {
            Value = ConvertValue(Dpi, UnitConverter.LengthUnit.Centimetre, amount, Unit);
        }
        public void SetFromInches(decimal amount)
        {
            Value = ConvertValue(Dpi, UnitConverter.LengthUnit.Inch, amount, Unit);
        }
        public void SetFromPixels(decimal amount)
        {
            Value = ConvertValue(Dpi, UnitConverter.LengthUnit.Pixel, amount, Unit);
        }
        /// <summary>
        /// Converts using the old Unit before overwriting it; swapping the two steps would convert
        /// from the new unit instead. Value 1 with Unit Inch and newUnit Millimetre gives 25.4.
        /// </summary>
        public decimal SwitchUnit(UnitConverter.LengthUnit newUnit)
        {
            Value = ConvertValue(Dpi, Unit, Value, newUnit);
            Unit = newUnit;
            return Value;
        }
        /// <summary>
        /// Pixels convert through inches: 192 px at 96 dpi is 2 inches, or 50.8 mm. A resolution of
        /// zero makes the pixel-to-length paths throw DivideByZeroException, since decimal division
        /// by zero throws.
        /// </summary>
        public static decimal ConvertValue(decimal resolution, UnitConverter.LengthUnit fromUnit, decimal amount, UnitConverter.LengthUnit toUnit)
        {
            switch (fromUnit)
            {
                case UnitConverter.LengthUnit.Millimetre:
                    switch (toUnit)
                    {
                        case UnitConverter.LengthUnit.Centimetre:
                            // The divisor is 10, so 25 mm gives 2.5 cm.
                            return amount / 10.0M;
                        case UnitConverter.LengthUnit.Inch:
                            // The divisor is 25.4, so 25.4 mm gives 1 inch. The
                            // pixel case below then scales by the resolution, giving 96 px at 96
                            // dpi.
                            return amount / 25.4M;
                        case UnitConverter.LengthUnit.Pixel:
                            return amount / 25.4M * resolution;
                    }
                    // Target units with no case here fall out of the inner switch to the final
                    // return.
                    break;
                case UnitConverter.LengthUnit.Centimetre:
                    switch (toUnit)
                    {
                        case UnitConverter.LengthUnit.Millimetre:
                            return amount * 10.0M;
                        case UnitConverter.LengthUnit.Inch:
                            // The divisor is 2.54, so 2.54 cm gives 1 inch.
                            return amount / 2.54M;
                        case UnitConverter.LengthUnit.Pixel:
                            return amount / 2.54M * resolution;
                    }
                    break;
                case UnitConverter.LengthUnit.Inch:
                    switch (toUnit)
                    {
                        case UnitConverter.LengthUnit.Millimetre:
                            return amount * 25.4M;
                        case UnitConverter.LengthUnit.Centimetre:
                            return amount * 2.54M;
                        case UnitConverter.LengthUnit.Pixel:
                            return amount * resolution;
                    }
                    break;
                case UnitConverter.LengthUnit.Pixel:
                    switch (toUnit)
                    {
                        case UnitConverter.LengthUnit.Millimetre:
                            return amount / resolution * 25.4M;
                        case UnitConverter.LengthUnit.Centimetre:
                            return amount / resolution * 2.54M;
                        case UnitConverter.LengthUnit.Inch:
                            return amount / resolution;
                    }
                    break;
            }
            // Reached for same-unit pairs and for units without factors, so Point72 to Inch
            // returns the amount unchanged.
            return amount;
        }
        /// <summary>
        /// Symbol of the instance's current unit.
        /// </summary>
        public string GetSymbol()
        {
            return SymbolOf(Unit);
        }
        /// <summary>
        /// Returns "?" for Unknown and for any value outside the named cases.
        /// </summary>
        public static string SymbolOf(UnitConverter.LengthUnit lengthUnit)
        {
            switch (lengthUnit)
            {
                case UnitConverter.LengthUnit.Percent:
                    return "%";
                case UnitConverter.LengthUnit.Inch:
                    return "inch";
                case UnitConverter.LengthUnit.Millimetre:
                    return "mm";
                case UnitConverter.LengthUnit.Centimetre:
                    return "cm";
                case UnitConverter.LengthUnit.Pixel:
                    return "px";
                case UnitConverter.LengthUnit.Point72:
                    return "pt72";
                case UnitConverter.LengthUnit.Pica:
                    return "pica";
                case UnitConverter.LengthUnit.Point100:
                    return "pt100";
                default:
                    return "?";
            }
        }
    }
}
