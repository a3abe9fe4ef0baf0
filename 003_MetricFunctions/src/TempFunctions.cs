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
        /// Subtracts before converting, so the Celsius result reflects the Fahrenheit difference x
        /// minus y.
        /// </summary>
        public static double SubtractTemp(double x, double y, bool convert)
        {
            if (convert)
                return MetricConverter.FahrenheitToCentigrade(x - y).Value;
            else
                return x - y;
        }       
    }
}
