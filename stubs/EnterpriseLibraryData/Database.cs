// Stand-in for Microsoft.Practices.EnterpriseLibrary.Data, written for this program: only the
// members its code calls. The default database named by the config's dataConfiguration section
// is opened through ADO.NET's DbProviderFactories with the provider of its connectionStrings entry.
using System;
using System.Configuration;
using System.Data;
using System.Data.Common;

namespace Microsoft.Practices.EnterpriseLibrary.Data
{
    public static class DatabaseFactory
    {
        public static Database CreateDatabase()
        {
            var settings = (Configuration.DatabaseSettings)ConfigurationManager.GetSection("dataConfiguration");
            if (settings == null)
                throw new ConfigurationErrorsException("The configuration has no dataConfiguration section.");
            ConnectionStringSettings entry = ConfigurationManager.ConnectionStrings[settings.DefaultDatabase];
            if (entry == null)
                throw new ConfigurationErrorsException("No connection string named '" + settings.DefaultDatabase + "'.");
            // Whatever the provider, this stub returns a plain Database. Enterprise Library picks
            // SqlDatabase for System.Data.SqlClient and GenericDatabase for a provider it has no
            // mapping for.
            return new Database(entry.ConnectionString, DbProviderFactories.GetFactory(entry.ProviderName));
        }
    }

    public class Database
    {
        private readonly string connectionString;

        internal Database(string connectionString, DbProviderFactory factory)
        {
            this.connectionString = connectionString;
            DbProviderFactory = factory;
        }

        public DbProviderFactory DbProviderFactory { get; }

        public DbConnection CreateConnection()
        {
            DbConnection connection = DbProviderFactory.CreateConnection();
            connection.ConnectionString = connectionString;
            return connection;
        }

        public DbCommand GetSqlStringCommand(string query)
        {
            DbCommand command = DbProviderFactory.CreateCommand();
            command.CommandText = query;
            command.CommandType = CommandType.Text;
            return command;
        }

        public void AddInParameter(DbCommand command, string name, DbType dbType, object value)
        {
            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = name;
            parameter.DbType = dbType;
            parameter.Direction = ParameterDirection.Input;
            parameter.Value = value ?? DBNull.Value;
            command.Parameters.Add(parameter);
        }

        public object ExecuteScalar(DbCommand command)
        {
            return Run(command, () => command.ExecuteScalar());
        }

        public object ExecuteScalar(DbCommand command, DbTransaction transaction)
        {
            return Run(command, transaction, () => command.ExecuteScalar());
        }

        public int ExecuteNonQuery(DbCommand command)
        {
            return Run(command, () => command.ExecuteNonQuery());
        }

        public int ExecuteNonQuery(DbCommand command, DbTransaction transaction)
        {
            return Run(command, transaction, () => command.ExecuteNonQuery());
        }

        public DataSet ExecuteDataSet(DbCommand command)
        {
            return Run(command, () =>
            {
                DbDataAdapter adapter = DbProviderFactory.CreateDataAdapter();
                adapter.SelectCommand = command;
                var result = new DataSet();
                adapter.Fill(result);
                return result;
            });
        }

        // Without a transaction each call opens its own connection and closes it again.
        private T Run<T>(DbCommand command, Func<T> action)
        {
            using (DbConnection connection = CreateConnection())
            {
                connection.Open();
                command.Connection = connection;
                try
                {
                    return action();
                }
                finally
                {
                    command.Connection = null;
                }
            }
        }

        // With a transaction the command runs on the transaction's own connection.
        private static T Run<T>(DbCommand command, DbTransaction transaction, Func<T> action)
        {
            command.Connection = transaction.Connection;
            command.Transaction = transaction;
            return action();
        }
    }
}

namespace Microsoft.Practices.EnterpriseLibrary.Data.Configuration
{
    /// <summary>The dataConfiguration section: which connectionStrings entry is the default.</summary>
    public class DatabaseSettings : ConfigurationSection
    {
        /// <summary>
        /// Only defaultDatabase is declared, so a providerMappings element, which Enterprise
        /// Library's section accepts, makes reading this section throw a
        /// ConfigurationErrorsException.
        /// </summary>
        [ConfigurationProperty("defaultDatabase")]
        public string DefaultDatabase
        {
            get { return (string)this["defaultDatabase"]; }
        }
    }
}
