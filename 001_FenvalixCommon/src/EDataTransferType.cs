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
    }
}
