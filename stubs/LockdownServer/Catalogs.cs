// Stand-in for the site's SQL Server: the catalogs, one SQLite file each in the data folder.
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace LockdownServer;

public class SqlError : Exception
{
    public readonly int Number;
    public SqlError(int number, string message) : base(message) { Number = number; }
}

public static class Catalogs
{
    private static readonly object Lock = new object();

    public static string FileOf(string catalog) => Path.Combine(Program.DataFolder, catalog + ".db");

    /// <summary>Makes each seeded catalog that is not there yet, and an empty master.</summary>
    public static void Prepare()
    {
        Directory.CreateDirectory(Program.DataFolder);
        string here = AppContext.BaseDirectory;
        foreach (string seed in Directory.GetFiles(here, "seed-*.sql"))
        {
            string catalog = Path.GetFileNameWithoutExtension(seed).Substring("seed-".Length);
            if (File.Exists(FileOf(catalog))) continue;
            string schema = Path.Combine(here, "schema-" + catalog + ".sql");
            if (!File.Exists(schema)) schema = Path.Combine(here, "schema-" + catalog.TrimEnd("0123456789".ToCharArray()) + ".sql");
            using SqliteConnection c = Open(catalog, create: true);
            using SqliteCommand cmd = c.CreateCommand();
            // Text compares without regard to case, as under SQL Server's default collation.
            cmd.CommandText = Regex.Replace(File.ReadAllText(schema), @"\b(nvarchar|nchar)\(\d+\)", "$0 COLLATE NOCASE") + "\n" + File.ReadAllText(seed);
            cmd.ExecuteNonQuery();
        }
        if (!File.Exists(FileOf("master"))) Open("master", create: true).Dispose();
    }

    public static SqliteConnection Open(string catalog, bool create = false)
    {
        if (!create && !File.Exists(FileOf(catalog)))
            throw new SqlError(4060, "Cannot open database \"" + catalog + "\" requested by the login. The login failed.");
        SqliteConnection c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = FileOf(catalog), Pooling = false }.ToString());
        c.Open();
        // datetime columns are declared COLLATE TSQLDATE: they compare as dates, whatever text they hold.
        c.CreateCollation("TSQLDATE", (a, b) =>
            ParseDate(a) is DateTime x && ParseDate(b) is DateTime y ? x.CompareTo(y) : string.CompareOrdinal(a, b));
        return c;
    }

    public static DateTime? ParseDate(string text)
    {
        if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime d)) return d;
        if (DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out d)) return d;
        return null;
    }

    /// <summary>BACKUP DATABASE: a copy of the catalog's file at the path.</summary>
    public static void Backup(string catalog, string path)
    {
        lock (Lock)
        {
            using SqliteConnection c = Open(catalog);
            // SQL Server's BACKUP DATABASE appends to an existing backup file by default; this
            // stub deletes the file and writes a fresh copy.
            if (File.Exists(path)) File.Delete(path);
            using SqliteCommand cmd = c.CreateCommand();
            cmd.CommandText = "VACUUM INTO $path";
            cmd.Parameters.AddWithValue("$path", path);
            cmd.ExecuteNonQuery();
        }
    }

    public static void Drop(string catalog, string current)
    {
        lock (Lock)
        {
            // SQL Server refuses to drop a database that any session is using; this stub refuses
            // only the caller's current catalog.
            if (catalog.Equals(current, StringComparison.OrdinalIgnoreCase))
                throw new SqlError(3702, "Cannot drop database \"" + catalog + "\" because it is currently in use.");
            if (!File.Exists(FileOf(catalog)))
                throw new SqlError(3701, "Cannot drop the database '" + catalog + "', because it does not exist or you do not have permission.");
            SqliteConnection.ClearAllPools();
            File.Delete(FileOf(catalog));
        }
    }

    /// <summary>sp_attach_db: the file becomes the catalog's file.</summary>
    public static void Attach(string catalog, string file)
    {
        lock (Lock)
        {
            if (File.Exists(FileOf(catalog)))
                throw new SqlError(1801, "Database '" + catalog + "' already exists. Choose a different database name.");
            if (!File.Exists(file))
                throw new SqlError(5120, "Unable to open the physical file \"" + file + "\".");
            // SQL Server's sp_attach_db uses the given file in place; this stub copies it, so
            // later changes never reach that file.
            File.Copy(file, FileOf(catalog));
        }
    }

    /// <summary>sp_detach_db: the catalog leaves the server; its file stays on disk as &lt;catalog&gt;.mdf.</summary>
    public static void Detach(string catalog)
    {
        lock (Lock)
        {
            if (!File.Exists(FileOf(catalog)))
                throw new SqlError(15010, "The database '" + catalog + "' does not exist.");
            SqliteConnection.ClearAllPools();
            File.Move(FileOf(catalog), Path.Combine(Program.DataFolder, catalog + ".mdf"), true);
        }
    }
}
