/*
 * Holds the reporting user's settings as one static instance, read from the current application
 * configuration file when the class is first initialised. Recent files are typed as
 * ReportingRecentFile through the generic base. The catalog indexer stores no data itself; it
 * passes language reads and writes on to the given catalog.
 */
using Sydadex.Common;
using Sydadex.Sql;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;

namespace RennoVel.Models
{
    [SDL("REPORTING USER PROPERTIES")]
    [ObsoleteName("USER PROPERTIES")]
    public class ReportingUserProperties : UserProperties<ReportingRecentFile>
    {
        /// <summary>
        /// Set by the static initializer, so the settings are read only once per type load.
        /// </summary>
        private static ReportingUserProperties _Current = Read();

        public ReportingUserProperties()
        {

        }

        public static ReportingUserProperties Current { get { return _Current; } }

        [IndexerName("IdiomaPreferidoDelCatalogo")]
        [NoSerialize]
        public Languages this[ICommonCatalog cat]
        {
            get
            {
                // A null catalog yields Invariant, and a set on a null catalog is ignored.
                return cat == null ? Languages.Invariant : cat.GetCatalogPreferredLanguage();
            }
            set
            {
                if (cat != null)
                {
                    cat.ChangeCatalogPreferredLanguage(value);
                }
            }
        }

        private static System.IO.FileInfo _FicheroSettings
        {
            get
            {
                return Common.Files.CurrentAppConfiguration;
            }
        }

        protected override System.IO.FileInfo FicheroSettings
        {
            get
            {
                return _FicheroSettings;
            }
        }

        private static ReportingUserProperties Read()
        {
            return Read<ReportingUserProperties>(_FicheroSettings);
        }
    }
}
