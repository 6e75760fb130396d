/*
 * Adds a family ID, a family title and a family info rating to the shared analysis base model.
 */
namespace Fenvalix.Common;

public class FamilyAnalysisDataModel : BaseAnalysisDataModel
{
   //Family
   public long FAMILYID { get; set; }
   public string FAMILYTITLE { get; set; }

   //FamilyInfo
   public int FamilyInfoRating { get; set; }
}
