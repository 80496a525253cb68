/*
 * Temperature conversions among Celsius, Fahrenheit and Kelvin; the two Kelvin–Fahrenheit methods
 * go through Celsius rather than using their own formula.
 */
namespace PQView.DSP
{
    public class Conversion
    {
        public Conversion() { }
        public static double CelsiusToFahrenheit(double Celsius)
        {
            return 1.8 * Celsius + 32.0;
        }

        public static double FahrenheitToCelsius(double Fahrenheit)
        {
            // 0.5555… is 5/9, the inverse of the 1.8 factor in CelsiusToFahrenheit; 212 °F gives
            // 180 × 5/9 = 100 °C.
            return (Fahrenheit - 32) * 0.5555555555555555556;
        }

        public static double CelsiusToKelvin(double Celsius)
        {
            return Celsius + 273.15;
        }

        public static double KelvinToFahrenheit(double Kelvin)
        {
            return CelsiusToFahrenheit(KelvinToCelsius(Kelvin));
        }

        public static double FahrenheitToKelvin(double Fahrenheit)
        {
            return CelsiusToKelvin(FahrenheitToCelsius(Fahrenheit));
        }

        public static double KelvinToCelsius(double Kelvin)
        {
            return Kelvin - 273.15;
        }
    }
}
