// Reads statements from standard input, one a line, and hands each to the SQL Server stand-in,
// which holds the pubs tables and the assemblies of the four parts.
var host = new SqlServer.Host(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "pubs.sql")),
    typeof(ComplexNumber).Assembly, typeof(Provider.PubsProcs).Assembly,
    typeof(MetricFunctions.TempFunctions).Assembly, typeof(MetricFunctions.MetricConverter).Assembly);
string line;
while ((line = Console.ReadLine()) != null)
{
    if (line.Trim().Length == 0) continue;
    try
    {
        host.Execute(line);
    }
    catch (Exception e)
    {
        Console.WriteLine(e.Message);
    }
}
