/*
 * Defines a SQL Server user-defined complex number type that holds real and imaginary SqlDouble
 * parts, and the whole value counts as null whenever its real part is null. Values come from
 * Parse, which reads text such as "1.5:-2i", or from the mutators. Every write path recomputes a
 * cached hash, and Equals uses that hash as a quick mismatch check before it compares the parts.
 */
using System;
using Microsoft.SqlServer.Server;
using System.Data.SqlTypes;
using System.Text.RegularExpressions;

[Serializable]
[SqlUserDefinedType(
    Format.Native,
    IsByteOrdered = true,
    IsFixedLength = true)]
public struct ComplexNumber : INullable
{
    /// <summary>
    /// The null state of the whole value is the null state of this field, so the default struct,
    /// whose SqlDouble fields start null, is Null.
    /// </summary>
    private SqlDouble _realpart;
    private SqlDouble _imagpart;
    /// <summary>
    /// Holds the sum of the two parts' hashes and is refreshed only by setHashCode, so any path
    /// that writes the parts directly must call it afterwards or Equals may reject equal values.
    /// </summary>
    private int hashCode;

    public SqlBoolean IsNullable
    {
        get
        {
            return SqlBoolean.True;
        }
    }

    public static ComplexNumber Null
    {
        get { return new ComplexNumber(); }
    }

    private void setToNull()
    {
        _realpart = SqlDouble.Null;
        _imagpart = SqlDouble.Null;
    }

    public SqlDouble realpart
    {
        get { return _realpart; }
        set
        {
            // Assigning null to either part nulls both, so a value never has one null part and one
            // set part.
            if (value.IsNull)
            {
                setToNull();
            }
            else
            {
                _realpart = value;
            }
            setHashCode();
        }
    }

    public SqlDouble imagpart
    {
        get { return _imagpart; }
        set
        {
            if (value.IsNull)
            {
                setToNull();
            }
            else
            {
                _imagpart = value;
            }
            setHashCode();
        }
    }

    public bool IsNull
    {
        get { return _realpart.IsNull; }
    }

    public override string ToString()
    {
        if (IsNull)
            return "Null";
        else
            return String.Format("{0}:{1}i", _realpart, _imagpart);
    }

    public static ComplexNumber Parse(SqlString s)
    {
        if (s.IsNull) return Null;
        if (s.Value == "Null")
        {
            return Null;
        }
        // Matches an optional minus sign, then either digits with an optional fraction or a
        // fraction that starts with a dot; exponent forms are not accepted.
        string dubPattern = @"-?([0-9]+(\.[0-9]*)?|\.[0-9]+)";
        // The named groups let the two numbers be pulled out below; "1.5:-2i" yields real "1.5"
        // and imag "-2".
        Regex r = new Regex(@"(?<real>" + dubPattern + "):(?<imag>" + dubPattern + ")i");
        if (!r.IsMatch(s.Value))
        {
            throw new ApplicationException("bad format", null);
        }
        Match m = r.Match(s.Value);
        ComplexNumber ValueToReturn = new ComplexNumber();
        ValueToReturn._realpart = double.Parse(m.Result("${real}"));
        ValueToReturn._imagpart = double.Parse(m.Result("${imag}"));
        ValueToReturn.setHashCode();
        return ValueToReturn;
    }

    public override bool Equals(object ct)
    {
        bool ValueToReturn = false;
        // Accepts either another complex value or its text form; the text is parsed first, so bad
        // text throws here instead of returning false.
        if (ct is ComplexNumber || ct is SqlString)
        {
            ComplexNumber toCompareTo;
            if (ct is SqlString)
            {
                toCompareTo = Parse((SqlString)ct);
            }
            else
            {
                toCompareTo = (ComplexNumber)ct;
            }
            if (!toCompareTo.IsNull)
            {
                // Different cached hashes prove the values differ, so the part comparison is
                // skipped.
                if (toCompareTo.GetHashCode() == GetHashCode())
                {
                    ValueToReturn = (toCompareTo.imagpart == _imagpart && toCompareTo.realpart == _realpart).Value;
                }
            }
        }
        return ValueToReturn;
    }

    private void setHashCode()
    {
        hashCode = realpart.GetHashCode() + imagpart.GetHashCode();
    }

    public override int GetHashCode()
    {
        return hashCode;
    }

    [SqlMethod(IsMutator = true, OnNullCall = false)]
    public void SetValue(SqlDouble r, SqlDouble i)
    {
        // Null parts are refused here rather than turning the value null; SetNull is the way to do
        // that.
        if (r.IsNull || i.IsNull)
        {
            throw new ApplicationException("parts of complex number may not be null");
        }
        _realpart = r;
        _imagpart = i;
        setHashCode();
    }

    [SqlMethod(IsMutator = true, OnNullCall = false)]
    public void SetNull()
    {
        setToNull();
        setHashCode();
    }
}
