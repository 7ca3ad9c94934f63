/*
 * Describes measurement units entirely through attributes, with no executable code. eUnitType
 * gives each quantity kind a number and a PiUnitType tag of at most seven characters. eUnit gives
 * each unit a PiUnit attribute holding its kind, a display symbol and, for most units, a scale and
 * sometimes an offset. Because eUnit reuses the same small integers in every kind, a unit is only
 * pinned down by the pair of its eUnitType and its eUnit value. In each kind the member valued 0
 * carries just a symbol, and the other rows' numbers fit the reading value × scale + offset into
 * that row's unit: 1 km gives 1 × 1000 = 1000 m.
 */
using BeldeVel.DataFileAccess.Pi.Attributes;

namespace BeldeVel.DataFileAccess.Pi
{
    /// <summary>
    /// Quantity kinds. The explicit values cover 0 to 23, each used once, but they are listed out
    /// of numeric order (Angle = 7 comes before Length = 1). Code therefore depends on the numbers,
    /// not the position, and a new kind needs an unused value such as 24. Tags are not unique,
    /// because two pairs of kinds share one, so a lookup from tag to kind cannot separate those
    /// pairs.
    /// </summary>
    internal enum eUnitType
    {
        /// <summary>
        /// UserType shares the tag Gear with UnixTime, so only the numeric value tells them apart;
        /// its single eUnit row, UserDefined, has an empty symbol and no scale.
        /// </summary>
        [PiUnitType("Gear")]
        UserType = 0,
        /// <summary>
        /// The Angle rows Degree, DegreeATDC and DegreeBTDC all use the deg symbol and the same
        /// scale, so the symbol alone does not identify the unit. Only DegreeBTDC adds an offset,
        /// -4 × π. 180 × 0.017453292519943295 ≈ 3.14159, matching the rad row.
        /// </summary>
        [PiUnitType("AngleDD")]
        Angle = 7,
        [PiUnitType("VolumeD")]
        Volume = 2,
        /// <summary>
        /// Velocity rows fit scaling toward m/s: 60 mph gives 60 × 0.44704 = 26.8224 m/s, and 36
        /// km/h gives 36 × 0.2777… = 10 m/s.
        /// </summary>
        [PiUnitType("Velocit")]
        Velocity = 3,
        /// <summary>
        /// Length holds 1 even though it is declared fifth; changing any number here changes which
        /// kind every existing value maps to.
        /// </summary>
        [PiUnitType("LengthD")]
        Length = 1,
        /// <summary>
        /// Temperature is the only kind whose rows carry a non-zero offset. 20 C gives 20 × 1 +
        /// 273.15 = 293.15 K, and 32 F gives 32 × 0.5555556 + 255.372222 ≈ 273.15 K, the same
        /// point.
        /// </summary>
        [PiUnitType("Tempera")]
        Temperature = 4,
        /// <summary>
        /// Uses the same Tempera tag as Temperature. The Fahrenheit row here has offset 0, so a
        /// difference of 9 F scales to 9 × 0.5555556 ≈ 5 K with no shift. DeltaCentigrade carries
        /// no numbers at all.
        /// </summary>
        [PiUnitType("Tempera")]
        RelativeTemperature = 5,
        /// <summary>
        /// Time rows fit scaling toward seconds: 2 hour gives 2 × 3600 = 7200 s, and 250 ms gives
        /// 0.25 s.
        /// </summary>
        [PiUnitType("Time")]
        Time = 6,
        /// <summary>
        /// The tag YawRate does not repeat the member name, so neither can be derived from the
        /// other. The rpm row's scale is 2π / 60, and krpm's is 1000 times that.
        /// </summary>
        [PiUnitType("YawRate")]
        AngularVelocity = 8,
        /// <summary>
        /// Pressure rows fit scaling toward Pa: 2.5 bar gives 250000 Pa and 1 kPa gives 1000 Pa.
        /// Megapascal takes value 7 after InH2O's 6, so values do not follow size.
        /// </summary>
        [PiUnitType("Pressur")]
        Pressure = 9,
        /// <summary>
        /// Acceleration rows include G at 9.80665, so 2 G gives 19.6133 m/s/s.
        /// </summary>
        [PiUnitType("Acceler")]
        Acceleration = 10,
        /// <summary>
        /// Current = 12 and Voltage = 11 are declared in reverse numeric order, as are the pairs
        /// FuelConsumption/UnitOne and Energy/Power further down.
        /// </summary>
        [PiUnitType("Current")]
        Current = 12,
        [PiUnitType("Voltage")]
        Voltage = 11,
        /// <summary>
        /// Mass rows fit scaling toward kg: 500 g gives 0.5 kg, and 1 lb gives 0.45359237 kg.
        /// </summary>
        [PiUnitType("Mass")]
        Mass = 13,
        /// <summary>
        /// Force's tag does not echo its name; keep the string exactly as written, since nothing
        /// here derives it.
        /// </summary>
        [PiUnitType("WFT_FL_")]
        Force = 14,
        [PiUnitType("Torque")]
        Torque = 15,
        /// <summary>
        /// FuelConsumption is distance per volume in m/m³. The km/l scale is 1000 m ÷ 0.001 m³ =
        /// 1000000, so 15 km/l gives 15000000 m/m³.
        /// </summary>
        [PiUnitType("FuelCon")]
        FuelConsumption = 17,
        /// <summary>
        /// UnitOne, tagged Percent, is the dimensionless kind. Its rows are pp1 with no scale, % at
        /// 0.01 and ppm at 0.000001, so 5 % gives 0.05 parts per one.
        /// </summary>
        [PiUnitType("Percent")]
        UnitOne = 16,
        /// <summary>
        /// Energy rows fit scaling toward J: 1 kWh gives 3.6 × 1000000 = 3600000 J, and 1 kcal
        /// gives 4186.8 J.
        /// </summary>
        [PiUnitType("Energy")]
        Energy = 19,
        /// <summary>
        /// Power rows fit scaling toward W: 2 kW gives 2000 W, and 1 hp gives 745.7 W.
        /// </summary>
        [PiUnitType("Power")]
        Power = 18,
        /// <summary>
        /// UnixTime reuses the Gear tag of UserType. It has a single eUnit row, UnixSeconds, with
        /// symbol sec and no scale.
        /// </summary>
        [PiUnitType("Gear")]
        UnixTime = 20,
        /// <summary>
        /// Resistance values do not follow size: KiloOhm is 2 and MegaOhm is 1.
        /// </summary>
        [PiUnitType("Resista")]
        Resistance = 21,
        /// <summary>
        /// Frequency values also do not follow size: KiloHertz is 2 and MegaHertz is 1, so 3 kHz
        /// gives 3000 Hz.
        /// </summary>
        [PiUnitType("Frequen")]
        Frequency = 22,
        /// <summary>
        /// This is the highest kind value in use, 23. The trailing comma lets a new member be
        /// appended without editing this line.
        /// </summary>
        [PiUnitType("YawAcce")]
        AngularAcceleration = 23,
    }

    /// <summary>
    /// Holds the units of every kind in one enum. Values repeat across kinds: 3 is DegreeBTDC,
    /// DegreesPerSecond, USGallon, Mile, Kph and more. In C#, members with equal values are equal,
    /// so eUnit.Radian == eUnit.Metre is true, ToString on a shared value may print any of its
    /// names, and a switch cannot list two such members as cases. A unit's attribute therefore has
    /// to be read from its named field, and the eUnitType is needed to know what a number means.
    /// Within one kind each value is used once, so a new unit needs an unused value in its kind.
    /// </summary>
    internal enum eUnit
    {
        ///<summary>UserDefined</summary>
        [PiUnit(eUnitType.UserType, "")]
        UserDefined = 0,
        //Angle
        ///<summary>radian</summary>
        [PiUnit(eUnitType.Angle, "rad")]
        Radian = 0,
        ///<summary>degree</summary>
        [PiUnit(eUnitType.Angle, "deg", 0.017453292519943295)]
        Degree = 1,
        ///<summary>degree ATDC</summary>
        [PiUnit(eUnitType.Angle, "deg", 0.017453292519943295)]
        DegreeATDC = 2,
        ///<summary>degree BTDC</summary>
        [PiUnit(eUnitType.Angle, "deg", 0.017453292519943295, -4 * System.Math.PI)]
        DegreeBTDC = 3,
        ///<summary>Angular velocity - radian per second</summary>
        [PiUnit(eUnitType.AngularVelocity, "rad/s")]
        RadianPerSecond = 0,
        ///<summary>Angular velocity - degree per second</summary>
        [PiUnit(eUnitType.AngularVelocity, "deg/s", 0.017453292519943295)]
        DegreesPerSecond = 3,
        ///<summary>Angular velocity - revolution per second</summary>
        [PiUnit(eUnitType.AngularVelocity, "rps", 2 * System.Math.PI)]
        Rps = 2,
        ///<summary>Angular velocity - revolution per minute</summary>
        [PiUnit(eUnitType.AngularVelocity, "rpm", 0.10471975511965977)]
        Rpm = 1,
        ///<summary>Angular velocity - revolution per minute x 1000</summary>
        [PiUnit(eUnitType.AngularVelocity, "krpm", 104.71975511965977)]
        Krpm = 4,
        ///<summary>Angular acceleration - rad/s²</summary>
        [PiUnit(eUnitType.AngularAcceleration, "rad/s²")]
        Radianps_2 = 0,
        ///<summary>Angular acceleration - deg/s²</summary>
        [PiUnit(eUnitType.AngularAcceleration, "deg/s²", 0.017453292519943295)]
        Degreeps_2 = 1,
        //Volume
        ///<summary>cubic metre</summary>
        [PiUnit(eUnitType.Volume, "m3")]
        Metre_3 = 0,
        ///<summary>litre</summary>
        [PiUnit(eUnitType.Volume, "l", 0.001)]
        Litre = 1,
        /// <summary>
        /// cc
        /// </summary>
        [PiUnit(eUnitType.Volume, "cc", 0.000001)]
        CC = 5,
        ///<summary>imperial gallon</summary>
        [PiUnit(eUnitType.Volume, "gal", 0.00454609)]
        Gallon = 2,
        ///<summary>US Gallon</summary>
        [PiUnit(eUnitType.Volume, "USgal", 0.003785411784)]
        USGallon = 3,
        ///<summary>US Pint</summary>
        [PiUnit(eUnitType.Volume, "USpint", 0.000473176473)]
        USPint = 4,
        ///<summary>
        /// Cubic inch
        /// </summary>
        [PiUnit(eUnitType.Volume, "in³", 0.000016387064)]
        CubicInch = 6,
        ///<summary>
        /// Cubic foot
        /// </summary>
        [PiUnit(eUnitType.Volume, "ft³", 0.02831684659199999)]
        CubicFoot = 7,
        //Length
        ///<summary>Inch</summary>
        [PiUnit(eUnitType.Length, "in", 0.0254)]
        Inch = 2,
        ///<summary>Meter</summary>
        [PiUnit(eUnitType.Length, "m")]
        Metre = 0,
        ///<summary>Centimeter</summary>
        [PiUnit(eUnitType.Length, "cm", 0.01)]
        Centimetre = 9,
        ///<summary>Millimeter</summary>
        [PiUnit(eUnitType.Length, "mm", 0.001)]
        Millimetre = 5,
        ///<summary>Micrometer</summary>
        [PiUnit(eUnitType.Length, "µm", 0.000001)]
        Micrometre = 8,
        ///<summary>mile</summary>
        [PiUnit(eUnitType.Length, "mile", 1609.344)]
        Mile = 3,
        ///<summary>kilometre</summary>
        [PiUnit(eUnitType.Length, "km", 1000)]
        Kilometre = 4,
        ///<summary>feet</summary>
        [PiUnit(eUnitType.Length, "ft", 0.30479999999999996)]
        Feet = 1,
        ///<summary>yard</summary>
        [PiUnit(eUnitType.Length, "yd", 0.9144)]
        Yard = 10,
        ///<summary>nautical mile</summary>
        [PiUnit(eUnitType.Length, "n.m.", 1852)]
        NauticalMile = 6,
        ///<summary>Fathom</summary>
        [PiUnit(eUnitType.Length, "fthm", 1.8288)]
        Fathom = 7,
        //Velocity
        ///<summary>Velocity - meter per second</summary>
        [PiUnit(eUnitType.Velocity, "m/s")]
        Mps = 0,
        ///<summary>Velocity - mile per hour</summary>
        [PiUnit(eUnitType.Velocity, "mph", 0.44704)]
        Mph = 1,
        ///<summary>Velocity - foot per second</summary>
        [PiUnit(eUnitType.Velocity, "fps", 0.30479999999999996)]
        Fps = 2,
        ///<summary>ft/min</summary>
        [PiUnit(eUnitType.Velocity, "ft/min", 0.0050799999999999994)]
        Fpm = 6,
        ///<summary>mm/sec</summary>
        [PiUnit(eUnitType.Velocity, "mm/s", 0.001)]
        MMps = 5,
        ///<summary>inch/sec</summary>
        [PiUnit(eUnitType.Velocity, "in/s", 0.0254)]
        Ips = 4,
        ///<summary>kilometre per hour</summary>
        [PiUnit(eUnitType.Velocity, "km/h", 0.2777777777777778)]
        Kph = 3,
        /// <summary>
        /// Knot 
        /// </summary>
        [PiUnit(eUnitType.Velocity, "KT", 0.5144444444444445)]
        Knot = 8,
        /// <summary>
        /// M
        /// </summary>
        [PiUnit(eUnitType.Velocity, "M", 331.5)]
        Mach = 7,
        //Acceleration
        ///<summary>meter per second ²</summary>
        [PiUnit(eUnitType.Acceleration, "m/s/s")]
        Mps_2 = 0,
        ///<summary>feet/second²</summary>
        [PiUnit(eUnitType.Acceleration, "fps²", 0.30479999999999996)]
        Fps_2 = 2,
        ///<summary>mm/sec²</summary>
        [PiUnit(eUnitType.Acceleration, "mm/sec²", 0.001)]
        MMps_2 = 3,
        ///<summary>standard gravity</summary>
        [PiUnit(eUnitType.Acceleration, "G", 9.80665)]
        g = 1,
        //Current
        ///<summary>Ampere</summary>
        [PiUnit(eUnitType.Current, "A")]
        Amp = 0,
        ///<summary>Microampere</summary>
        [PiUnit(eUnitType.Current, "µA", 0.000001)]
        Microamp = 2,
        ///<summary>Milliampere</summary>
        [PiUnit(eUnitType.Current, "mA", 0.001)]
        Milliamp = 1,
        //Voltage
        ///<summary>Volt</summary>
        [PiUnit(eUnitType.Voltage, "V")]
        Volt = 0,
        ///<summary>Millivolt</summary>
        [PiUnit(eUnitType.Voltage, "mV", 0.001)]
        Millivolt = 1,
        ///<summary>Microvolt</summary>
        [PiUnit(eUnitType.Voltage, "µV", 0.000001)]
        Microvolt = 2,
        ///<summary>kilovolt</summary>
        [PiUnit(eUnitType.Voltage, "kV", 1000)]
        Kilovolt = 3,
        //Mass
        ///<summary>Kilogram</summary>
        [PiUnit(eUnitType.Mass, "kg")]
        Kilogram = 0,
        ///<summary>milligram</summary>
        [PiUnit(eUnitType.Mass, "mg", 0.000001)]
        Milligram = 1,
        ///<summary>gram</summary>
        [PiUnit(eUnitType.Mass, "g", 0.001)]
        Gram = 3,
        ///<summary>pound</summary>
        [PiUnit(eUnitType.Mass, "lb", 0.453592370)]
        Pound = 2,
        ///<summary>long ton</summary>
        [PiUnit(eUnitType.Mass, "ton", 1016.0469088000001)]
        Ton = 5,
        ///<summary>tonne</summary>
        [PiUnit(eUnitType.Mass, "tonne", 1000)]
        Tonne = 4,
        ///<summary>US Ton</summary>
        [PiUnit(eUnitType.Mass, "USTon", 907.18474)]
        USTon = 6,
        //Force
        ///<summary>Newton</summary>
        [PiUnit(eUnitType.Force, "N")]
        Newton = 0,
        ///<summary>kilogram-force</summary>
        [PiUnit(eUnitType.Force, "kgf", 9.8065)]
        KilogramForce = 1,
        ///<summary>tonne-force</summary>
        [PiUnit(eUnitType.Force, "tonnef", 9806.65)]
        TonneForce = 3,
        ///<summary>ton-force</summary>
        [PiUnit(eUnitType.Force, "tonf", 9964.01641818352)]
        TonForce = 4,
        ///<summary>US ton-force</summary>
        [PiUnit(eUnitType.Force, "UStonf", 8896.443230521)]
        USTonForce = 5,
        ///<summary>Pound-force </summary>
        [PiUnit(eUnitType.Force, "lbf", 4.44822161526050)]
        PoundForce = 2,
        //Torque
        ///<summary>Newton metre</summary>
        [PiUnit(eUnitType.Torque, "Nm")]
        NewtonMetre = 0,
        ///<summary>kilogram-force metre</summary>
        [PiUnit(eUnitType.Torque, "kgfm", 9.8065)]
        KilogramForceMetre = 1,
        ///<summary>Poundal foot</summary>
        [PiUnit(eUnitType.Torque, "pdl ft", 0.04214011009380479)]
        PoundalFoot = 2,
        ///<summary>pound-force foot</summary>
        [PiUnit(eUnitType.Torque, "lbf ft", 1.3558179483314001)]
        PoundForceFoot = 3,
        //Pressure
        ///<summary>Pascal</summary>
        [PiUnit(eUnitType.Pressure, "Pa")]
        Pascal = 0,
        ///<summary>bar</summary>
        [PiUnit(eUnitType.Pressure, "bar", 100000)]
        Bar = 3,
        ///<summary>millibar</summary>
        [PiUnit(eUnitType.Pressure, "mbar", 100)]
        Millibar = 4,
        ///<summary>kilopascal</summary>
        [PiUnit(eUnitType.Pressure, "kPa", 1000)]
        KiloPascal = 5,
        ///<summary>megapascal</summary>
        [PiUnit(eUnitType.Pressure, "MPa", 1000000)]
        Megapascal = 7,
        ///<summary>Inches of mercury</summary>
        [PiUnit(eUnitType.Pressure, "inHg", 3386.389)]
        InHg = 2,
        ///<summary>Inches of water</summary>
        [PiUnit(eUnitType.Pressure, "inH20", 249.088916809810)]
        InH2O = 6,
        ///<summary>psi</summary>
        [PiUnit(eUnitType.Pressure, "psi", 6894.757293168361)]
        Psi = 1,
        //Time
        ///<summary>second</summary>
        [PiUnit(eUnitType.Time, "s")]
        Second = 0,
        ///<summary>Minute</summary>
        [PiUnit(eUnitType.Time, "min", 60)]
        Minute = 1,
        ///<summary>Microsecond</summary>
        [PiUnit(eUnitType.Time, "µs", 0.000001)]
        Microsecond = 3,
        ///<summary>Millisecond</summary>
        [PiUnit(eUnitType.Time, "ms", 0.001)]
        Millisecond = 4,
        ///<summary>Nanosecond</summary>
        [PiUnit(eUnitType.Time, "ns", 0.000000001)]
        Nanosecond = 5,
        ///<summary>Hour</summary>
        [PiUnit(eUnitType.Time, "hour", 3600)]
        Hour = 2,
        //Temperature
        ///<summary>Kelvin</summary>
        [PiUnit(eUnitType.Temperature, "K")]
        Kelvin = 0,
        ///<summary>Centigrade</summary>
        [PiUnit(eUnitType.Temperature, "C", 1, 273.15)]
        Centigrade = 1,
        ///<summary>Fahrenheit</summary>
        [PiUnit(eUnitType.Temperature, "F", 0.5555556, 255.372222)]
        Fahrenheit = 2,
        ///<summary>Kelvin</summary>
        [PiUnit(eUnitType.RelativeTemperature, "K")]
        DeltaKelvin = 0,
        ///<summary>Centigrade</summary>
        [PiUnit(eUnitType.RelativeTemperature, "C")]
        DeltaCentigrade = 1,
        ///<summary>F</summary>
        [PiUnit(eUnitType.RelativeTemperature, "F", 0.5555556, 0)]
        DeltaFahrenheit = 2,
        //Power
        ///<summary>Watt</summary>
        [PiUnit(eUnitType.Power, "W")]
        Watt = 0,
        ///<summary>kilowatt</summary>
        [PiUnit(eUnitType.Power, "kW", 1000)]
        Kilowatt = 1,
        ///<summary>Horse Power</summary>
        [PiUnit(eUnitType.Power, "hp", 745.7)]
        Horsepower = 2,
        ///<summary>pdl ft/s</summary>
        [PiUnit(eUnitType.Power, "ft pdl/s", 0.04214011009380479)]
        FootPoundalPerSecond = 3,
        ///<summary>calorie per second</summary>
        [PiUnit(eUnitType.Power, "cal/s", 4.1868)]
        CaloriePerSecond = 4,
        ///<summary>kilocalorie per second</summary>
        [PiUnit(eUnitType.Power, "kcal/s", 4186.8)]
        KilocaloriePerSecond = 5,
        //Energy
        ///<summary>J</summary>
        [PiUnit(eUnitType.Energy, "J")]
        Joule = 0,
        ///<summary>kWh</summary>
        [PiUnit(eUnitType.Energy, "kWh", 3.6 * 1000000)]
        KilowattHour = 1,
        ///<summary>pdl ft</summary>
        [PiUnit(eUnitType.Energy, "ft pdl", 0.04214011009380479)]
        FootPoundal = 2,
        ///<summary>calorie</summary>
        [PiUnit(eUnitType.Energy, "cal", 4.1868)]
        Calorie = 3,
        ///<summary>kilocalorie</summary>
        [PiUnit(eUnitType.Energy, "kcal", 4186.8)]
        Kilocalorie = 4,
        //UnixTime
        ///<summary>second</summary>
        [PiUnit(eUnitType.UnixTime, "sec")]
        UnixSeconds = 0,
        //Resistance
        ///<summary>Ohm</summary>
        [PiUnit(eUnitType.Resistance, "ohm")]
        Ohm = 0,
        ///<summary>kiloOhm</summary>
        [PiUnit(eUnitType.Resistance, "kiloohm", 1000)]
        KiloOhm = 2,
        ///<summary>megaOhm</summary>
        [PiUnit(eUnitType.Resistance, "megaohm", 1000000)]
        MegaOhm = 1,
        ///<summary>milliOhm</summary>
        [PiUnit(eUnitType.Resistance, "milliohm", 0.001)]
        MilliOhm = 3,
        //Frequency
        ///<summary>Hertz</summary>
        [PiUnit(eUnitType.Frequency, "Hz")]
        Hertz = 0,
        ///<summary>KiloHertz</summary>
        [PiUnit(eUnitType.Frequency, "KHz", 1000)]
        KiloHertz = 2,
        ///<summary>MegaHertz</summary>
        [PiUnit(eUnitType.Frequency, "MHz", 1000000)]
        MegaHertz = 1,
        //Fuel Consumption
        ///<summary>m/m³</summary>
        [PiUnit(eUnitType.FuelConsumption, "m/m³")]
        MetrePerCubicMetre = 0,
        ///<summary>USMpg</summary>
        [PiUnit(eUnitType.FuelConsumption, "mpg", 425143.70743027196)]
        USMpg = 1,
        ///<summary>Kilometer per litre</summary>
        [PiUnit(eUnitType.FuelConsumption, "km/l", 1000000)]
        KilometrePerLitre = 2,
        ///<summary>Miles per gallon (UK)</summary>
        [PiUnit(eUnitType.FuelConsumption, "mpg (UK)", 354006.1899346471)]
        Mpg = 3,
        //Unit One
        ///<summary>pp1</summary>
        [PiUnit(eUnitType.UnitOne, "pp1")]
        PartsPerOne = 0,
        ///<summary>%</summary>
        [PiUnit(eUnitType.UnitOne, "%", 0.01)]
        Percent = 1,
        ///<summary>ppm</summary>
        [PiUnit(eUnitType.UnitOne, "ppm", 0.000001)]
        PartsPerMillion = 2,
    }
}
