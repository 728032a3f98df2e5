/*
 * Runs one command-line operation on a database of the connected device and reports it on the
 * console, returning 0 on success, 2 for bad arguments and 1 when anything throws. The repair
 * command drives SqlCeEngine over a Pipe of its own. Every other command opens a SqlCeConnection
 * from the DB argument, wraps the third argument in a SqlCeTable and dispatches on the first. A
 * failure at any step prints as the exception's type name and message.
 */
using System;
using Dallerex.DesktopSqlCe;

// Does a caller's part on a database of the device (DESKTOPSQLCE_DEVICE names the folder that
// plays it; DB is a device path such as \farm.sdf).
class Program
{
    const string Usage =
        "usage: schema DB TABLE | rename DB TABLE NEWNAME | rename-index DB TABLE INDEX NEWNAME\n" +
        "     | open DB TABLE [INDEX] | repair SOURCE DEST | sql DB STATEMENT";

    static int Main(string[] args)
    {
        if (args.Length < 3)
        {
            Console.Error.WriteLine(Usage);
            return 2;
        }
        try
        {
            if (args[0] == "repair")
            {
                Pipe pipe = new Pipe();
                pipe.Open();
                // Repair takes two device paths and is given only the connected pipe, not a
                // database. RecoverCorruptedRows is chosen here over DeleteCorruptedRows.
                new SqlCeEngine(pipe).Repair(args[1], args[2], SqlCeRepairOption.RecoverCorruptedRows);
                pipe.Close();
                Console.WriteLine("Repaired " + args[1] + " into " + args[2]);
                return 0;
            }

            SqlCeConnection conn = new SqlCeConnection();
            conn.ConnectionString = "Data source=" + args[1];
            conn.Open();
            SqlCeTable table = new SqlCeTable(conn.Database, args[2]);
            switch (args[0])
            {
                case "schema":
                    PrintSchema(table);
                    break;
                case "rename":
                    table.Name = args[3];
                    Console.WriteLine("Table renamed to " + table.Name);
                    break;
                case "rename-index":
                    // The schema is loaded before Indexes is searched. The name lookup ignores
                    // case, and an unknown name throws ArgumentOutOfRangeException, which the
                    // catch below prints.
                    table.LoadSchema();
                    SqlCeIndex index = table.Indexes[args[3]];
                    index.Name = args[4];
                    Console.WriteLine("Index renamed to " + index.Name);
                    break;
                case "open":
                    SqlCeRowset rowset = args.Length > 3 ? table.Open(args[3]) : table.Open();
                    Console.WriteLine("HResult " + rowset.HResult);
                    break;
                case "sql":
                    RunSql(conn, args[2]);
                    break;
                default:
                    Console.Error.WriteLine(Usage);
                    return 2;
            }
            conn.Close();
            return 0;
        }
        catch (Exception e)
        {
            Console.WriteLine(e.GetType().Name + ": " + e.Message);
            return 1;
        }
    }

    static void PrintSchema(SqlCeTable table)
    {
        table.LoadSchema();
        Console.WriteLine(table.CreateCommand);
        Console.WriteLine(table.DropCommand);
        // A table without a primary key gives null here, so its two commands are skipped.
        if (table.PrimaryKey != null)
        {
            Console.WriteLine(table.PrimaryKey.CreateCommand);
            Console.WriteLine(table.PrimaryKey.DropCommand);
        }
        foreach (SqlCeIndex index in table.UniqueConstraints)
        {
            Console.WriteLine(index.CreateCommand);
            Console.WriteLine(index.DropCommand);
        }
        foreach (SqlCeIndex index in table.Indexes)
        {
            Console.WriteLine(index.CreateCommand);
            Console.WriteLine(index.DropCommand);
        }
        foreach (SqlCeForeignKey key in table.ForeignKeys)
        {
            // Each foreign key prints as one SQL comment line: a key FK_x on columns a, b of T
            // that refers to x, y of R prints "-- foreign key FK_x: T (a, b) references R (x, y)",
            // keeping the pairs in order.
            Console.Write("-- foreign key " + key.Name + ": " + key.Table.Name + " (");
            for (int i = 0; i < key.FKColumns.Count; i++)
            {
                Console.Write((i > 0 ? ", " : "") + key.FKColumns[i].Name);
            }
            Console.Write(") references " + key.RefTable.Name + " (");
            for (int i = 0; i < key.PKColumns.Count; i++)
            {
                Console.Write((i > 0 ? ", " : "") + key.PKColumns[i].Name);
            }
            Console.WriteLine(")");
        }
    }

    static void RunSql(SqlCeConnection conn, string strSql)
    {
        SqlCeCommand command = new SqlCeCommand();
        command.Connection = conn;
        command.CommandText = strSql;
        // Only text whose first non-blank characters are select, in any case, is read as rows: "
        // SELECT * FROM t" goes to the reader, while "update t set a = 1" prints the changed row
        // count.
        if (!strSql.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase))
        {
            Console.WriteLine(command.ExecuteNonQuery() + " rows affected");
            return;
        }
        // The reader already holds every row of the device's Rowset message, so the loop below
        // makes no further device calls.
        SqlCeDataReader reader = command.ExecuteReader();
        string[] names = new string[reader.FieldCount];
        for (int i = 0; i < names.Length; i++)
        {
            names[i] = reader.GetName(i);
        }
        Console.WriteLine(string.Join("|", names));
        while (reader.Read())
        {
            string[] values = new string[names.Length];
            for (int i = 0; i < names.Length; i++)
            {
                // NULL prints as the word NULL, and other values print through ToString, so an
                // Int64 of 5 prints as 5.
                values[i] = reader[names[i]] is DBNull ? "NULL" : reader[names[i]].ToString();
            }
            Console.WriteLine(string.Join("|", values));
        }
    }
}
