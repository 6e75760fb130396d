/*
 * Extends BaseAnalysisDataModel with source columns such as title, author, repository, type, label
 * and collection, plus a source rating; no logic.
 */
namespace Fenvalix.Common
{
    public class SourceAnalysisDataModel : BaseAnalysisDataModel
    {
   
        #region Properties


        public string SOURCETITLE { get; set; }



        public string SOURCEAUTHOR { get; set; }



        public string ARTICLETITLE { get; set; }



        public string REPOSITORYNAME { get; set; }



        public string SOURCETYPE { get; set; }



        public string SOURCELABEL { get; set; }


        public int SrcInfoRating { get; set; }

        public string COLLECTIONNAME { get; set; }

        #endregion


    }
}
