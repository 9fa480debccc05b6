/*
 * Opens SQL Server connections described by .dsn text files kept in the application's Data folder.
 * OpenDatabaseConnection passes the DSN name to GetConnectionString. That method resolves the file
 * path, parses the file into a DSNFile and checks the driver. It then chooses a trusted or SQL
 * login and decodes an FID or EID value into the password when one is given, before building the
 * connection string.
 */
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
        /// <summary>
        /// Returns a connection that is already open; the caller owns it and must dispose it.
        /// </summary>
        public static SqlConnection OpenDatabaseConnection(string DSNName)
        {
            SqlConnection sqlConnection = new SqlConnection(GetConnectionString(DSNName));
            sqlConnection.Open();
            return sqlConnection;
        }

        private static string GetConnectionString(string DSNName)
        {
            bool trustedConnection = false;
            var serverName = "";
            var dataBaseName = "";
            var fid = "";
            var password = "";
            var username = "";

            // A null or empty name is rejected before any disk access.
            if (string.IsNullOrEmpty(DSNName))
            {
                throw new Exception("DSN name is empty");
            }

            string ledgerPath = GetLedgerPath(DSNName);
            if (!File.Exists(ledgerPath))
            {
                throw new Exception($"DSN doesn't exit in the path {ledgerPath}");
            }

            string[] fileInformation = File.ReadAllLines(ledgerPath);
            DSNFile file = PopulateDSNFile(fileInformation);
            // DRIVER must begin with "SQL", ignoring case; any other driver is refused.
            if (!file.DRIVER.StartsWith("SQL", StringComparison.InvariantCultureIgnoreCase))
            {
                throw new Exception("Service doesn't connect to Access Databases");
            }
            serverName = file.SERVER;

      //If the name is SSPI or Yes or True then trusted connection will be used instead of unamae and password
            if (IsTrustedConnection(file.Trusted_Connection) || IsTrustedConnection(file.IntegratedSecurity))
            {
                trustedConnection = true;
            }


            // UserID takes precedence over UID, and when both are empty the login falls back to
            // "sa".
            username = string.IsNullOrEmpty(file.UserID) ? file.UID : file.UserID;
            username = string.IsNullOrEmpty(username) ? "sa" : username;

            // FID takes precedence over EID, and the decoding mode follows whichever key supplied
            // the value.
            fid = string.IsNullOrEmpty(file.FID) ? file.EID : file.FID;
            password = string.IsNullOrEmpty(file.Password) ? file.PWD : file.Password;
            // If neither FID nor EID is set, the plain Password or PWD value is used; otherwise
            // the decoded value replaces it entirely.
            var connectionPassword = string.IsNullOrEmpty(fid) ? password : LameDecrypt(fid, !string.IsNullOrEmpty(file.FID) ? CryptoMode.FID : CryptoMode.EID);
            dataBaseName = file.Database;


            DbProviderFactory factory = System.Data.SqlClient.SqlClientFactory.Instance;
            DbConnectionStringBuilder builder = factory.CreateConnectionStringBuilder();

            // "Address" is a keyword SqlClient accepts for the server name.
            builder.Add("Address", serverName);
            builder.Add("Database", dataBaseName);

            // A trusted connection sends no user ID or password, so the login values are ignored
            // in that case.
            if (trustedConnection)
            {
                builder.Add("Trusted_Connection", "true");
            }
            else
            {
                builder.Add("Trusted_Connection", "false");
                builder.Add("User ID", username);
                builder.Add("Password", connectionPassword);
            }

            return builder.ConnectionString;
        }

        #region GetLedgerPath

        private static string GetLedgerPath(string DSNName)
        {
            // The DataDirectory setting is reset to BaseDirectory\Data on every call before it is
            // read back.
            AppDomain.CurrentDomain.SetData("DataDirectory", $@"{AppDomain.CurrentDomain.BaseDirectory}\Data");
            // The trailing separator keeps the prefix check below from matching a sibling folder
            // such as "Data2".
            string dataDirectory = Path.GetFullPath(AppDomain.CurrentDomain.GetData("DataDirectory").ToString()).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string ledgerPath = Path.GetFullPath($@"{dataDirectory}{DSNName}.dsn");
            // The resolved file must stay inside the Data folder; a name like "..\Other" resolves
            // to a file beside that folder and is refused.
            if (!ledgerPath.StartsWith(dataDirectory, StringComparison.OrdinalIgnoreCase))
            {
                throw new Exception("DSN name is invalid");
            }
            return ledgerPath;
        }

        #endregion GetLedgerPath

        #region PopulateDSNFile

        /// <summary>
        /// Each line is split on its first '=' only, so values may themselves contain '='. A line
        /// with no '=' is stored in ODBC, and each later such line overwrites it. Keys match
        /// property names ignoring case but not spaces, so "server=host" sets SERVER while unknown
        /// keys are skipped.
        /// </summary>
        private static DSNFile PopulateDSNFile(string[] FileInformation)
        {
            DSNFile dsnFile = new DSNFile();
            foreach (string line in FileInformation)
            {
                string[] dataArray = line.Split(new[] { '=' }, 2);
                if (dataArray.Length == 1)
                {
                    var prop = dsnFile.GetType().GetProperty("ODBC");
                    prop.SetValue(dsnFile, Convert.ChangeType(dataArray[0], prop.PropertyType), null);
                }
                else
                {
                    PropertyInfo propertyInfo = dsnFile.GetType().GetProperty(dataArray[0], BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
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

        /// <summary>
        /// Only "yes", "true" or "sspi", ignoring case, count as trusted; null, empty or any other
        /// value does not.
        /// </summary>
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

        /// <summary>
        /// Reads the text as two-digit decimal pairs: "6566" gives 65 at pair 0 and 66 at pair 1.
        /// Each pair is added to the key entry at the pair index modulo the key length, then turned
        /// into a character. Text of odd length makes Substring throw.
        /// </summary>
        private static string LameDecrypt(string text, CryptoMode cryptoMode)
        {
            if (string.IsNullOrEmpty(text))
            {
                return "";
            }
            char character = '\0';
            string t = null;
            int[] encryptionArray = GetEncryptionArray(cryptoMode);
            StringBuilder clear = new StringBuilder(0x10);
            for (int i = 0; i <= text.Length - 1; i += 2)
            {
                t = text.Substring(i, 2);
                character = Convert.ToChar((Convert.ToInt32(t) + encryptionArray[(i / 2) % encryptionArray.Length]));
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
            // Reached only for a CryptoMode value outside the two defined members.
            throw new Exception("Unknown encryption mode.");
        }

        #endregion
    }
}
