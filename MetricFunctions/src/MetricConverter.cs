/*
 * Converts temperatures, distances and weights between imperial and metric units on SQL Server
 * nullable types; each pair of inverse conversions shares one factor, multiplying one way and
 * dividing the other.
 */
using System.Data.Sql;
using System.Data.SqlTypes;
using Microsoft.SqlServer.Server;

namespace MetricFunctions
{
    public class MetricConverter
    {
        const double KilometersPerMile = 1.609347;
        const double KilogramsPerPound = 0.4535924;

        public static SqlDecimal FahrenheitToCentigradeDec(SqlDecimal v)
        {
            // Subtracts the offset before scaling, on SqlDecimal: 212 gives 180, then 20, then
            // 100.
            return (v - 32) / 9 * 5;
        }

        [Microsoft.SqlServer.Server.SqlFunction(DataAccess = DataAccessKind.None, IsDeterministic = true, IsPrecise = true)]
        public static SqlDouble FahrenheitToCentigrade(SqlDouble v)
        {
            // A null input yields null, as the other conversions pass null through.
            if (v.IsNull) return SqlDouble.Null;
            return (v - 32) / 9 * 5;
        }

        public static SqlDouble CentigradeToFahrenheit(SqlDouble v)
        {
            // Inverse of the centigrade conversion: 100 gives 900, then 180, then 212.
            return v * 9 / 5 + 32;
        }

        public static SqlDouble MilesToKilometers(SqlDouble v)
        {
            // 10 miles gives 16.09347; a null input stays null through the multiplication.
            return v * KilometersPerMile;
        }

        public static SqlDouble KilometersToMiles(SqlDouble v)
        {
            return v / KilometersPerMile;
        }

        public static SqlDouble PoundsToKilograms(SqlDouble v)
        {
            return v * KilogramsPerPound;
        }

        public static SqlDouble KilogramsToPounds(SqlDouble v)
        {
            return v / KilogramsPerPound;
        }
    }
}
