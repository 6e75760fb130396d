/*
 * Lets an object report, through IsValid, whether its state is valid.
 */
namespace Fenvalix.Common
{
    public interface IValidityReportingObject
    {
        bool IsValid { get; }
    }
}
