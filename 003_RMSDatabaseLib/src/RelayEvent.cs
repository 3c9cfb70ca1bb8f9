/*
 * Pairs a report type string with its JSON text payload.
 */
namespace RMSDatabaseLib
{
    public class RelayEvent
    {
        public string ReportType;
        public string Json;

    }
}
