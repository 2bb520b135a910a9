/*
 * Recent-file entry for reports that reopens its stored location as a PrintableReport.
 */
using System.Linq;
using Sydadex.Common;
using Sydadex.Sql;

namespace RennoVel.Models
{
    public class ReportingRecentFile : RecentFile, IReportingRecentFile
    {
        public ReportingRecentFile() : base()
        {

        }

        protected override object ObjetoReciente()
        {
            // Location is viewed as a FileLocation before deserializing it.
            return ((object)Location).Cast<FileLocation>().SydadexDeserialize<PrintableReport>();
        }
    }
}
