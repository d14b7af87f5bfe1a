// Stand-in (stubs/): engineering units of the MDT500 stand-in's sensors. Unit codes restart at 0
// in each family (pressure 0-33, temperature 0-4), as the MSP unit byte does.
using System;

namespace Mdt500StandIn
{
    enum Family { Pressure, Temperature }

    static class Units
    {
        const double G = 9.80665, Psi = 6894.757293168;
        const double Water20C = 998.2071, Water4C = 999.972, Water60F = 999.0122, Mercury0C = 13595.1;

        // Pascal per unit, in pressure code order.
        static readonly double[] PaPer =
        {
            Psi,
            Water20C * G * 0.0254, Water4C * G * 0.0254, Water60F * G * 0.0254,
            Water20C * G * 0.3048, Water4C * G * 0.3048, Water60F * G * 0.3048,
            Water20C * G * 0.001, Water4C * G * 0.001, Water60F * G * 0.001,
            Water20C * G * 0.01, Water4C * G * 0.01, Water60F * G * 0.01,
            Water20C * G, Water4C * G, Water60F * G,
            Mercury0C * G * 0.0254, Mercury0C * G, Mercury0C * G * 0.01, Mercury0C * G * 0.001,
            101325.0 / 760, 98066.5, G, 1, 100, 1000, 1e6, 1e5, 100, 101325,
            Psi / 16, Psi / 144, Psi, Psi
        };

        static readonly string[] PressureText =
        {
            "psi", "inW20C", "inW4C", "inW60F", "ftW20C", "ftW4C", "ftW60F", "mmW20C", "mmW4C", "mmW60F",
            "cmW20C", "cmW4C", "cmW60F", "mW20C", "mW4C", "mW60F", "inHg0C", "mHg0C", "cmHg0C", "mmHg0C",
            "torr", "kg/cm2", "kg/m2", "Pa", "hPa", "kPa", "MPa", "bar", "mbar", "atm", "oz/in2", "lb/ft2",
            "user1", "user2"
        };

        static readonly string[] TemperatureText = { "degF", "degC", "K", "degR", "ohm" };

        public static bool Valid(Family f, int unit)
        {
            return unit >= 0 && unit < (f == Family.Pressure ? PaPer.Length : TemperatureText.Length);
        }

        public static string Text(Family f, int unit)
        {
            return f == Family.Pressure ? PressureText[unit] : TemperatureText[unit];
        }

        // Pressure to pascal, temperature to degrees Celsius (an RTD reads as a Pt100 in ohms).
        static double ToBase(Family f, int unit, double v)
        {
            if (f == Family.Pressure) return v * PaPer[unit];
            switch (unit)
            {
                case 0: return (v - 32) / 1.8;
                case 2: return v - 273.15;
                case 3: return (v - 491.67) / 1.8;
                case 4: return (v - 100) / 0.385;
                default: return v;
            }
        }

        static double FromBase(Family f, int unit, double v)
        {
            if (f == Family.Pressure) return v / PaPer[unit];
            switch (unit)
            {
                case 0: return v * 1.8 + 32;
                case 2: return v + 273.15;
                case 3: return v * 1.8 + 491.67;
                case 4: return v * 0.385 + 100;
                default: return v;
            }
        }

        public static double Convert(Family f, int from, int to, double v)
        {
            return FromBase(f, to, ToBase(f, from, v));
        }

        /// <summary>Slope from one unit to another: how much a reading in 'to' moves per 'from'.</summary>
        public static double Coefficient(Family f, int from, int to)
        {
            return Convert(f, from, to, 1) - Convert(f, from, to, 0);
        }

        /// <summary>Digits shown after the point for a full scale given in that unit.</summary>
        public static byte Lod(double fullScale)
        {
            int digits = 5 - (int)Math.Floor(Math.Log10(Math.Max(Math.Abs(fullScale), 1e-9)));
            return (byte)Math.Max(0, Math.Min(6, digits));
        }
    }
}
