/*
 * Holds the settings parsed from one .dsn file. Each property is filled from the key of the same
 * name, ignoring case, and ODBC receives any line without '='. GetConnectionString settles the
 * alternate spellings UID/UserID, PWD/Password and FID/EID.
 */
namespace EvveLioNowClientWebService.EntityLayer
{
    public class DSNFile
    {
        public string ODBC { get; set; }
        public string DRIVER { get; set; }
        public string SERVER { get; set; }
        public string EID { get; set; }
        public string FID { get; set; }
        public string Regional { get; set; }

        public string Address { get; set; }
        public string Database { get; set; }
        public string Trusted_Connection { get; set; }
        public string IntegratedSecurity { get; set; }
        public string UID { get; set; }
        public string UserID { get; set; }
        public string Password { get; set; }
        public string PWD { get; set; }
    }
}
