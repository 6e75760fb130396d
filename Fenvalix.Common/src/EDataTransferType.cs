/*
 * Names the bulk data transfer kinds as int values counting up from Full = 0, so an unset value is
 * Full.
 */
using System;

namespace Fenvalix.Common
{
    /// <summary>
    /// Enum representing the different types of bulk data transfer operations
    /// </summary>
    public enum EDataTransferType : int
    {
        Full = 0,
        Partial,
        Import,
        Export,
        DocExport,
        Read,
        /// <summary>
        /// From AllData (6) the members run alphabetically. Placing a new member by name would
        /// renumber every member after it, while adding one after fenvalixDocExport (39) keeps all
        /// values.
        /// </summary>
        AllData,
        Backup,
        DataSync,
        DataTransferManager,
        Document,
        DocumentExport,
        DocumentsExport,
        ExportFile,
        ExportOnly,
        ExportToLiveLegacy,
        ExportTransferType,
        ExtFenvalix,
        FAMLOAD,
        FileExport,
        General,
        ImportExport,
        ImportFile,
        InfoDoc,
        InformationExport,
        LogDataExport,
        LogDataImport,
        Manual,
        PeopleExport,
        PrintReport,
        ReplaceAll,
        ReplaceQuarter,
        SingleRecord,
        SynchronizationExport,
        SynchronizationImport,
        WordExport,
        eDataExternal_0,
        eGEDCOM,
        eRepository,
        fenvalixDocExport
    }
}
