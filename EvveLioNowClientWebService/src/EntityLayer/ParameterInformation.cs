/*
 * Describes one SQL parameter: its name, its value and the DbType to bind it with.
 */
namespace EvveLioNowClientWebService.EntityLayer
{
    using System.Data;

    public class ParameterInformation
    {
        public DbType DBType { get; set; }

        public string ParameterName { get; set; }

        public object ParameterValue { get; set; }

    }
}
