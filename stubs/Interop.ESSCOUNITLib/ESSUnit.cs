// Stand-in for the ESS units engine (COM server ESSCOUNITLib.ESSUnit): unit classes with their
// menus and conversions. The engine's data files (unit references, systems, class descriptions,
// menus) can't be had, so the Load* calls take their paths only and the classes are this small
// SI-based table; the first unit of each class is its internal (SI) unit.
using System;
using System.Collections.Generic;

namespace ESSCOUNITLib
{
    public class ESSUnit
    {
        class UnitClass
        {
            public string Name;
            public List<string> Units = new List<string>();
            public Dictionary<string, double[]> Factors = new Dictionary<string, double[]>();

            public UnitClass Add(string unit, double factor, double offset = 0)
            {
                Units.Add(unit);
                Factors[unit] = new[] { factor, offset };
                return this;
            }
        }

        readonly List<UnitClass> m_classes = new List<UnitClass>();

        public ESSUnit()
        {
            m_classes.Add(New("Length").Add("m", 1).Add("mm", 0.001).Add("cm", 0.01).Add("km", 1000).Add("in", 0.0254).Add("ft", 0.3048).Add("yd", 0.9144).Add("mi", 1609.344));
            m_classes.Add(New("Area").Add("m2", 1).Add("mm2", 1e-6).Add("cm2", 1e-4).Add("km2", 1e6).Add("in2", 0.00064516).Add("ft2", 0.09290304));
            m_classes.Add(New("Volume").Add("m3", 1).Add("l", 0.001).Add("cm3", 1e-6).Add("ft3", 0.028316846592).Add("gal", 0.003785411784));
            m_classes.Add(New("Mass").Add("kg", 1).Add("g", 0.001).Add("t", 1000).Add("lb", 0.45359237).Add("oz", 0.028349523125));
            m_classes.Add(New("Time").Add("s", 1).Add("min", 60).Add("h", 3600).Add("d", 86400));
            m_classes.Add(New("Temperature").Add("K", 1).Add("C", 1, 273.15).Add("F", 5.0 / 9.0, 459.67 * 5.0 / 9.0));
            m_classes.Add(New("Force").Add("N", 1).Add("kN", 1000).Add("lbf", 4.4482216152605));
            m_classes.Add(New("Pressure").Add("Pa", 1).Add("kPa", 1000).Add("MPa", 1e6).Add("bar", 1e5).Add("psi", 6894.757293168));
        }

        static UnitClass New(string name)
        {
            return new UnitClass { Name = name };
        }

        public void Initialise(string unitReferenceFile) { }
        public void LoadInternalSystem(string file) { }
        public void LoadUserSystem(string file, bool replace) { }
        public void LoadClassDescriptions(string file) { }
        public void LoadUnitsMenus(string file) { }

        public int NumberOfClasses
        {
            get { return m_classes.Count; }
        }

        public string ClassName(long classIndex)
        {
            return m_classes[(int)classIndex].Name;
        }

        /// <summary>Index of the class; -1 when there is none of that name.</summary>
        public long ClassIndex(string className)
        {
            return m_classes.FindIndex(c => string.Equals(c.Name, className, StringComparison.OrdinalIgnoreCase));
        }

        public long NumberOfUnitsInMenu(long classIndex)
        {
            return classIndex < 0 || classIndex >= m_classes.Count ? 0 : m_classes[(int)classIndex].Units.Count;
        }

        public string MenuUnit(long classIndex, long unitIndex)
        {
            return m_classes[(int)classIndex].Units[(int)unitIndex];
        }

        public string InternalUnits(string className)
        {
            return m_classes[(int)ClassIndex(className)].Units[0];
        }

        /// <summary>The value in the other unit; both units must be of one class.</summary>
        public double Convert(double value, string fromUnit, string toUnit, int flags)
        {
            foreach (UnitClass unitClass in m_classes)
            {
                double[] from, to;
                if (unitClass.Factors.TryGetValue(fromUnit, out from) && unitClass.Factors.TryGetValue(toUnit, out to))
                    return (value * from[0] + from[1] - to[1]) / to[0];
            }
            throw new ArgumentException("Units " + fromUnit + " and " + toUnit + " cannot be converted into each other");
        }
    }
}
