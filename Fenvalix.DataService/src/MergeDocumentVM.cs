/*
 * Plain containers that group document wrappers into a set, with no logic.
 */
using Fenvalix.Models;
using System.Collections.Generic;

namespace Fenvalix.DataService
{
    public class MergeDocumentModel
    {
        public Fenvalix.DataService.Wrappers.DocumentDataModelVM Document { get; set; }
    }

    public class DocumentSetModel
    {
        public List<MergeDocumentModel> Documents { get; set; }
    }
}
