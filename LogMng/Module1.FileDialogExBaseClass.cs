using ATL;

unsafe partial class Module1 {
    /// <summary>
    /// Returns the runtime class through FileDialogGetThisClass.
    /// </summary>
    internal static unsafe CRuntimeClass* FileDialogExGetBaseClass() =>
        FileDialogGetThisClass();
}
