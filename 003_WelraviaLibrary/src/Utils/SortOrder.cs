/*
 * Declares the sort direction enum and an empty legacy-wrapper interface.
 */
namespace Welravia.Library.Utils
{
    public enum SortOrder
    {
        Ascending,
        Descending
    }

    public interface IUtilsLegacyWrapper
    {
    }
}
