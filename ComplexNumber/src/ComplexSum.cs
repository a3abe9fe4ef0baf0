/*
 * Sums complex values as a SQL Server user-defined aggregate by adding real and imaginary parts
 * separately. Init starts the total at zero, Accumulate adds each row, Merge folds in partial
 * totals, and Terminate returns the result.
 */
using System;
using Microsoft.SqlServer.Server;
using System.Data.SqlTypes;
using System.Runtime.InteropServices;

[Serializable]
[StructLayout(LayoutKind.Sequential)]
[SqlUserDefinedAggregate(
    Format.Native,
    IsInvariantToDuplicates = false,
    IsInvariantToNulls = true,
    IsInvariantToOrder = true)]
public class ComplexSum
{
    private ComplexNumber result = ComplexNumber.Null;

    public void Init()
    {
        result.realpart = 0d;
        result.imagpart = 0d;
    }

    public void Accumulate(ComplexNumber next)
    {
        // Null rows are skipped, so 1:2i, null and 3:-1i sum to 4:1i.
        if (next.IsNull) return;

        result.realpart += next.realpart;
        result.imagpart += next.imagpart;
    }

    public void Merge(ComplexSum other)
    {
        result.realpart += other.result.realpart;
        result.imagpart += other.result.imagpart;
    }

    public ComplexNumber Terminate()
    {
        return result;
    }
}
