namespace RennoVel.Models
{
    /// <summary>
    /// A recent entry of the reporting programs, which reopens as a PrintableReport.
    /// </summary>
    public interface IReportingRecentFile
    {
    }
}
