/*
 * Wraps one OLE DB connection to a Jet database file, plus one reusable command, so callers can
 * build a connection string from a file path, open the connection, run stored procedures or SQL
 * text, and then close. Every execute method runs against the shared conMain, so the connection
 * must be opened before any of them is called. SPExecute and SQLExecuteScalar also share
 * mcomCommand, so its command type, text and parameters carry over from one call to the next.
 * Failures are logged through LogUtil and then rethrown to the caller.
 */
using Fenvalix.Common;
using System;
using System.Collections;
using System.Data;
using System.Data.OleDb;

namespace Fenvalix.DataService
{
    public class COLEDBDataAccess
    {
        #region Properties

        /// <summary>
        /// Created by the constructor and replaceable through Connection; ConnectionOpen creates a
        /// new one only when this field is null.
        /// </summary>
        private OleDbConnection conMain;
        /// <summary>
        /// Shared by SPExecute and SQLExecuteScalar, so the type, text and parameters set by one
        /// call stay on it for the next.
        /// </summary>
        internal OleDbCommand mcomCommand;

        internal OleDbConnection Connection
        {
            get => conMain;
            set => conMain = value;
        }

        #endregion

        #region Constructors

        public COLEDBDataAccess()
        {
            conMain = new OleDbConnection();
            mcomCommand = new OleDbCommand();
        }

        #endregion

        #region Connection Management
        /// <summary>
        /// Only inserts the file path into a fixed Jet 4.0 template, so "data.mdb" yields a string
        /// ending in "Data Source = data.mdb".
        /// </summary>
        public string ConnectionString(string iFileDataBaseName)
        {
            return $"Provider=Microsoft.Jet.OLEDB.4.0;OLE DB Services = -2;Data Source = {iFileDataBaseName}";
        }


        public void ConnectionOpen(string Connectionstring)
        {
            if(conMain == null)
            {
                conMain = new OleDbConnection();
            }   
            // An empty string is logged and rejected before the connection is touched.
            if (Connectionstring.Length == 0)
            {
				var errorMessage = "OLEDBDataAccess connection string is zero length.";
				LogUtil.Log($"Attempting to open a file connection.  {errorMessage}", ELogPriority.Error);
				throw new Exception(errorMessage);
            }
            // Only a Closed connection gets the new string; calling this a second time without
            // ConnectionClose in between throws.
            if (conMain.State == ConnectionState.Closed)
            {
                conMain.ConnectionString = Connectionstring;
                try
                {
                    conMain.Open();
                }
                catch (Exception exception)
                {
                    LogUtil.Log("Attempting to open a closed file.", ELogPriority.Error);
                    LogUtil.LogException(exception);
                    throw exception;
                }
            }
            else
            {
				throw new Exception("OLEDBDataAccess connection is already open");
            }
        }


        public ConnectionState ConnectionStateGet()
        {
            try
            {
                return conMain.State;
            }
            catch (Exception exception)
            {
                LogUtil.Log("Attempting to get connection state.", ELogPriority.Error);
                LogUtil.LogException(exception);
                throw exception;
            }
        }
        /// <summary>
        /// Closes the connection if it is not already closed, then disposes it, but leaves the
        /// field set, so ConnectionOpen will not replace it with a new connection afterwards.
        /// </summary>
        public void ConnectionClose()
        {
            try
            {
                if (conMain != null)
                {
                    if (conMain.State != ConnectionState.Closed)
                    {
                        conMain.Close();
                    }
                    conMain.Dispose();
                }
            }
            catch (Exception exception)
            {
                LogUtil.Log("Attempting to close a file connection.", ELogPriority.Error);
                LogUtil.LogException(exception);
                throw exception;
            }
        }

        #endregion

        #region Command Management
        public enum CommandExecuteEnum
        {
            enmExecuteQuery = 1,
            enmExecuteNonQuery = 2,
            enmExecuteScalar = 3,
            enmExecuteReader = 4
        }

        public object SPExecute(string SPName, CommandExecuteEnum ExecuteType, ArrayList Parameters = null)
        {
            if (string.IsNullOrEmpty(SPName)) { throw new Exception("OLEDBDataAccess - Stored procedure name is zero length."); };
            try
            {
                mcomCommand.CommandType = CommandType.StoredProcedure;
                mcomCommand.Connection = conMain;
                mcomCommand.CommandText = SPName;

                // The old parameters are cleared only when the list has entries, so a null or
                // empty list reuses whatever parameters the previous SPExecute call left on the
                // command.
                if (Parameters != null)
                {
                    if (Parameters.Count > 0)
                    {
                        mcomCommand.Parameters.Clear();
                    }
                    // Each element is cast to OleDbParameter, so an element of any other type
                    // fails with an InvalidCastException, which is logged and rethrown.
                    foreach (OleDbParameter parm in Parameters)
                    {
                        mcomCommand.Parameters.Add(parm);
                    }
                }
                switch (ExecuteType)
                {
                    case CommandExecuteEnum.enmExecuteQuery:
                        OleDbDataAdapter adapter = new OleDbDataAdapter(mcomCommand);
                        DataSet dataSet = new DataSet();
                        adapter.Fill(dataSet);
                        return dataSet;
                    case CommandExecuteEnum.enmExecuteNonQuery:
                        // Before a non-query runs, string parameters whose Value is null are sent
                        // as "". A parameter set to DBNull.Value is left as it is, because the
                        // check is for null only.
                        foreach (OleDbParameter parm in mcomCommand.Parameters)
                        {
                            if (parm.DbType == DbType.String)
                            {
                                if (parm.Value == null)
                                {
                                    parm.Value = "";
                                }
                            }
                        }
                        return mcomCommand.ExecuteNonQuery();
                    case CommandExecuteEnum.enmExecuteScalar:
                        return mcomCommand.ExecuteScalar();
                    case CommandExecuteEnum.enmExecuteReader:
                        // The reader is returned open on the shared connection, and the caller
                        // owns it.
                        return mcomCommand.ExecuteReader();
                    default:
                        throw new Exception("OLEDBDataAccess: Invalid execution type.");
                }
            }
            catch (OleDbException exception)
            {
                LogUtil.Log("Attempting to execute a query.", ELogPriority.Error);
                LogUtil.LogException(exception);
                throw exception;
            }
            catch (Exception exception)
            {
                LogUtil.Log("Attempting to execute a query.", ELogPriority.Error);
                LogUtil.LogException(exception);
                throw exception;
            }
        }


        /// <summary>
        /// Uses its own adapter instead of mcomCommand and does no logging; the returned DataSet
        /// gets one table per result set the statement produces.
        /// </summary>
        public DataSet SQLExecute(string SQL)
        {
            OleDbDataAdapter adapter = new OleDbDataAdapter(SQL, conMain);
            DataSet dataSet = new DataSet();
            adapter.Fill(dataSet);
            return dataSet;
        }


        /// <summary>
        /// Wraps a single statement in a transaction and returns the affected row count. An OLE DB
        /// error is logged, rolled back and rethrown.
        /// </summary>
        public int SQLExecuteNoQuery(string SQL)
        {
            int rowsAffected = 0;
            OleDbCommand command = new OleDbCommand(SQL, conMain);
            OleDbTransaction transaction = null;
            try
            {
                // If BeginTransaction itself throws an OleDbException, transaction is still null,
                // so Rollback throws; the inner catch only logs that, and the original exception
                // is rethrown.
                transaction = conMain.BeginTransaction();
                command.Transaction = transaction;
                rowsAffected = command.ExecuteNonQuery();
                transaction.Commit();
            }
			catch (OleDbException exception)
			{
				LogUtil.Log("Attempting to execute a noquery.", ELogPriority.Error);
				LogUtil.LogException(exception);

				try
				{
					transaction.Rollback();
				}
				catch (Exception exception2)
				{
					LogUtil.Log("Attempting to execute a noquery.", ELogPriority.Error);
					LogUtil.LogException(exception2);
				}
				// A bare throw keeps the original stack trace of the OLE DB error.
				throw;
			}


			return rowsAffected;
        }


        /// <summary>
        /// Switches the shared command to text mode but does not clear its parameters, so any
        /// parameters left by SPExecute are sent with this statement too.
        /// </summary>
        public object SQLExecuteScalar(string SqL)
        {
            try
            {
                mcomCommand.CommandType = CommandType.Text;
                mcomCommand.Connection = conMain;
                mcomCommand.CommandText = SqL;
                return mcomCommand.ExecuteScalar();
            }
            catch (Exception exception)
            {
                LogUtil.Log("Attempting to execute a scalar.", ELogPriority.Error);
                LogUtil.LogException(exception);
                throw exception;
            }
        }

        #endregion
    }
}
