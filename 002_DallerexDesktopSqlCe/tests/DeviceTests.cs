/*
 * Exercises the library against a device folder on the local disk: each test gets a fresh folder
 * named in DESKTOPSQLCE_DEVICE, a database file in it, and a herd/cows schema with an identity
 * column, a default, a foreign key, a unique constraint and an index. Helpers wrap connect,
 * execute, query and schema loading over one shared connection, and the tests then check generated
 * DDL, renames, table opening, repair, data round-trips, error reporting and column type mapping.
 * Dispose closes the connection before deleting the folder.
 */
using System;
using System.Data;
using System.IO;
using Dallerex.DesktopSqlCe;
using Xunit;

// The tests share one device folder, and one of them takes the device away.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class DeviceTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for every test, so every test gets its own random folder and its
    /// own freshly built schema.
    /// </summary>
    private readonly string m_device = Path.Combine(Path.GetTempPath(), "device-" + Guid.NewGuid().ToString("N"));
    private readonly SqlCeConnection m_conn;

    public DeviceTests()
    {
        Directory.CreateDirectory(m_device);
        // The tests expect device paths such as "\farm.sdf" to resolve inside this folder; with
        // the variable unset, Pipe.Open and Connect throw a PipeException naming RAPI.
        Environment.SetEnvironmentVariable("DESKTOPSQLCE_DEVICE", m_device);
        // An empty file is all the tests put in place; the connection is expected to open on it
        // and the CREATE statements below to build the schema.
        File.WriteAllBytes(Path.Combine(m_device, "farm.sdf"), new byte[0]);
        m_conn = Connect(@"\farm.sdf");
        Execute("CREATE TABLE herd (id int NOT NULL PRIMARY KEY, name nvarchar(20))");
        Execute("CREATE TABLE cows (id int IDENTITY(1,1) NOT NULL PRIMARY KEY, name nvarchar(50) NOT NULL DEFAULT 'Rosa'," +
                " weight numeric(10,2), herd int REFERENCES herd(id), born datetime, CONSTRAINT uq_cows UNIQUE (name, herd))");
        Execute("CREATE INDEX ix_weight ON cows (weight DESC, name)");
    }

    public void Dispose()
    {
        // The connection is closed first so the folder, including any repaired.sdf a test made,
        // can be deleted recursively.
        m_conn.Close();
        Directory.Delete(m_device, true);
    }

    private static SqlCeConnection Connect(string strPath)
    {
        SqlCeConnection conn = new SqlCeConnection();
        conn.ConnectionString = "data SOURCE=" + strPath;
        conn.Open();
        return conn;
    }

    /// <summary>
    /// Returns the affected row count, which ExecuteThenReadBack checks: 2 inserted, 1 updated, 2
    /// deleted.
    /// </summary>
    private int Execute(string strSql)
    {
        SqlCeCommand command = new SqlCeCommand();
        command.Connection = m_conn;
        command.CommandText = strSql;
        return command.ExecuteNonQuery();
    }

    private SqlCeDataReader Query(string strSql)
    {
        SqlCeCommand command = new SqlCeCommand();
        command.Connection = m_conn;
        command.CommandText = strSql;
        return command.ExecuteReader();
    }

    private SqlCeTable LoadTable(string strName)
    {
        // The table is bound to the connection's database, and LoadSchema fills its columns, keys
        // and indexes; a missing table makes it throw ApplicationException.
        SqlCeTable table = new SqlCeTable(m_conn.Database, strName);
        table.LoadSchema();
        return table;
    }

    [Fact]
    public void LoadSchema_TurnsTheTableIntoSql()
    {
        SqlCeTable cows = LoadTable("cows");

        // The expected CREATE text carries only the columns, joined by CRLF, with DEFAULT before
        // NOT NULL and a space before each comma; the primary key, the unique pair and the
        // reference appear only as separate ALTER commands.
        Assert.Equal("CREATE TABLE \"cows\" (\r\n" +
                     "\"id\" int IDENTITY(1,1) NOT NULL ,\r\n" +
                     "\"name\" nvarchar(50) DEFAULT 'Rosa' NOT NULL ,\r\n" +
                     "\"weight\" numeric(10,2) ,\r\n" +
                     "\"herd\" int ,\r\n" +
                     "\"born\" datetime )", cows.CreateCommand);
        Assert.Equal("DROP TABLE \"cows\"", cows.DropCommand);
        // "ID" finds the column declared as "id", so the column lookup ignores case.
        Assert.True(cows.Columns["ID"].PrimaryKey);

        // The constraint names are not given in the CREATE statements, so the pattern accepts any
        // quoted name.
        Assert.Matches("^ALTER TABLE \"cows\" ADD CONSTRAINT \"[^\"]+\" PRIMARY KEY \\(\"id\"\\)$", cows.PrimaryKey.CreateCommand);
        Assert.Matches("^ALTER TABLE \"cows\" ADD CONSTRAINT \"[^\"]+\" UNIQUE \\(\"name\", \"herd\"\\)$", cows.UniqueConstraints[0].CreateCommand);
        Assert.Equal("ALTER TABLE \"cows\" DROP CONSTRAINT \"" + cows.UniqueConstraints[0].Name + "\"", cows.UniqueConstraints[0].DropCommand);
        Assert.Equal("CREATE INDEX \"ix_weight\" ON \"cows\" (\"weight\" DESC, \"name\" ASC)", cows.Indexes["ix_weight"].CreateCommand);
        Assert.Equal("DROP INDEX \"cows\".\"ix_weight\"", cows.Indexes["ix_weight"].DropCommand);

        SqlCeForeignKey key = cows.ForeignKeys[0];
        Assert.Equal("herd", key.RefTable.Name);
        Assert.Equal("id", key.PKColumns[0].Name);
        Assert.Equal("herd", key.FKColumns[0].Name);
        // The referenced table has its own schema loaded: its CREATE text splits on '\n' into the
        // CREATE line, the id line and the line "\"name\" nvarchar(20) )", and TrimEnd strips the
        // final ')' and leaves the trailing space.
        Assert.Equal("\"name\" nvarchar(20) ", key.RefTable.CreateCommand.Split('\n')[2].TrimEnd(')'));

        // A key to a bare table name refers to its primary key; keys in a cycle load each table once.
        Execute("CREATE TABLE calves (id int NOT NULL PRIMARY KEY, mother int REFERENCES cows, father int REFERENCES bulls(id))");
        // Bulls refers back to calves, closing the cycle calves → bulls → calves.
        Execute("CREATE TABLE bulls (id int NOT NULL PRIMARY KEY, calf int REFERENCES calves(id))");
        SqlCeTable calves = LoadTable("calves");
        // Index [1] is the mother key to cows and index [0] is the father key to bulls, the
        // reverse of declaration order.
        Assert.Equal("id", calves.ForeignKeys[1].PKColumns[0].Name);
        SqlCeTable bulls = calves.ForeignKeys[0].RefTable;
        Assert.Equal("bulls", bulls.Name);
        // Same checks identity: the key back from bulls holds the very object LoadTable returned,
        // not a second copy of calves.
        Assert.Same(calves, bulls.ForeignKeys[0].RefTable);
        Assert.Equal("calf", bulls.ForeignKeys[0].FKColumns[0].Name);
    }

    [Fact]
    public void RenameTableAndIndex_AndAFailingRenameThrowsTheDeviceError()
    {
        SqlCeTable cows = LoadTable("cows");
        // Setting Name renames on the database at once; the fresh load of "kor" below sees both
        // the table and the index under their new names.
        cows.Name = "kor";
        cows.Indexes["ix_weight"].Name = "ix_vikt";

        Assert.Equal("CREATE INDEX \"ix_vikt\" ON \"kor\" (\"weight\" DESC, \"name\" ASC)", LoadTable("kor").Indexes["ix_vikt"].CreateCommand);
        // The index collection is keyed by the new name, and the lookup ignores case.
        Assert.Equal("ix_vikt", cows.Indexes["IX_VIKT"].Name);
        Assert.False(cows.Indexes.Contains("ix_weight"));

        // Renaming onto an existing table throws, and the object keeps its previous name.
        SqlCeException e = Assert.Throws<SqlCeException>(() => cows.Name = "herd");
        Assert.Contains("herd", e.Message);
        Assert.Equal("kor", cows.Name);
        Assert.Throws<SqlCeException>(() => LoadTable("kor").PrimaryKey.Name = "pk");
    }

    [Fact]
    public void OpenTable_WithAndWithoutIndex()
    {
        // Open needs no LoadSchema; it returns a result whose HResult is 0 on success.
        SqlCeTable cows = new SqlCeTable(m_conn.Database, "cows");

        Assert.Equal(0, cows.Open().HResult);
        Assert.Equal(0, cows.Open("ix_weight").HResult);
        Assert.Contains("index", Assert.Throws<SqlCeException>(() => cows.Open("ix_none")).Message);
        Assert.Contains("table", Assert.Throws<SqlCeException>(() => new SqlCeTable(m_conn.Database, "none").Open()).Message);
    }

    [Fact]
    public void Repair_CopiesTheDatabaseIntoANewFile()
    {
        Execute("INSERT INTO herd (id, name) VALUES (1, 'North')");
        // The engine works through a pipe opened beforehand, and the pipe is closed before the
        // copy is read over a connection of its own.
        Pipe pipe = new Pipe();
        pipe.Open();
        SqlCeEngine engine = new SqlCeEngine(pipe);

        engine.Repair(@"\farm.sdf", @"\repaired.sdf", SqlCeRepairOption.RecoverCorruptedRows);
        // With repaired.sdf already written, a second repair to it is expected to throw, as is a
        // repair from a source that does not exist.
        Assert.Throws<SqlCeException>(() => engine.Repair(@"\farm.sdf", @"\repaired.sdf", SqlCeRepairOption.DeleteCorruptedRows));
        Assert.Throws<SqlCeException>(() => engine.Repair(@"\none.sdf", @"\other.sdf", SqlCeRepairOption.DeleteCorruptedRows));
        pipe.Close();

        SqlCeConnection repaired = Connect(@"\repaired.sdf");
        SqlCeCommand command = new SqlCeCommand();
        command.Connection = repaired;
        command.CommandText = "SELECT name FROM herd";
        SqlCeDataReader reader = command.ExecuteReader();
        Assert.True(reader.Read());
        Assert.Equal("North", reader["name"]);
        repaired.Close();
    }

    [Fact]
    public void LoadSchema_OfAMissingTableThrows()
    {
        // A missing table throws ApplicationException rather than SqlCeException.
        Assert.Throws<ApplicationException>(() => LoadTable("none"));
    }

    [Fact]
    public void ExecuteThenReadBack()
    {
        // One multi-row INSERT reports 2 rows, and the identity column takes explicit ids.
        Assert.Equal(2, Execute("INSERT INTO cows (id, name, weight, herd, born) VALUES (1, 'Rosa', 512.5, 1, '2020-03-01'), (2, 'Stjärna', NULL, NULL, NULL)"));
        Assert.Equal(1, Execute("UPDATE cows SET herd = 2 WHERE name = 'Stjärna'"));

        SqlCeDataReader reader = Query("SELECT id, name, weight, herd, born FROM cows ORDER BY name");
        Assert.True(reader.Read());
        Assert.Equal("Rosa", reader["NAME"]);
        // Values come back boxed as the reader's own types: weight as a double, herd as a long,
        // and born as a string that must be parsed.
        Assert.Equal(512.5, reader["weight"]);
        Assert.Equal(1L, reader["Herd"]);
        Assert.Equal(new DateTime(2020, 3, 1), DateTime.Parse((string) reader["born"]));
        Assert.True(reader.Read());
        Assert.Equal("Stjärna", reader["name"]);
        Assert.Equal(DBNull.Value, reader["weight"]);
        // Column names ignore case, but an unknown name throws IndexOutOfRangeException.
        Assert.Throws<IndexOutOfRangeException>(() => reader["colour"]);
        Assert.False(reader.Read());

        Assert.Equal(2, Execute("DELETE FROM cows"));
        Assert.False(Query("SELECT * FROM cows").Read());
    }

    [Fact]
    public void DeviceErrors_ComeBackAsExceptions()
    {
        Assert.Contains("syntax error", Assert.Throws<SqlCeException>(() => Execute("INSRT INTO cows VALUES (1)")).Message);
        Assert.Contains("no such table", Assert.Throws<SqlCeException>(() => Query("SELECT * FROM bulls")).Message);

        SqlCeConnection missing = new SqlCeConnection();
        missing.ConnectionString = @"Data source=\none.sdf";
        Assert.Contains(@"\none.sdf", Assert.Throws<SqlCeException>(() => missing.Open()).Message);
        // A failed Open leaves the connection Closed.
        Assert.Equal(ConnectionState.Closed, missing.State);
        missing.ConnectionString = "Data source=";
        Assert.Contains("cannot be found", Assert.Throws<SqlCeException>(() => missing.Open()).Message);

        // Parallel test runs are turned off for the assembly, and the constructor sets the
        // variable again for each test, so clearing it here touches no other test.
        Environment.SetEnvironmentVariable("DESKTOPSQLCE_DEVICE", null);
        Assert.Contains("RAPI", Assert.Throws<PipeException>(() => new Pipe().Open()).Message);
        Assert.Contains("RAPI", Assert.Throws<PipeException>(() => Connect(@"\farm.sdf")).Message);
    }

    [Fact]
    public void ColumnTypeConversions()
    {
        // Setting any one of SqlDbType, SqlTypeName or DbType updates the other views and NumArgs:
        // nvarchar takes 1 argument, decimal takes 2.
        SqlCeColumnType type = new SqlCeColumnType();
        type.SqlDbType = SqlDbType.NVarChar;
        Assert.Equal("nvarchar", type.SqlTypeName);
        Assert.Equal(DbType.String, type.DbType);
        Assert.Equal(1, type.NumArgs);
        type.SqlTypeName = "IMAGE";
        Assert.Equal(SqlDbType.Image, type.SqlDbType);
        Assert.Equal(DbType.Object, type.DbType);
        type.DbType = DbType.Decimal;
        Assert.Equal(typeof(decimal), type.Type);
        Assert.Equal(2, type.NumArgs);
        Assert.Equal(SqlDbType.NChar, new SqlCeColumnType(OleDbType.WSTR, true, false).SqlDbType);
        // Text is rejected, and so is a type name that already carries arguments.
        Assert.Throws<ArgumentOutOfRangeException>(() => type.SqlDbType = SqlDbType.Text);
        Assert.Throws<ArgumentOutOfRangeException>(() => type.SqlTypeName = "nvarchar(50)");
        // Nothing carries over from the type before, and numeric takes precision and scale.
        type.SqlTypeName = "ntext";
        type.SqlTypeName = "nchar";
        Assert.Equal(SqlDbType.NChar, type.SqlDbType);
        type.SqlDbType = SqlDbType.Decimal;
        Assert.Equal(2, type.NumArgs);
        type.SqlTypeName = "numeric";
        Assert.Equal(2, type.NumArgs);

        // The name check ignores case and a space before the parenthesis, caps nvarchar at 4000,
        // needs at least 1 for nchar, and needs numeric to have both precision and scale with
        // scale no larger than precision; for example, 5,6 fails.
        Assert.True(SqlCeColumnType.IsValidSqlTypeName("NVarChar (4000)"));
        Assert.False(SqlCeColumnType.IsValidSqlTypeName("nvarchar(4001)"));
        Assert.False(SqlCeColumnType.IsValidSqlTypeName("nchar(0)"));
        Assert.False(SqlCeColumnType.IsValidSqlTypeName("binary)16("));
        Assert.True(SqlCeColumnType.IsValidSqlTypeName("numeric(38,38)"));
        Assert.True(SqlCeColumnType.IsValidSqlTypeName("numeric(10,0)"));
        Assert.False(SqlCeColumnType.IsValidSqlTypeName("numeric(5,6)"));
        Assert.False(SqlCeColumnType.IsValidSqlTypeName("numeric(10)"));
        Assert.False(SqlCeColumnType.IsValidSqlTypeName("int(4)"));
    }
}
