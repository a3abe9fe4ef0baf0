namespace MetricFunctions
{
    /// <summary>
    /// Temperature related helper functions
    /// </summary>
    public class TempFunctions
    {
        /// <summary>
        /// Adds the raw inputs first and converts only the sum, so with convert set the result is
        /// the Celsius value of the combined Fahrenheit reading.
        /// </summary>
        public static double AddTemp(double x, double y, bool convert)
        {
            if (convert)
                return MetricConverter.FahrenheitToCentigrade(x + y).Value;
            else
                return x + y;
        }

        /// <summary>
        /// Converts each reading before subtracting, so with convert set the result is the
        /// difference x minus y in Celsius degrees, with no 32 degree offset.
        /// </summary>
        public static double SubtractTemp(double x, double y, bool convert)
        {
            if (convert)
                return MetricConverter.FahrenheitToCentigrade(x).Value - MetricConverter.FahrenheitToCentigrade(y).Value;
            else
                return x - y;
        }       
    }
}
