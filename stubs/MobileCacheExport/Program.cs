// Stand-in for MobileCacheExport.exe, the program that turns the Windows map export's tables into the
// handheld's mobile cache (not in the sources). "MobileCacheExport <folder>": the folder holds the
// template (its <wkid>.nav names the cache file, "Cache=", and the spatial reference, "Wkid=") and the
// export's temp.sqlite, one table of features (shape record, COULEUR, ident) for each layer of the
// template. The cache is written as SQLite: a Layers table (name, shape type, feature count and extent
// read from the shape records) and the layers' features. Errors go to stderr with exit code 1.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;

internal static class Program
{
    private static int Main(string[] args)
    {
        try
        {
            var folder = args.Length == 1 ? args[0] : throw new ArgumentException("Usage: MobileCacheExport <folder>");
            var nav = Directory.GetFiles(folder, "*.nav").SingleOrDefault() ?? throw new FileNotFoundException("No template .nav file in " + folder);
            var settings = File.ReadAllLines(nav).Select(l => l.Split(new[] { '=' }, 2)).Where(p => p.Length == 2).ToDictionary(p => p[0].Trim(), p => p[1].Trim());
            var source = Path.Combine(folder, "temp.sqlite");
            if (!File.Exists(source)) throw new FileNotFoundException("No exported tables: " + source);
            var cache = Path.Combine(folder, settings["Cache"]);
            if (File.Exists(cache)) File.Delete(cache);

            using (var input = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = source }.ConnectionString).OpenAndReturn())
            using (var output = new SQLiteConnection(new SQLiteConnectionStringBuilder { DataSource = cache }.ConnectionString).OpenAndReturn())
            using (var transaction = output.BeginTransaction())
            {
                Execute(output, "CREATE TABLE Layers (name TEXT PRIMARY KEY, wkid INTEGER, shape_type INTEGER, feature_count INTEGER, xmin REAL, ymin REAL, xmax REAL, ymax REAL)");
                var tables = new List<string>();
                using (var command = new SQLiteCommand("SELECT name FROM sqlite_master WHERE type = 'table'", input))
                using (var reader = command.ExecuteReader())
                    while (reader.Read()) tables.Add(reader.GetString(0));
                foreach (var table in tables)
                {
                    Execute(output, $"CREATE TABLE \"{table}\" (shape BLOB, COULEUR TEXT, ident TEXT)");
                    int type = 0, count = 0;
                    double xmin = double.MaxValue, ymin = double.MaxValue, xmax = double.MinValue, ymax = double.MinValue;
                    using (var command = new SQLiteCommand($"SELECT geometry, COULEUR, ident FROM \"{table}\"", input))
                    using (var reader = command.ExecuteReader())
                        while (reader.Read())
                        {
                            var shape = (byte[])reader[0];
                            type = BitConverter.ToInt32(shape, 0);
                            var box = type == 1 ? new[] { 4, 12, 4, 12 } : new[] { 4, 12, 20, 28 };
                            xmin = Math.Min(xmin, BitConverter.ToDouble(shape, box[0])); ymin = Math.Min(ymin, BitConverter.ToDouble(shape, box[1]));
                            xmax = Math.Max(xmax, BitConverter.ToDouble(shape, box[2])); ymax = Math.Max(ymax, BitConverter.ToDouble(shape, box[3]));
                            Execute(output, $"INSERT INTO \"{table}\" (shape, COULEUR, ident) VALUES (@shape, @couleur, @ident)", ("@shape", shape), ("@couleur", reader[1]), ("@ident", reader[2]));
                            count++;
                        }
                    Execute(output, "INSERT INTO Layers VALUES (@name, @wkid, @type, @count, @xmin, @ymin, @xmax, @ymax)",
                            ("@name", table), ("@wkid", settings.TryGetValue("Wkid", out var wkid) ? wkid : null), ("@type", type), ("@count", count),
                            ("@xmin", count == 0 ? (object)null : xmin), ("@ymin", count == 0 ? (object)null : ymin), ("@xmax", count == 0 ? (object)null : xmax), ("@ymax", count == 0 ? (object)null : ymax));
                    Console.WriteLine(table + ": " + count);
                }
                transaction.Commit();
            }
            return 0;
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine(ex.Message);
            return 1;
        }
    }

    private static void Execute(SQLiteConnection connection, string sql, params (string, object)[] parameters)
    {
        using (var command = new SQLiteCommand(sql, connection))
        {
            foreach (var (name, value) in parameters) command.Parameters.AddWithValue(name, value ?? DBNull.Value);
            command.ExecuteNonQuery();
        }
    }
}
