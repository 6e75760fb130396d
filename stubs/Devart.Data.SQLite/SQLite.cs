// Stands in for Devart.Data.SQLite (not served here): hands every call on to Mono.Data.Sqlite over the system libsqlite3.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using M = Mono.Data.Sqlite;

namespace Devart.Data.SQLite
{
    public enum SQLiteErrorCode
    {
        OK = 0, Error, Internal, Permission, Abort, Busy, Locked, NoMem, ReadOnly, Interrupt, IOErr, Corrupt, NotFound, Full,
        CantOpen, Protocol, Empty, Schema, TooBig, Constraint, Mismatch, MisUse, NoLFS, Auth, Format, Range, NotADB,
        Ok = OK, DatabaseLocked = Locked, DatabaseReadOnly = ReadOnly, ReadError = IOErr, DatabaseCorrupt = Corrupt, CannotOpen = CantOpen,
        Recursive = 1000, ConstraintUnique = 2067
    }
    public enum LockingMode { Normal, Exclusive }
    public enum SQLiteForeignKeyConstraints { Default, Enable, Disable }
    public enum SQLiteDateFormats { ISO8601, Ticks }
    public enum SQLiteType { Int }

    public class SQLiteException : DbException
    {
        public SQLiteException(M.SqliteException e) : base(e.Message, e) { ErrorCode = (SQLiteErrorCode)e.ErrorCode; }
        public new SQLiteErrorCode ErrorCode { get; }

        internal static T Run<T>(Func<T> f)
        {
            try { return f(); }
            catch (M.SqliteException e) { throw new SQLiteException(e); }
        }
    }

    public class SQLiteConnectionStringBuilder : DbConnectionStringBuilder
    {
        T Get<T>(string k, T d) => TryGetValue(k, out var v) ? (T)(v is T t ? t : Convert.ChangeType(v, typeof(T))) : d;
        public string DataSource { get => Get("Data Source", ""); set => this["Data Source"] = value; }
        public bool UTF16 { get => Get("UTF16", false); set => this["UTF16"] = value; }
        public LockingMode Locking { get => (LockingMode)Enum.Parse(typeof(LockingMode), Get("Locking", "Normal")); set => this["Locking"] = value.ToString(); }
        public SQLiteForeignKeyConstraints ForeignKeyConstraints { get => (SQLiteForeignKeyConstraints)Enum.Parse(typeof(SQLiteForeignKeyConstraints), Get("Foreign Key Constraints", "Default")); set => this["Foreign Key Constraints"] = value.ToString(); }
        public SQLiteDateFormats DateTimeFormat { get => (SQLiteDateFormats)Enum.Parse(typeof(SQLiteDateFormats), Get("DateTime Format", "ISO8601")); set => this["DateTime Format"] = value.ToString(); }
        public int PageSize { get => Get("Page Size", 0); set => this["Page Size"] = value; }
        public bool BinaryGUID { get => Get("BinaryGUID", false); set => this["BinaryGUID"] = value; }
        public bool ReadOnlyDatabase { get => Get("Read Only", false); set => this["Read Only"] = value; }
        public bool Pooling { get => Get("Pooling", true); set => this["Pooling"] = value; }
        public int ConnectionTimeout { get => Get("Connection Timeout", 15); set => this["Connection Timeout"] = value; }
        public int BusyTimeout { get => Get("Busy Timeout", 0); set => this["Busy Timeout"] = value; }
    }

    public class SQLiteConnection : DbConnection
    {
        internal readonly M.SqliteConnection Inner = new M.SqliteConnection();
        string cs = "";
        public SQLiteConnection() { }
        public SQLiteConnection(string connectionString) { ConnectionString = connectionString; }

        public override string ConnectionString { get => cs; set => cs = value ?? ""; }
        public override string Database => Inner.Database;
        public override string DataSource => Inner.DataSource;
        public override string ServerVersion => Inner.ServerVersion;
        public override ConnectionState State => Inner.State;
        public override void ChangeDatabase(string databaseName) => Inner.ChangeDatabase(databaseName);
        /// <summary>
        /// Only the Tables and Columns collections are built here, with a Name column plus a Table
        /// column for Columns, whereas Devart's collections carry more columns per row; any other
        /// collection name is answered by Mono.Data.Sqlite's own GetSchema.
        /// </summary>
        public override DataTable GetSchema(string collectionName)
        {
            bool columns = string.Equals(collectionName, "Columns", StringComparison.OrdinalIgnoreCase);
            if (!columns && !string.Equals(collectionName, "Tables", StringComparison.OrdinalIgnoreCase)) return Inner.GetSchema(collectionName);
            var t = new DataTable(collectionName);
            t.Columns.Add("Name");
            if (columns) t.Columns.Add("Table");
            var tables = new List<string>();
            using (var r = new SQLiteCommand("select name from sqlite_master where type = 'table'", this).ExecuteReader())
                while (r.Read()) tables.Add(r.GetString(0));
            foreach (var table in tables)
                if (!columns) t.Rows.Add(table);
                else using (var r = new SQLiteCommand($"pragma table_info(\"{table.Replace("\"", "\"\"")}\")", this).ExecuteReader())
                        while (r.Read()) t.Rows.Add(r["name"], table);
            return t;
        }
        public override void Close() => Inner.Close();

        public override void Open()
        {
            // Only the keys read below reach the inner connection, so Connection Timeout and any
            // other key in the string have no effect in this stub, unlike Devart's
            // SQLiteConnection, which reads them.
            var b = new SQLiteConnectionStringBuilder { ConnectionString = cs };
            var s = new StringBuilder($"Data Source={b.DataSource};Version=3;Pooling={b.Pooling};BinaryGUID={b.BinaryGUID};DateTimeFormat={b.DateTimeFormat}");
            if (b.UTF16) s.Append(";UseUTF16Encoding=True");
            if (b.ReadOnlyDatabase) s.Append(";Read Only=True");
            if (b.PageSize > 0) s.Append(";Page Size=" + b.PageSize);
            Inner.ConnectionString = s.ToString();
            SQLiteException.Run(() => { Inner.Open(); return 0; });
            var pragmas = (b.BusyTimeout > 0 ? $"PRAGMA busy_timeout={b.BusyTimeout};" : "")
                + (b.ForeignKeyConstraints == SQLiteForeignKeyConstraints.Default ? "" : $"PRAGMA foreign_keys={(b.ForeignKeyConstraints == SQLiteForeignKeyConstraints.Enable ? "ON" : "OFF")};")
                + (b.Locking == LockingMode.Exclusive ? "PRAGMA locking_mode=EXCLUSIVE;" : "");
            if (pragmas != "") new SQLiteCommand(pragmas, this).ExecuteNonQuery();
        }

        public new SQLiteTransaction BeginTransaction() => new SQLiteTransaction(this, SQLiteException.Run(() => Inner.BeginTransaction()));
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => BeginTransaction();
        public new SQLiteCommand CreateCommand() => new SQLiteCommand(null, this);
        protected override DbCommand CreateDbCommand() => CreateCommand();
        protected override void Dispose(bool disposing) { if (disposing) Inner.Dispose(); base.Dispose(disposing); }

        public static void ClearAllPools() => M.SqliteConnection.ClearAllPools();
        public static void CreateFile(string databaseFileName) => M.SqliteConnection.CreateFile(databaseFileName);

        public void RegisterFunction(SQLiteFunction function) => function.Bind(this, true);
        public void UnRegisterFunction(SQLiteFunction function) => function.Bind(this, false);

        internal IntPtr Handle
        {
            get
            {
                const BindingFlags F = BindingFlags.Instance | BindingFlags.NonPublic;
                var a = typeof(M.SqliteConnection).Assembly;
                object b = typeof(M.SqliteConnection).GetField("_sql", F).GetValue(Inner);
                object h = a.GetType("Mono.Data.Sqlite.SQLite3").GetField("_sql", F).GetValue(b);
                return (IntPtr)typeof(CriticalHandle).GetField("handle", F).GetValue(h);
            }
        }
    }

    public class SQLiteTransaction : DbTransaction
    {
        readonly SQLiteConnection conn;
        internal readonly M.SqliteTransaction Inner;
        internal SQLiteTransaction(SQLiteConnection c, M.SqliteTransaction t) { conn = c; Inner = t; }
        public new SQLiteConnection Connection => conn;
        protected override DbConnection DbConnection => conn;
        public override IsolationLevel IsolationLevel => Inner.IsolationLevel;
        public override void Commit() => SQLiteException.Run(() => { Inner.Commit(); return 0; });
        public override void Rollback() => SQLiteException.Run(() => { Inner.Rollback(); return 0; });
        protected override void Dispose(bool disposing) { if (disposing) Inner.Dispose(); base.Dispose(disposing); }
    }

    public class SQLiteParameter : DbParameter
    {
        DbType? type;
        public SQLiteParameter() { }
        public SQLiteParameter(string parameterName, object value) { ParameterName = parameterName; Value = value; }
        /// <summary>
        /// The dbType argument is ignored here and DbType is always set to Int64, unlike Devart's
        /// SQLiteParameter, which keeps the SQLiteType it is given.
        /// </summary>
        public SQLiteParameter(string parameterName, SQLiteType dbType, int size)
        {
            ParameterName = parameterName; Size = size;
            DbType = DbType.Int64;
        }
        public override DbType DbType { get => type ?? DbType.String; set => type = value; }
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; }
        public override int Size { get; set; }
        public override string SourceColumn { get; set; }
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;
        public override object Value { get; set; }
        public override void ResetDbType() => type = null;

        internal M.SqliteParameter ToInner()
        {
            var p = new M.SqliteParameter(ParameterName, Value ?? DBNull.Value) { Direction = Direction };
            if (type.HasValue) p.DbType = type.Value;
            return p;
        }
    }

    public class SQLiteParameterCollection : DbParameterCollection
    {
        internal readonly List<SQLiteParameter> Items = new List<SQLiteParameter>();
        public SQLiteParameter Add(SQLiteParameter p) { Items.Add(p); return p; }
        public SQLiteParameter Add(string parameterName, SQLiteType dbType, int size) => Add(new SQLiteParameter(parameterName, dbType, size));
        public override int Add(object value) { Items.Add((SQLiteParameter)value); return Items.Count - 1; }
        public override void AddRange(Array values) { foreach (var v in values) Add(v); }
        public override void Clear() => Items.Clear();
        public override bool Contains(object value) => Items.Contains(value);
        public override bool Contains(string value) => IndexOf(value) >= 0;
        public override void CopyTo(Array array, int index) => ((ICollection)Items).CopyTo(array, index);
        public override int Count => Items.Count;
        public override IEnumerator GetEnumerator() => Items.GetEnumerator();
        protected override DbParameter GetParameter(int index) => Items[index];
        protected override DbParameter GetParameter(string parameterName) => Items[IndexOf(parameterName)];
        public override int IndexOf(object value) => Items.IndexOf((SQLiteParameter)value);
        public override int IndexOf(string parameterName) => Items.FindIndex(p => string.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase));
        public override void Insert(int index, object value) => Items.Insert(index, (SQLiteParameter)value);
        public override bool IsFixedSize => false;
        public override bool IsReadOnly => false;
        public override bool IsSynchronized => false;
        public override void Remove(object value) => Items.Remove((SQLiteParameter)value);
        public override void RemoveAt(int index) => Items.RemoveAt(index);
        public override void RemoveAt(string parameterName) => RemoveAt(IndexOf(parameterName));
        protected override void SetParameter(int index, DbParameter value) => Items[index] = (SQLiteParameter)value;
        protected override void SetParameter(string parameterName, DbParameter value) => Items[IndexOf(parameterName)] = (SQLiteParameter)value;
        public override object SyncRoot => Items;
    }

    public class SQLiteCommand : DbCommand
    {
        internal readonly M.SqliteCommand Inner = new M.SqliteCommand();
        SQLiteConnection conn;
        SQLiteTransaction tx;
        public SQLiteCommand() { }
        public SQLiteCommand(string commandText) { CommandText = commandText; }
        public SQLiteCommand(string commandText, SQLiteConnection connection) { CommandText = commandText; Connection = connection; }

        public override string CommandText { get => Inner.CommandText; set => Inner.CommandText = value; }
        public override int CommandTimeout { get => Inner.CommandTimeout; set => Inner.CommandTimeout = value; }
        public override CommandType CommandType { get => Inner.CommandType; set => Inner.CommandType = value; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new SQLiteConnection Connection { get => conn; set { conn = value; Inner.Connection = value?.Inner; } }
        protected override DbConnection DbConnection { get => conn; set => Connection = (SQLiteConnection)value; }
        public new SQLiteParameterCollection Parameters { get; } = new SQLiteParameterCollection();
        protected override DbParameterCollection DbParameterCollection => Parameters;
        public new SQLiteTransaction Transaction { get => tx; set { tx = value; Inner.Transaction = value?.Inner; } }
        protected override DbTransaction DbTransaction { get => tx; set => Transaction = (SQLiteTransaction)value; }
        public override void Cancel() => Inner.Cancel();
        /// <summary>
        /// Prepare does nothing in this stub, unlike Devart's SQLiteCommand, which prepares the
        /// statement on the open connection before it runs.
        /// </summary>
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => new SQLiteParameter();

        void Sync()
        {
            Inner.Parameters.Clear();
            foreach (var p in Parameters.Items) Inner.Parameters.Add(p.ToInner());
        }
        public override int ExecuteNonQuery() { Sync(); return SQLiteException.Run(Inner.ExecuteNonQuery); }
        public override object ExecuteScalar() { Sync(); return SQLiteException.Run(Inner.ExecuteScalar); }
        public new SQLiteDataReader ExecuteReader() => ExecuteReader(CommandBehavior.Default);
        public new SQLiteDataReader ExecuteReader(CommandBehavior behavior) { Sync(); return new SQLiteDataReader(SQLiteException.Run(() => Inner.ExecuteReader(behavior))); }
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => ExecuteReader(behavior);
    }

    public class SQLiteDataReader : DbDataReader
    {
        readonly M.SqliteDataReader r;
        internal SQLiteDataReader(M.SqliteDataReader reader) { r = reader; }

        public SQLiteBlob GetSQLiteBlob(string name) => GetSQLiteBlob(GetOrdinal(name));
        public SQLiteBlob GetSQLiteBlob(int i)
        {
            var v = r.GetValue(i);
            return v == null || v is DBNull ? null : new SQLiteBlob(v as byte[] ?? Encoding.UTF8.GetBytes(v.ToString()));
        }

        public override object this[int i] => r[i];
        public override object this[string name] => r[name];
        public override int Depth => r.Depth;
        public override int FieldCount => r.FieldCount;
        public override bool HasRows => r.HasRows;
        public override bool IsClosed => r.IsClosed;
        public override int RecordsAffected => r.RecordsAffected;
        public override void Close() => r.Close();
        public override bool GetBoolean(int i) => r.GetBoolean(i);
        public override byte GetByte(int i) => r.GetByte(i);
        public override long GetBytes(int i, long o, byte[] b, int bo, int n) => r.GetBytes(i, o, b, bo, n);
        public override char GetChar(int i) => r.GetChar(i);
        public override long GetChars(int i, long o, char[] b, int bo, int n) => r.GetChars(i, o, b, bo, n);
        public override string GetDataTypeName(int i) => r.GetDataTypeName(i);
        public override DateTime GetDateTime(int i) => r.GetDateTime(i);
        public override decimal GetDecimal(int i) => r.GetDecimal(i);
        public override double GetDouble(int i) => r.GetDouble(i);
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
        public override Type GetFieldType(int i) => r.GetFieldType(i);
        public override float GetFloat(int i) => r.GetFloat(i);
        public override Guid GetGuid(int i) => r.GetGuid(i);
        public override short GetInt16(int i) => r.GetInt16(i);
        public override int GetInt32(int i) => r.GetInt32(i);
        public override long GetInt64(int i) => r.GetInt64(i);
        public override string GetName(int i) => r.GetName(i);
        public override int GetOrdinal(string name) => r.GetOrdinal(name);
        public override DataTable GetSchemaTable() => r.GetSchemaTable();
        public override string GetString(int i) => r.GetString(i);
        public override object GetValue(int i) => r.GetValue(i);
        public override int GetValues(object[] values) => r.GetValues(values);
        public override bool IsDBNull(int i) => r.IsDBNull(i);
        public override bool NextResult() => SQLiteException.Run(r.NextResult);
        public override bool Read() => SQLiteException.Run(r.Read);
        protected override void Dispose(bool disposing) { if (disposing) r.Dispose(); base.Dispose(disposing); }
    }

    public class SQLiteDataAdapter : DbDataAdapter
    {
        public SQLiteDataAdapter(SQLiteCommand selectCommand) { SelectCommand = selectCommand; }
    }

    public class SQLiteBlob : MemoryStream
    {
        public SQLiteBlob(byte[] value) : base(value) { }
    }

    public abstract class SQLiteFunction : IDisposable
    {
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)] delegate void XFunc(IntPtr ctx, int n, IntPtr argv);
        const string SqliteLibrary = "sqlite3";
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern int sqlite3_create_function_v2(IntPtr db, byte[] name, int nArg, int enc, IntPtr app, XFunc f, IntPtr step, IntPtr final, IntPtr destroy);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern int sqlite3_value_type(IntPtr v);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern long sqlite3_value_int64(IntPtr v);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern double sqlite3_value_double(IntPtr v);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern IntPtr sqlite3_value_text(IntPtr v);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern IntPtr sqlite3_value_blob(IntPtr v);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern int sqlite3_value_bytes(IntPtr v);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern void sqlite3_result_null(IntPtr ctx);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern void sqlite3_result_int64(IntPtr ctx, long v);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern void sqlite3_result_double(IntPtr ctx, double v);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern void sqlite3_result_text(IntPtr ctx, byte[] v, int n, IntPtr destructor);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern void sqlite3_result_blob(IntPtr ctx, byte[] v, int n, IntPtr destructor);
        [DllImport(SqliteLibrary, CallingConvention = CallingConvention.Cdecl)] static extern void sqlite3_result_error(IntPtr ctx, byte[] v, int n);

        readonly string name;
        readonly int args;
        readonly Dictionary<SQLiteConnection, XFunc> bound = new Dictionary<SQLiteConnection, XFunc>();
        internal SQLiteFunction(string name, int args) { this.name = name; this.args = args; }
        internal abstract object Call(object[] args, SQLiteConnection connection);

        internal void Bind(SQLiteConnection c, bool on)
        {
            XFunc f = null;
            if (on) f = (ctx, n, argv) => Invoke(c, ctx, n, argv);
            int rc = sqlite3_create_function_v2(c.Handle, Encoding.UTF8.GetBytes(name + "\0"), args, 1, IntPtr.Zero, f, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            if (rc != 0) throw new InvalidOperationException($"sqlite3_create_function_v2({name}) returned {rc}");
            if (on) bound[c] = f; else bound.Remove(c);
        }

        void Invoke(SQLiteConnection c, IntPtr ctx, int n, IntPtr argv)
        {
            try
            {
                var a = new object[n];
                for (int i = 0; i < n; i++)
                {
                    IntPtr v = Marshal.ReadIntPtr(argv, i * IntPtr.Size);
                    switch (sqlite3_value_type(v))
                    {
                        case 1: a[i] = sqlite3_value_int64(v); break;
                        case 2: a[i] = sqlite3_value_double(v); break;
                        case 3: { var b = new byte[sqlite3_value_bytes(v)]; Marshal.Copy(sqlite3_value_text(v), b, 0, b.Length); a[i] = Encoding.UTF8.GetString(b); break; }
                        case 4: { var b = new byte[sqlite3_value_bytes(v)]; if (b.Length > 0) Marshal.Copy(sqlite3_value_blob(v), b, 0, b.Length); a[i] = b; break; }
                        default: a[i] = null; break;
                    }
                }
                object r = Call(a, c);
                IntPtr transient = new IntPtr(-1);
                switch (r)
                {
                    case null: case DBNull _: sqlite3_result_null(ctx); break;
                    case byte[] b: sqlite3_result_blob(ctx, b, b.Length, transient); break;
                    case double d: sqlite3_result_double(ctx, d); break;
                    case float d: sqlite3_result_double(ctx, d); break;
                    case decimal d: sqlite3_result_double(ctx, (double)d); break;
                    case string s: { var b = Encoding.UTF8.GetBytes(s); sqlite3_result_text(ctx, b, b.Length, transient); break; }
                    case IConvertible x when !(r is DateTime): sqlite3_result_int64(ctx, Convert.ToInt64(x)); break;
                    default: { var b = Encoding.UTF8.GetBytes(r.ToString()); sqlite3_result_text(ctx, b, b.Length, transient); break; }
                }
            }
            catch (Exception e)
            {
                var b = Encoding.UTF8.GetBytes(e.Message);
                sqlite3_result_error(ctx, b, b.Length);
            }
        }

        public void Dispose() { foreach (var c in bound.Keys.ToList()) if (c.State == ConnectionState.Open) Bind(c, false); bound.Clear(); }
    }

    public abstract class SQLiteScalarFunction : SQLiteFunction
    {
        protected SQLiteScalarFunction(string name, int argumentCount) : base(name, argumentCount) { }
        protected abstract object Execute(object[] args, SQLiteConnection connection);
        internal override object Call(object[] args, SQLiteConnection connection) => Execute(args, connection);
    }

    public abstract class SQLiteScalarFunction<TResult> : SQLiteFunction
    {
        protected SQLiteScalarFunction(string name) : base(name, 0) { }
        protected abstract TResult Execute(SQLiteConnection connection);
        internal override object Call(object[] args, SQLiteConnection connection) => Execute(connection);
    }
}
