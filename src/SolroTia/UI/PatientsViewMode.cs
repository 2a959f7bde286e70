/*
 * Declares a single view mode, Detail, whose underlying value is zero.
 */
namespace SolroTia.UI
{
    public enum PatientsViewMode {
        Detail
    }
}
