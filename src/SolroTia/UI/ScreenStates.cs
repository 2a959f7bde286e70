/*
 * Names five screen states; default(ScreenStates) is ImportWizard, the first member, not Main.
 */
namespace SolroTia.UI
{
    public enum ScreenStates
    {
        ImportWizard,
        PatientDetails,
        Main,
        ImportData,
        IntermediatePatientImportCheck
    }
}
