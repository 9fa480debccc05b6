namespace EvveLioNowClientWebService.BusinessLayer
{
    using System;
    using System.Data.Common;
    using System.Data.SqlClient;
    using System.IO;
    using System.Reflection;
    using System.Text;
    using global::EvveLioNowClientWebService.EntityLayer;

    public class DatabaseConnection
    {
        public static SqlConnection OpenDatabaseConnection(string DSNName)
        {
            SqlConnection sqlConnection = new SqlConnection();
            sqlConnection = new SqlConnection(ConnectToDatabase(DSNName));
            sqlConnection.Open();
            return sqlConnection;
        }

        private static string ConnectToDatabase(string DSNName)
        {
            bool flag = false;
            var serverName = "";
            var dataBaseName = "";
            var fid = "";
            var Password = "";
            var username = "";

            if (string.IsNullOrEmpty(DSNName))
            {
                throw new Exception("DSN name is empty");
            }

            DbConnection connection;
            DbProviderFactory factory;
            {

                string LedgerPath = GetLedgerPath(DSNName);
                if (!File.Exists(LedgerPath))
                {
                    throw new Exception($"DSN doesn't exit in the path {LedgerPath}");
                }

                string[] fileInformation = File.ReadAllLines(LedgerPath);
                DSNFile file = PopulateDSNFile(fileInformation);
                if (!file.DRIVER.StartsWith("SQL", StringComparison.InvariantCultureIgnoreCase))
                {
                    throw new Exception("Service doesn't connect to Access Databases");
                }
                serverName = file.SERVER;

      //If the name is SSPI or Yes or True then trusted connection will be used instead of unamae and password
                if (IsTrustedConnection(file.Trusted_Connection) || IsTrustedConnection(file.IntegratedSecurity))
                {
                    flag = true;
                }


                username = string.IsNullOrEmpty(file.UserID) ? file.UID : file.UserID;
                username = string.IsNullOrEmpty(username) ? "sa" : username;

                fid = string.IsNullOrEmpty(file.FID) ? file.EID : file.FID;
                Password = string.IsNullOrEmpty(file.Password) ? file.PWD : file.Password;
                var Password_processed = string.IsNullOrEmpty(fid) ? Password : LameDecrypt(fid, !string.IsNullOrEmpty(file.FID) ? CryptoMode.FID : CryptoMode.EID);
                dataBaseName = file.Database;


                factory = System.Data.SqlClient.SqlClientFactory.Instance;
                connection = factory.CreateConnection();

                DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
                builder = factory.CreateConnectionStringBuilder();

                builder.Add("Address", serverName);
                builder.Add("Database", dataBaseName);

                if (flag)
                {
                    builder.Add("Trusted_Connection", "true");
                }
                else
                {
                    builder.Add("Trusted_Connection", "false");
                    builder.Add("User ID", username);
                    builder.Add("Password", Password_processed);
                }

                connection.ConnectionString = builder.ConnectionString;
                return builder.ConnectionString;
            }
        }

        #region GetLedgerPath

        private static string GetLedgerPath(string DSNName)
        {
            AppDomain.CurrentDomain.SetData("DataDirectory", $@"{AppDomain.CurrentDomain.BaseDirectory}\Data");
            string dataDirectory = Path.GetFullPath(AppDomain.CurrentDomain.GetData("DataDirectory").ToString()).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string ledgerPath = Path.GetFullPath($@"{dataDirectory}{DSNName}.dsn");
            if (!ledgerPath.StartsWith(dataDirectory, StringComparison.OrdinalIgnoreCase))
            {
                throw new Exception("DSN name is invalid");
            }
            return ledgerPath;
        }

        #endregion GetLedgerPath

        #region PopulateDSNFile

        private static DSNFile PopulateDSNFile(string[] FileInformation)
        {
            DSNFile dsnFile = new DSNFile();
            foreach (string varietyTemp in FileInformation)
            {
                string[] dataArray = varietyTemp.Split(new[] { '=' }, 2);
                if (dataArray.Length == 1)
                {
                    var prop = dsnFile.GetType().GetProperty("ODBC");
                    prop.SetValue(dsnFile, Convert.ChangeType(dataArray[0], prop.PropertyType), null);
                }
                else
                {
                    PropertyInfo propertyInfo = dsnFile.GetType().GetProperty(dataArray[0].ToString(), BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                    if (propertyInfo != null)
                    {
                        propertyInfo.SetValue(dsnFile, Convert.ChangeType(dataArray[1], propertyInfo.PropertyType), null);
                    }
                }
            }
            return dsnFile;
        }

        #endregion PopulateDSNFile

        #region IsTrustedConnection function

        private static bool IsTrustedConnection(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return false;
            }
            if (value.Equals("yes", StringComparison.InvariantCultureIgnoreCase))
            {
                return true;
            }
            if (value.Equals("true", StringComparison.InvariantCultureIgnoreCase))
            {
                return true;
            }
            if (value.Equals("sspi", StringComparison.InvariantCultureIgnoreCase))
            {
                return true;
            }
            return false;
        }

        #endregion IsTrustedConnection function

        #region Encryption and Decrytion Method

        private enum CryptoMode
        {
            EID,
            FID,
        }

        private static string LameDecrypt(string text, CryptoMode cryptoMode)
        {
            if (string.IsNullOrEmpty(text))
            {
                return "";
            }
            char character = '\0';
            string t = null;
            int[] GetEncryptionArray = DatabaseConnection.GetEncryptionArray(cryptoMode);
            StringBuilder clear = new StringBuilder(0x10);
            for (int i = 0; i <= text.Length - 1; i += 2)
            {
                t = text.Substring(i, 2);
                character = Convert.ToChar((Convert.ToInt32(t) + GetEncryptionArray[(i / 2) % GetEncryptionArray.Length]));
                clear = clear.Append(character);
            }
            return clear.ToString();
        }

        private static int[] GetEncryptionArray(CryptoMode cryptoMode)
        {
            switch (cryptoMode)
            {
                case CryptoMode.EID:
                    return new int[] { 0 }; // EID key placeholder
                case CryptoMode.FID:
                    return new int[] { 0 }; // FID key placeholder
            }
            throw new Exception("Unknown encryption mode.");
        }

        #endregion
    }
}
