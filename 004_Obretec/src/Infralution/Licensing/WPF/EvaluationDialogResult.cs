namespace Infralution.Licensing.WPF
{
    /// <summary>
    /// The result returned by the View Evaluation Dialog
    /// </summary>
    public enum EvaluationDialogResult : int
    {
        /// <summary>
        /// The user has chosen to exit the application
        /// </summary>
        Exit = 0,

        /// <summary>
        /// The user has chosen to continue using the evaluation copy
        /// </summary>
        Continue = 1,

        /// <summary>
        /// The user has chosen to install a license
        /// </summary>
        InstallLicense = 2
    }
}
