/*
 * Lists a file's progress states, from Waiting through Complete, plus Error; Waiting is first, so
 * it is the default value.
 */
namespace SolroTia.UI
{
    public enum FileProgressState
    {
        Waiting,
        Downloading,
        CreatingEDF,
        Uploading,
        Interpretting,
        DownloadingPDF,
        Complete,
        Error
    }
}
