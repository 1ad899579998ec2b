using ATL;

unsafe partial class Module1 {
    /// <summary>
    /// Returns the runtime class through emk.
    /// </summary>
    internal static unsafe CRuntimeClass* FileDialogExGetBaseClass() =>
        emk();
}
