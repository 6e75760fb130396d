// Stands in for Dapper.SimpleCRUD (not served here): builds plain SQL from the entity class (name or [Table], properties, [Key]) and runs it through Dapper.
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;

namespace Dapper
{
    public static class SimpleCRUD
    {
        public enum Dialect { SQLServer, PostgreSQL, SQLite, MySQL }
        static Dialect dialect = Dialect.SQLServer;
        public static void SetDialect(Dialect value) => dialect = value;

        static object Attr(MemberInfo m, string name) => m.GetCustomAttributes(true).FirstOrDefault(a => a.GetType().Name == name);
        static T AttrValue<T>(MemberInfo m, string name, string prop, T otherwise)
        {
            var a = Attr(m, name);
            return a == null ? otherwise : (T)a.GetType().GetProperty(prop).GetValue(a);
        }
        static string Quote(string name) => dialect == Dialect.MySQL ? $"`{name}`" : dialect == Dialect.SQLServer ? $"[{name}]" : $"\"{name}\"";
        /// <summary>
        /// Only the Name of [Table] is read, so a Schema set on that attribute is left out of the
        /// table name here, whereas Dapper.SimpleCRUD puts the schema in front of the quoted name.
        /// </summary>
        static string Table(Type t) => Quote(AttrValue(t, "TableAttribute", "Name", t.Name));
        static string Col(PropertyInfo p) => Quote(AttrValue(p, "ColumnAttribute", "Name", p.Name));

        static bool Simple(Type t)
        {
            t = Nullable.GetUnderlyingType(t) ?? t;
            return t.IsPrimitive || t.IsEnum || t == typeof(string) || t == typeof(decimal) || t == typeof(DateTime) || t == typeof(DateTimeOffset)
                || t == typeof(Guid) || t == typeof(TimeSpan) || t == typeof(byte[]);
        }
        static IEnumerable<PropertyInfo> Props(Type t) =>
            t.GetProperties().Where(p => p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0 && Simple(p.PropertyType) && Attr(p, "NotMappedAttribute") == null);
        static List<PropertyInfo> Keys(Type t)
        {
            var k = Props(t).Where(p => Attr(p, "KeyAttribute") != null).ToList();
            if (k.Count == 0) k = Props(t).Where(p => p.Name.Equals("Id", StringComparison.OrdinalIgnoreCase)).ToList();
            if (k.Count == 0) throw new ArgumentException($"{t.Name} has no [Key] or Id property");
            return k;
        }
        static IEnumerable<PropertyInfo> Writable(Type t, string ignore) => Props(t).Where(p => AttrValue(p, "EditableAttribute", "AllowEdit", true)
            && !AttrValue(p, "ReadOnlyAttribute", "IsReadOnly", false) && Attr(p, ignore) == null);
        static string KeyWhere(Type t) => " where " + string.Join(" and ", Keys(t).Select(p => $"{Col(p)} = @{p.Name}"));

        static DynamicParameters IdParams(Type t, object id)
        {
            var keys = Keys(t);
            var dp = new DynamicParameters();
            if (keys.Count == 1 && (id == null || Simple(id.GetType()))) dp.Add(keys[0].Name, id);
            else foreach (var k in keys) dp.Add(k.Name, id.GetType().GetProperty(k.Name).GetValue(id));
            return dp;
        }
        static string ObjectWhere(object where) => where == null ? "" : " where " + string.Join(" and ",
            where.GetType().GetProperties().Select(p => p.GetValue(where) == null ? $"{Quote(p.Name)} is null" : $"{Quote(p.Name)} = @{p.Name}"));

        public static T Get<T>(this IDbConnection connection, object id, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.Query<T>($"select * from {Table(typeof(T))}{KeyWhere(typeof(T))}", IdParams(typeof(T), id), transaction, true, commandTimeout).FirstOrDefault();

        public static IEnumerable<T> GetList<T>(this IDbConnection connection) => connection.GetList<T>(new { });

        public static IEnumerable<T> GetList<T>(this IDbConnection connection, object whereConditions, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.Query<T>($"select * from {Table(typeof(T))}{(whereConditions?.GetType().GetProperties().Length > 0 ? ObjectWhere(whereConditions) : "")}", whereConditions, transaction, true, commandTimeout);

        public static IEnumerable<T> GetList<T>(this IDbConnection connection, string conditions, object parameters = null, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.Query<T>($"select * from {Table(typeof(T))} {conditions}", parameters, transaction, true, commandTimeout);

        public static IEnumerable<T> GetListPaged<T>(this IDbConnection connection, int pageNumber, int rowsPerPage, string conditions, string orderby, object parameters = null, IDbTransaction transaction = null, int? commandTimeout = null)
        {
            if (string.IsNullOrEmpty(orderby)) orderby = string.Join(", ", Keys(typeof(T)).Select(Col));
            // Paging always ends in limit/offset, whatever dialect SetDialect chose, while
            // Dapper.SimpleCRUD builds its paging SQL for each dialect. Example: pageNumber 3 and
            // rowsPerPage 20 give "limit 20 offset 40".
            return connection.Query<T>($"select * from {Table(typeof(T))} {conditions} order by {orderby} limit {rowsPerPage} offset {(pageNumber - 1) * rowsPerPage}", parameters, transaction, true, commandTimeout);
        }

        public static int? Insert<TEntity>(this IDbConnection connection, TEntity entityToInsert, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.Insert<int?, TEntity>(entityToInsert, transaction, commandTimeout);

        public static TKey Insert<TKey, TEntity>(this IDbConnection connection, TEntity entityToInsert, IDbTransaction transaction = null, int? commandTimeout = null)
        {
            var t = typeof(TEntity);
            var key = Keys(t)[0];
            var keyValue = key.GetValue(entityToInsert);
            bool keyGiven = keyValue != null && !(keyValue is IConvertible c && !(keyValue is string) && c.ToDecimal(null) == 0);
            var cols = Writable(t, "IgnoreInsertAttribute").Where(p => p != key && (Attr(p, "KeyAttribute") == null || Attr(p, "RequiredAttribute") != null) || p == key && keyGiven).ToList();
            var sql = $"insert into {Table(t)} ({string.Join(", ", cols.Select(Col))}) values ({string.Join(", ", cols.Select(p => "@" + p.Name))})";
            if (cols.Count == 0) sql = $"insert into {Table(t)} default values";
            connection.Execute(sql, entityToInsert, transaction, commandTimeout);
            // For every dialect but SQLite this stub sends @@IDENTITY, while Dapper.SimpleCRUD
            // asks each dialect's own last-identity function, such as SCOPE_IDENTITY for SQL
            // Server or LAST_INSERT_ID for MySQL.
            object id = keyGiven ? keyValue : connection.ExecuteScalar<long>(dialect == Dialect.SQLite ? "select last_insert_rowid()" : "select @@IDENTITY", null, transaction);
            var kt = Nullable.GetUnderlyingType(typeof(TKey)) ?? typeof(TKey);
            return (TKey)(kt == typeof(int) ? unchecked((int)Convert.ToInt64(id)) : Convert.ChangeType(id, kt));
        }

        public static int Update<TEntity>(this IDbConnection connection, TEntity entityToUpdate, IDbTransaction transaction = null, int? commandTimeout = null)
        {
            var t = typeof(TEntity);
            var keys = Keys(t);
            var set = Writable(t, "IgnoreUpdateAttribute").Where(p => !keys.Contains(p)).Select(p => $"{Col(p)} = @{p.Name}");
            return connection.Execute($"update {Table(t)} set {string.Join(", ", set)}{KeyWhere(t)}", entityToUpdate, transaction, commandTimeout);
        }

        public static int Delete<T>(this IDbConnection connection, T entityToDelete, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.Execute($"delete from {Table(typeof(T))}{KeyWhere(typeof(T))}", entityToDelete, transaction, commandTimeout);

        public static int Delete<T>(this IDbConnection connection, object id, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.Execute($"delete from {Table(typeof(T))}{KeyWhere(typeof(T))}", IdParams(typeof(T), id), transaction, commandTimeout);

        public static int DeleteList<T>(this IDbConnection connection, object whereConditions, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.Execute($"delete from {Table(typeof(T))}{ObjectWhere(whereConditions)}", whereConditions, transaction, commandTimeout);

        public static int DeleteList<T>(this IDbConnection connection, string conditions, object parameters = null, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.Execute($"delete from {Table(typeof(T))} {conditions}", parameters, transaction, commandTimeout);

        public static int DeleteAll<T>(this IDbConnection connection, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.Execute($"delete from {Table(typeof(T))}", null, transaction, commandTimeout);

        public static int RecordCount<T>(this IDbConnection connection, string conditions = "", object parameters = null, IDbTransaction transaction = null, int? commandTimeout = null) =>
            connection.ExecuteScalar<int>($"select count(1) from {Table(typeof(T))} {conditions}", parameters, transaction, commandTimeout);
    }
}
