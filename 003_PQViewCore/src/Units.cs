namespace PQView.Core
{
    // Units the preferences select ([Units] section, stored as the integer value). The values
    // not named below mean percent (voltage, frequency) or seconds (time). The callers name only
    // voltage, frequency and time units; the others hold the plain units of their kind, and the
    // date units none.

    public enum UnitsVoltage
    {
        Percent = 0,
        Volts = 1,
        PerUnit = 2,
        Volts120Base = 3,
        Volts208Base = 4,
        Kilovolts = 5,
        Millivolts = 6
    }

    public enum UnitsFrequency
    {
        Percent = 0,
        Hz = 1,
        PU = 2,
        MilliHz = 3
    }

    public enum UnitsTime
    {
        Seconds = 0,
        Cycles = 1,
        Degrees = 2,
        Ticks = 3,
        Milliseconds = 4,
        Minutes = 5,
        Hours = 6
    }

    public enum UnitsCurrent
    {
        Amps = 0,
        Kiloamps = 1
    }

    public enum UnitsPower
    {
        Watts = 0,
        Kilowatts = 1,
        Megawatts = 2
    }

    public enum UnitsAngle
    {
        Degrees = 0,
        Radians = 1
    }

    public enum UnitsDate { }

    public enum UnitsTemperature
    {
        Celsius = 0,
        Fahrenheit = 1,
        Kelvin = 2
    }

    public enum UnitsImpedance
    {
        Ohms = 0,
        PerUnit = 1
    }
}
