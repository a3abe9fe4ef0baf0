/*
 * Adds an increment to a SqlDouble temperature and hands results back through ref or out
 * parameters, converting the sum to centigrade where two results are returned.
 */
using System.Data.Sql;
using System.Data.SqlTypes;

namespace MetricFunctions
{
    public class MetricProcs
    {
        public static void AddToTemp(ref SqlDouble thetemp, SqlDouble theadder)
        {
            thetemp += theadder;
        }

        public static void AddAndReturnBoth(SqlDouble thetemp, SqlDouble theadder, ref SqlDouble result_f, ref SqlDouble result_c)
        {
            result_f = thetemp + theadder;
            // Converts the sum, not the input temperature: 200 plus 12 gives 212, then 100.
            result_c = MetricConverter.FahrenheitToCentigrade(result_f);
        }

        public static void AddAndReturnBothOut(SqlDouble thetemp, SqlDouble theadder, out SqlDouble result_f, out SqlDouble result_c)
        {
            result_f = thetemp + theadder;
            result_c = MetricConverter.FahrenheitToCentigrade(result_f);
        }
    }
}
